Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports Microsoft.Win32
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library
Imports SolbeLia.Library.Application
Imports SolbeLia.ProfileEditor.StandaloneApplication
Imports SolbeLia.ProfileEditor.UsageProxy.ProfileEditor

Namespace Global.SolbeLia.ProfileEditor
    ''' <summary>
    ''' The profile editor. Other editors call ActiveProfilePath and Activate on it late-bound,
    ''' from their own processes.
    ''' </summary>
    <ComVisible(True)>
    Public Class Application
        ''' <summary>
        ''' Supplies the factories in InitializeServices and decides in CanActivateMode whether a
        ''' mode may start. Its HostType tells whether there is a window.
        ''' </summary>
        Private ReadOnly _host As IApplicationHost
        ''' <summary>
        ''' Tasks wait here until RunPendingTasks runs them, oldest first.
        ''' </summary>
        Private ReadOnly _pendingTasks As New Queue(Of Action)
        ''' <summary>
        ''' Every task's work gets this token. TerminateApplication cancels it, and the field is
        ''' never replaced, so work that runs after termination sees it already cancelled.
        ''' </summary>
        Private ReadOnly _cancellation As New CancellationTokenSource()
        Private _modeFactory As ModeFactory
        Private _viewFactory As ViewFactory
        Private _userInterfaceFactory As UserInterfaceFactory
        Private _imageResource As ImageResource

        Public Sub New(host As IApplicationHost)
            _host = host
        End Sub

        Public ReadOnly Property ActiveMode As IApplicationModeDescriptor

        ''' <summary>The editor's window; Nothing on the command line.</summary>
        Public ReadOnly Property MainUserInterface As IUserInterface

        ''' <summary>The active profile's path as it was given.</summary>
        Public ReadOnly Property ActiveProfilePath As String
            Get
                ' Gives Nothing when no mode is active or the active mode is not a profile editor.
                ' A new, unsaved profile also gives Nothing, because its Path is unset.
                Return TryCast(ActiveMode, ProfileEditorMode)?.Profile.Path
            End Get
        End Property

        Public Shared Sub InitializeUsageProxy()
            UsageRecorder.Record("usage proxy opened")
        End Sub

        Public Shared Sub TerminateUsageProxy()
            UsageRecorder.Record("usage proxy closed")
        End Sub

        ''' <summary>
        ''' Must run before InitializeApplication and ActivateProfileEditorMode, which use these
        ''' factories.
        ''' </summary>
        Public Sub InitializeServices()
            _modeFactory = _host.GetService(Of ModeFactory)()
            _viewFactory = _host.GetService(Of ViewFactory)()
            _userInterfaceFactory = _host.GetService(Of UserInterfaceFactory)()
            _imageResource = _host.GetService(Of ImageResource)()
        End Sub

        Public Sub TerminateServices()
            _modeFactory = Nothing
            _viewFactory = Nothing
            _userInterfaceFactory = Nothing
            _imageResource = Nothing
        End Sub

        Public Sub InitializeApplication()
            If _host.HostType = ApplicationHostType.Standalone Then
                ' Only a standalone host gets a window, carrying the ProfileEditor image. On the
                ' command line MainUserInterface stays Nothing.
                _MainUserInterface = _userInterfaceFactory.CreateUserInterface(_imageResource.GetImage("ProfileEditor"))
            End If
        End Sub

        Public Sub TerminateApplication()
            ' Cancels the shared token, so work still running or still queued sees the
            ' cancellation.
            _cancellation.Cancel()
            _ActiveMode = Nothing
            _MainUserInterface = Nothing
        End Sub

        ''' <summary>Opens the profile, or a new one when the name is empty, in the editor.</summary>
        Public Sub ActivateProfileEditorMode(profileName As String)
            ' The factory looks up the type registered under ProfileEditor and constructs it with
            ' the object the factory was given.
            Dim mode = DirectCast(_modeFactory.CreateMode("ProfileEditor"), ProfileEditorMode)
            ' When the host refuses, no profile is opened and the active mode stays as it was.
            If Not _host.CanActivateMode(mode) Then Return
            mode.Open(profileName)
            _ActiveMode = mode
            If MainUserInterface IsNot Nothing Then
                ' For example, a name ending in work.xml gives the header Profile Editor -
                ' work.xml, and an empty name gives Profile Editor.
                MainUserInterface.Header = If(String.IsNullOrEmpty(profileName), "Profile Editor", "Profile Editor - " & IO.Path.GetFileName(profileName))
                ' Each activation builds a new view over the new mode, which replaces the window's
                ' content.
                MainUserInterface.Show(_viewFactory.CreateView(mode))
            End If
        End Sub

        ''' <summary>
        ''' Queues work for RunPendingTasks. Without failed, its exception reaches the caller of
        ''' RunPendingTasks; cancelPending drops the tasks queued before it.
        ''' </summary>
        Public Sub EnqueueTask(work As Action(Of CancellationToken), description As String, completed As Action, failed As Action(Of Exception), runInBackground As Boolean, cancelPending As Boolean)
            ' Clears only what is already queued; the task added next still runs.
            If cancelPending Then _pendingTasks.Clear()
            _pendingTasks.Enqueue(Sub()
                                      Trace.TraceInformation(description)
                                      Try
                                          ' Background work runs on the thread pool, but the
                                          ' caller still waits for it, so tasks keep their order.
                                          ' GetResult rethrows the work's own exception rather
                                          ' than an AggregateException.
                                          If runInBackground Then Task.Run(Sub() work(_cancellation.Token)).GetAwaiter().GetResult() Else work(_cancellation.Token)
                                      Catch ex As Exception When failed IsNot Nothing
                                          failed(ex)
                                          Return
                                      End Try
                                      completed?.Invoke()
                                  End Sub)
        End Sub

        ''' <summary>Runs the queued tasks in order, one after the other.</summary>
        Public Sub RunPendingTasks()
            ' The count is checked on each pass, so tasks enqueued by a running task also run
            ' before this returns.
            While _pendingTasks.Count > 0
                _pendingTasks.Dequeue()()
            End While
        End Sub

        ''' <summary>
        ''' Reads the Theme value under the current user's registry; gives Nothing when the key or
        ''' the value is absent.
        ''' </summary>
        Public Function GetCustomWorksTheme() As String
            Return CStr(Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\GarneRia Software\CustomWorks 6\General", "Theme", Nothing))
        End Function

        ''' <summary>Brings the editor's window forward; called from another process.</summary>
        Public Sub Activate()
            ' The cast needs MainUserInterface to be a window. Dispatcher.Invoke runs Activate on
            ' the thread that owns the window, whichever thread calls.
            Dim window = DirectCast(MainUserInterface, Window)
            window.Dispatcher.Invoke(Sub() window.Activate())
        End Sub
    End Class
End Namespace
