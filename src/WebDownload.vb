Namespace Passwordstate
    ' A WebClient whose requests honour a timeout in milliseconds
    Public Class WebDownload
        Inherits System.Net.WebClient

        ''' <summary>
        ''' The default of 100000 ms is 100 seconds.
        ''' </summary>
        Public Property Timeout As Integer = 100000

        Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
            Dim request As System.Net.WebRequest = MyBase.GetWebRequest(address)
            ' Timeout is read each time a request is built, so a change affects only requests made
            ' afterwards.
            request.Timeout = Timeout
            Return request
        End Function
    End Class
End Namespace
