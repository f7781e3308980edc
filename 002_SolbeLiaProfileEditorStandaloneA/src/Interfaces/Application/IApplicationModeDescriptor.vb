Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' A mode of an editor, named.
    ''' </summary>
    Public Interface IApplicationModeDescriptor
        ReadOnly Property Name As String
    End Interface
End Namespace
