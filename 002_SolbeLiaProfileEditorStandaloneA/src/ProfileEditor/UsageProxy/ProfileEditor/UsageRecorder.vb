' Stand-in for the usage service, which is not part of this program: each usage event goes to
' the trace instead.
Namespace Global.SolbeLia.ProfileEditor.UsageProxy.ProfileEditor
    ''' <summary>
    ''' Records usage events in the trace.
    ''' </summary>
    Public NotInheritable Class UsageRecorder
        Friend Shared Sub Record(usageEvent As String)
            Trace.TraceInformation("Usage: " & usageEvent)
        End Sub

        Public Shared Sub RecordException(exception As Exception)
            Record("exception " & exception.ToString())
        End Sub
    End Class
End Namespace
