Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace Global.SolbeLia.ProfileEditor
    ''' <summary>
    ''' The profile editors running on this machine. Each is registered in the running object
    ''' table under an item moniker that names the editor and its process; disposing the
    ''' registration revokes it.
    ''' </summary>
    Public Class ProfileEditorApi : Implements IDisposable
        ''' <summary>
        ''' Every editor's item begins with this prefix, and GetInstances matches on it; an editor
        ''' registered under another prefix is not found.
        ''' </summary>
        Private Const ItemPrefix As String = "SolbeLia.ProfileEditor."
        ''' <summary>
        ''' The table keeps a strong reference to the editor until the registration is revoked.
        ''' </summary>
        Private Const RegistrationKeepsAlive As Integer = 1
        ''' <summary>
        ''' The process id makes the item unique per process; in process 1234 it is
        ''' SolbeLia.ProfileEditor.1234.
        ''' </summary>
        Private Shared ReadOnly OwnItem As String = ItemPrefix & Environment.ProcessId
        Private ReadOnly _cookie As Integer

        ''' <summary>
        ''' With PreserveSig False, a failing HRESULT becomes an exception and the out parameter
        ''' becomes the return value; this holds for all three imports.
        ''' </summary>
        <DllImport("ole32.dll", PreserveSig:=False)>
        Private Shared Function GetRunningObjectTable(reserved As Integer) As IRunningObjectTable
        End Function

        <DllImport("ole32.dll", PreserveSig:=False, CharSet:=CharSet.Unicode)>
        Private Shared Function CreateItemMoniker(delimiter As String, item As String) As IMoniker
        End Function

        <DllImport("ole32.dll", PreserveSig:=False)>
        Private Shared Function CreateBindCtx(reserved As Integer) As IBindCtx
        End Function

        Private Sub New(cookie As Integer)
            _cookie = cookie
        End Sub

        Public Shared Function Register(editor As Application) As IDisposable
            ' With the delimiter !, the moniker's display name is !SolbeLia.ProfileEditor.1234 in
            ' process 1234, the form GetInstances compares against.
            Dim moniker = CreateItemMoniker("!", OwnItem)
            ' The cookie from Register is kept so that Dispose revokes exactly this registration.
            Return New ProfileEditorApi(GetRunningObjectTable(0).Register(RegistrationKeepsAlive, editor, moniker))
        End Function

        ''' <summary>The editors of the other processes; the caller releases each.</summary>
        Public Shared Function GetInstances() As IEnumerable(Of Object)
            Dim table = GetRunningObjectTable(0)
            Dim context = CreateBindCtx(0)
            Dim monikers As IEnumMoniker = Nothing
            table.EnumRunning(monikers)
            Dim instances As New List(Of Object)
            Dim moniker(0) As IMoniker
            ' Next returns 0 while it fetched the one moniker asked for and 1 once the table is
            ' exhausted.
            While monikers.Next(1, moniker, IntPtr.Zero) = 0
                Dim displayName As String = Nothing
                moniker(0).GetDisplayName(context, Nothing, displayName)
                ' Skips other kinds of entries and this process's own editor, so each editor sees
                ' only the others.
                If displayName.StartsWith("!" & ItemPrefix) AndAlso displayName <> "!" & OwnItem Then
                    Dim instance As Object = Nothing
                    ' Adds the registered editor object, which callers use late-bound.
                    table.GetObject(moniker(0), instance)
                    instances.Add(instance)
                End If
            End While
            Return instances
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            GetRunningObjectTable(0).Revoke(_cookie)
        End Sub
    End Class
End Namespace
