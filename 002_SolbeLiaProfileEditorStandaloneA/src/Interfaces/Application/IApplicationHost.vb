Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' The program that hosts an editor: it owns the services the editor asks for and decides
    ''' which modes may be activated.
    ''' </summary>
    Public Interface IApplicationHost : Inherits IObserver(Of IFeed)
        Sub InitializeServices()
        Sub TerminateServices()
        Function GetService(Of T As Class)() As T
        ReadOnly Property HostType As ApplicationHostType
        Sub Close()
        Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean
        ReadOnly Property HWnd As Integer
    End Interface
End Namespace
