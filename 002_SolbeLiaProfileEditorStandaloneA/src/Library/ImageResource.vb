Imports System.Windows.Media.Imaging

Namespace Global.SolbeLia.Library
    ''' <summary>
    ''' Images built into the host's assembly as WPF resources, all with one extension.
    ''' </summary>
    Public Class ImageResource
        Private ReadOnly _host As Object
        Private ReadOnly _extension As String

        Public Sub New(host As Object, extension As String)
            _host = host
            _extension = extension
        End Sub

        Public Function GetImage(name As String) As BitmapImage
            Return New BitmapImage(New Uri(String.Format("pack://application:,,,/{0};component/{1}{2}", _host.GetType().Assembly.GetName().Name, name, _extension)))
        End Function
    End Class
End Namespace
