Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' What a host observes.
    ''' </summary>
    Public Interface IFeed
    End Interface
End Namespace
