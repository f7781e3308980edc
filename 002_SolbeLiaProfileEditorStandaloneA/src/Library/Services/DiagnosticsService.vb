Imports System.IO
Imports Microsoft.Win32

Namespace Global.SolbeLia.Library.Services
    ''' <summary>
    ''' Writes the trace to a log file in the folder named by the value TraceDirectory under
    ''' HKEY_CURRENT_USER\registryKey, else in the temporary folder.
    ''' </summary>
    Public Class DiagnosticsService : Implements IDisposable
        Private ReadOnly _registryKey As String
        Private ReadOnly _logFileName As String
        Private _listener As TextWriterTraceListener

        Public Sub New(registryKey As String, logFileName As String)
            _registryKey = registryKey
            _logFileName = logFileName
        End Sub

        Public Sub BeginTrace()
            ' Registry.GetValue gives Nothing when the key or the value is absent. A missing or
            ' empty folder falls back to the temporary folder, so the log becomes the temporary
            ' folder plus the log file name.
            Dim directory = CStr(Registry.GetValue("HKEY_CURRENT_USER\" & _registryKey, "TraceDirectory", Nothing))
            Dim logPath = Path.Combine(If(String.IsNullOrEmpty(directory), Path.GetTempPath(), directory), _logFileName)
            Try
                ' Opens in append mode, so earlier runs' traces are kept, and AutoFlush writes
                ' each line at once. Any failure, such as a missing folder, is rethrown as
                ' TraceHelperException naming the path.
                _listener = New TextWriterTraceListener(New StreamWriter(logPath, True) With {.AutoFlush = True})
            Catch ex As Exception
                Throw New TraceHelperException("Failed to open trace log " & logPath & ":" & vbCrLf & ex.Message, ex)
            End Try
            Trace.Listeners.Add(_listener)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Nothing is set when BeginTrace was never called or threw, so there is no listener to
            ' remove.
            If _listener Is Nothing Then Return
            Trace.Listeners.Remove(_listener)
            _listener.Close()
        End Sub
    End Class
End Namespace
