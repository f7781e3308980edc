Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' A window that shows a view under a header and tells when it is closed.
    ''' </summary>
    Public Interface IUserInterface
        Property Header As String
        Event Terminated As EventHandler
        Sub Show(view As Object)
    End Interface
End Namespace
