Namespace Passwordstate
    Public Class GlobalSettings
        Public Shared AgentFolder As String = ""
        Public Shared OkayToProccess As Boolean = True
        Public Shared UpgradeInProgress As Boolean = False
        ''' <summary>
        ''' ControlWindowService clears this flag when a reported start or stop fails.
        ''' </summary>
        Public Shared UpgradeOkayToProccess As Boolean = True
    End Class
End Namespace
