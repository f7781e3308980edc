' Stand-in for the usage service, which is not part of this program: each usage event goes to
' the trace instead.
Namespace Global.SolbeLia.ProfileEditor.UsageProxy.ProfileEditor
    ''' <summary>
    ''' Records the editor's start-up and shutdown.
    ''' </summary>
    Public NotInheritable Class Application
        Public Shared Sub Startup()
            UsageRecorder.Record("startup")
        End Sub

        Public Shared Sub Shutdown()
            UsageRecorder.Record("shutdown")
        End Sub
    End Class
End Namespace
