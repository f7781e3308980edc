Imports SolbeLia.ProfileEditor

Namespace Global.SolbeLia.Library.Services
    ''' <summary>
    ''' The editor's own services: its entry in the running object table.
    ''' </summary>
    Public Class Services : Implements IDisposable
        ''' <summary>
        ''' Holds the editor's running object table registration. GetService returns the first entry
        ''' of the requested type, or Nothing when none matches.
        ''' </summary>
        Private ReadOnly _services As Object()

        Public Sub New(editor As SolbeLia.ProfileEditor.Application)
            _services = {ProfileEditorApi.Register(editor)}
        End Sub

        Public Function GetService(Of T As Class)() As T
            Return _services.OfType(Of T)().FirstOrDefault()
        End Function

        ''' <summary>
        ''' Disposing the registration revokes it, so other processes stop finding this editor.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each service In _services.OfType(Of IDisposable)()
                service.Dispose()
            Next
        End Sub
    End Class
End Namespace
