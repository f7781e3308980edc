Namespace Global.SolbeLia.Interfaces.Application
    ''' <summary>
    ''' How the host runs: with a window, or from the command line without one.
    ''' </summary>
    Public Enum ApplicationHostType
        Standalone
        CommandLine
    End Enum
End Namespace
