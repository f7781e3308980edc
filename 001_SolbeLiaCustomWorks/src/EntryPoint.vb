' Filters command-line arguments, yielding each in its original order unless it is a wait flag
' matched case-insensitively.
Imports System.Runtime.CompilerServices

Module EntryPoint

<Extension>
Private Iterator Function EnumerateUserVariables(args As String()) As IEnumerable(Of String)

    Dim argsSep() As String = {"-w", "-wait", "--wait-for-exit"}
    For Each arg In args
        ' Every occurrence of a flag is dropped, so "-W" and "-w" both vanish.
        If Not argsSep.Contains(arg, StringComparer.InvariantCultureIgnoreCase) Then
            Yield arg
        End If
    Next

End Function
End Module
