Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' Marks what a view presents.
    ''' </summary>
    Public Interface IPresenter
    End Interface
End Namespace
