''' <summary>
''' Process exit codes: zero for success, negative values for distinct failures.
''' </summary>
Public Enum ExitCode As Integer
    Success = 0
    UnhandledException = -1
    InvalidArguments = -2
    ProfileNotFound = -3
    TargetDirectoryNotFound = -4
End Enum
