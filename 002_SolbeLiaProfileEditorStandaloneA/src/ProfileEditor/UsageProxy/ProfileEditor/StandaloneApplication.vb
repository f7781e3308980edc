' Stand-in for the usage service, which is not part of this program: each usage event goes to
' the trace instead.
Namespace Global.SolbeLia.ProfileEditor.UsageProxy.ProfileEditor
    ''' <summary>
    ''' A usage session of the standalone editor: opened when made, closed when disposed.
    ''' </summary>
    Public Class StandaloneApplication : Implements IDisposable
        Private ReadOnly _version As String

        Public Sub New(version As String)
            _version = version
            UsageRecorder.Record("session opened, version " & version)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            UsageRecorder.Record("session closed, version " & _version)
        End Sub
    End Class
End Namespace
