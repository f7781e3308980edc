' Hosts the profile editor as a standalone WPF application and serves as its IApplicationHost. On
' startup it begins tracing, sets up the theme and usage proxy, creates the editor, and
' initialises the host's services before the editor's own. It then acts on the command-line
' arguments: it opens a profile, builds help topic files or feature files, or shows usage. Failing
' paths end the process with an ExitCode value. The host answers service requests from itself, its
' factories and its image resource before falling back to the Services object. On exit it tears
' everything down roughly in reverse order of creation, disposing diagnostics last.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports ActiproSoftware
Imports SolbeLia.CustomWorks
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library
Imports SolbeLia.Library.Application
Imports SolbeLia.Library.Services
Imports SolbeLia.ProfileEditor.UsageProxy
Imports SolbeLia.Wpf
Imports Xceed.Wpf.DataGrid

Public Class Application : Inherits System.Windows.Application : Implements IApplicationHost
    Private _diagnosticsService As DiagnosticsService
    Private _profileEditor As SolbeLia.ProfileEditor.Application
    ''' <summary>
    ''' Declared WithEvents so that the UI's Terminated event shuts the application down; it is
    ''' assigned only at the end of a startup path that does not exit early.
    ''' </summary>
    Private WithEvents _mainUserInterface As IUserInterface
    Private _state As IDisposable
    Private _userInterfaceFactory As UserInterfaceFactory
    Private _viewFactory As ViewFactory
    Private _modeFactory As ModeFactory
    Private _services As Services
    Private _imageResource As ImageResource
    ''' <summary>
    ''' Stays Standalone unless the -BuildFeatures command switches it to CommandLine before the
    ''' editor is initialised.
    ''' </summary>
    Private _hostType As ApplicationHostType = ApplicationHostType.Standalone

    Public ReadOnly Property ProfileEditor() As SolbeLia.ProfileEditor.Application
        Get
            Return _profileEditor
        End Get
    End Property

    Public ReadOnly Property MainUserInterface() As IUserInterface
        Get
            Return _mainUserInterface
        End Get
    End Property


    Protected Overrides Sub OnStartup(ByVal e As System.Windows.StartupEventArgs)
        ' MyBase.OnStartup raises the Startup event handled below, so the Xceed licence key is
        ' assigned before any startup code runs.
        Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"
        MyBase.OnStartup(e)
    End Sub

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' The outer Try turns any startup failure into a message, a usage record and shutdown with
        ' ExitCode.UnhandledException.
        Try
            ' A failure to start tracing only shows a message box; startup continues without a
            ' trace.
            Try
                _diagnosticsService = New DiagnosticsService("SOFTWARE\GarneRia Software\CustomWorks 6\General", "ProfileEditorTrace.log")
                _diagnosticsService.BeginTrace()
            Catch ex As TraceHelperException
                MessageBox.Show(ex.Message)
            Catch ex As Exception
                MessageBox.Show("Failed to start trace writer:" & vbCrLf & ex.Message)
            End Try

            ApplicationTheme.DefineApplicationTheme()
            SolbeLia.ProfileEditor.Application.InitializeUsageProxy()
            _state = New UsageProxy.ProfileEditor.StandaloneApplication(My.Application.Info.Version.ToString())
            ' The editor is given this host, and it must exist before the host's
            ' InitializeServices, which reads its theme and hands it to the mode factory and
            ' Services.
            _profileEditor = New SolbeLia.ProfileEditor.Application(Me)
            DirectCast(Me, IApplicationHost).InitializeServices()
            _profileEditor.InitializeServices()
            UsageProxy.ProfileEditor.Application.Startup()
            ' When the editor comes up in the mode named "Activation", all argument handling is
            ' skipped and only the main UI reference is captured below.
            If Not _profileEditor.ActiveMode Is Nothing AndAlso _profileEditor.ActiveMode.Name.Equals("Activation") Then
            Else
                ' With no arguments the editor opens in its mode with an empty profile name.
                If e.Args.Count = 0 Then
                    ' execute as usual
                    _profileEditor.InitializeApplication()
                    _profileEditor.ActivateProfileEditorMode(String.Empty)
                Else
                    ' The first argument is the command and the second, when present, is the
                    ' profile path. A lone argument that names an existing file, such as a profile
                    ' path from a shell open, is treated as "-EditProfile" with that path.
                    Dim arg As String = e.Args.First
                    Dim profileName As String = String.Empty
                    If e.Args.Count = 1 Then
                        profileName = e.Args.First
                        If IO.File.Exists(profileName) Then
                            arg = "-EditProfile"
                        End If
                    ElseIf e.Args.Count > 1 Then
                        profileName = e.Args(1)
                    End If

                    Select Case arg
                        Case "-BuildHelpTopics"
                            Console.WriteLine("Building help topics for sections.")
                            ' Here Args(1) is the target directory and Args(2) a file pattern for
                            ' the template. With fewer than three arguments, indexing throws, and
                            ' the outer Catch ends the process with UnhandledException.
                            Dim targetDirectoryInfo As New DirectoryInfo(e.Args(1))
                            If targetDirectoryInfo.Exists Then
                                Dim templateFileName = e.Args(2)
                                Dim templateFile = targetDirectoryInfo.GetFiles(templateFileName).FirstOrDefault
                                If templateFile Is Nothing OrElse Not templateFile.Exists Then
                                    Console.WriteLine("Template file does not exist.")
                                    Me.Shutdown(ExitCode.InvalidArguments)
                                    Exit Sub
                                End If
                                ' Every concrete ProfileSection subclass in the assembly that
                                ' defines Profile gets one topic file.
                                For Each sectionInfo In GetType(Profile).Assembly.GetTypes()
                                    If sectionInfo.IsSubclassOf(GetType(ProfileSection)) AndAlso Not sectionInfo.IsAbstract Then
                                        ' A type named FooSection gives the file "foosection.xml".
                                        Dim targetFileName = String.Format("{0}.xml", sectionInfo.Name.ToLowerInvariant)
                                        ' Files that already exist are left untouched, so a rerun
                                        ' only adds topics for new sections.
                                        If targetDirectoryInfo.GetFiles(targetFileName).Length = 0 Then
                                            Dim targetFilePath = String.Concat(targetDirectoryInfo.FullName, "\", targetFileName)
                                            templateFile.CopyTo(targetFilePath)
                                            Dim templateDoc = New Xml.XmlDocument()
                                            templateDoc.Load(targetFilePath)
                                            ' Replace removes every "Section" in the name, so
                                            ' FooSection gets the title and heading text "Foo".
                                            templateDoc.SelectSingleNode("/topic/title").InnerText = sectionInfo.Name.Replace("Section", "")
                                            templateDoc.SelectSingleNode("//text[@styleclass=""Heading1""]").InnerText = sectionInfo.Name.Replace("Section", "")
                                            ' The template's body paragraphs are removed, leaving
                                            ' a topic with only its title and heading.
                                            Dim paragraphs = templateDoc.SelectNodes("/topic/body/para")
                                            For Each paragraph As Xml.XmlElement In paragraphs
                                                paragraph.ParentNode.RemoveChild(paragraph)
                                            Next
                                            templateDoc.Save(targetFilePath)
                                        End If
                                    End If
                                Next
                                Me.Shutdown(ExitCode.Success)
                            Else
                                Console.WriteLine("Target directory does not exist.")
                                Me.Shutdown(ExitCode.TargetDirectoryNotFound)
                            End If
                        Case "-EditProfile"
                            ' check the profile name
                            If Not String.IsNullOrEmpty(profileName) AndAlso Not IO.File.Exists(profileName) Then
                                Me.Shutdown(ExitCode.ProfileNotFound)
                                Exit Sub
                            End If
                            Dim profileEditInstances As IEnumerable(Of Object) = Nothing
                            Try
                                ' Running editors are reached as late-bound objects through
                                ' InvokeMember, and their ActiveProfilePath is compared with the
                                ' requested path as an exact string.
                                profileEditInstances = ProfileEditorApi.GetInstances()
                                If Not profileEditInstances Is Nothing Then
                                    For Each profileEditInstance In profileEditInstances
                                        If CStr(profileEditInstance.GetType.InvokeMember("ActiveProfilePath", BindingFlags.GetProperty, Nothing, profileEditInstance, Nothing)) = profileName Then
                                            Dim str As New StringBuilder()
                                            str.AppendLine("Profile editor is already active for the profile you are about to edit.")
                                            str.AppendLine("")
                                            str.AppendLine("Do you want to launch a new editor?")
                                            ' No is the default answer: it brings the running
                                            ' editor forward and ends this process with Success.
                                            If MessageBox.Show(str.ToString, "Editor already running", MessageBoxButton.YesNo, MessageBoxImage.Information, MessageBoxResult.No) = MessageBoxResult.No Then
                                                profileEditInstance.GetType.InvokeMember("Activate", BindingFlags.InvokeMethod, Nothing, profileEditInstance, Nothing)
                                                Me.Shutdown(ExitCode.Success)
                                                Exit Sub
                                            End If
                                        End If
                                    Next
                                End If

                            Finally
                                ' Finally also runs on the Exit Sub above, so every returned
                                ' instance is released whichever way the loop ends.
                                If Not profileEditInstances Is Nothing Then
                                    For Each profileEditInstance In profileEditInstances
                                        Marshal.ReleaseComObject(profileEditInstance)
                                    Next
                                End If
                            End Try
                            _profileEditor.InitializeApplication()
                            _profileEditor.ActivateProfileEditorMode(profileName)

                        Case "-BuildFeatures"
                            ' The host type is set before InitializeApplication so that anything
                            ' reading HostType during initialisation sees CommandLine.
                            _hostType = ApplicationHostType.CommandLine
                            _profileEditor.InitializeApplication()
                            ' check the profile name
                            If Not String.IsNullOrEmpty(profileName) AndAlso Not File.Exists(profileName) Then
                                Me.Shutdown(ExitCode.ProfileNotFound)
                                Exit Sub
                            End If
                            ' At least three arguments are required: the command, the profile path
                            ' and the target directory.
                            If e.Args.Count > 2 Then
                                Dim targetDirectoryName = e.Args(2)
                                If Directory.Exists(targetDirectoryName) Then
                                    ' The two tasks run in the order queued. The second casts
                                    ' ActiveMode to ProfileEditorMode, which relies on the first
                                    ' having activated the profile editor mode.
                                    _profileEditor.EnqueueTask(Sub(token)
                                                                   _profileEditor.ActivateProfileEditorMode(profileName)
                                                               End Sub, "blabla", Nothing, Nothing, False, False)
                                    _profileEditor.EnqueueTask(Sub(token)
                                                                   DirectCast(ProfileEditor.ActiveMode, ProfileEditorMode).BuildFeatures(targetDirectoryName)
                                                               End Sub, "blabla", Nothing, Nothing, False, False)
                                    ' RunPendingTasks runs the queued tasks before the default
                                    ' Shutdown, which exits with code zero.
                                    _profileEditor.RunPendingTasks()
                                    Me.Shutdown()
                                Else
                                    Me.Shutdown(ExitCode.TargetDirectoryNotFound)
                                End If
                                ' Exit Sub skips capturing the main UI, so no Terminated handler
                                ' is attached in command-line builds.
                                Exit Sub
                            Else
                                Me.Shutdown(ExitCode.InvalidArguments)
                                Exit Sub
                            End If
                        Case "-EditFeatures"
                            ' check the profile name
                            If Not String.IsNullOrEmpty(profileName) AndAlso Not File.Exists(profileName) Then
                                Me.Shutdown(ExitCode.ProfileNotFound)
                                Exit Sub
                            End If
                            If e.Args.Count > 2 Then
                                Dim targetDirectoryName = e.Args(2)
                                _profileEditor.InitializeApplication()
                                _profileEditor.ActivateProfileEditorMode(profileName)
                                ' The header is prefixed so the window shows that saves trigger a
                                ' feature build, e.g. "** Building features in X **" for a header
                                ' X.
                                With _profileEditor.MainUserInterface
                                    .Header = String.Format("** Building features in {0} **", .Header)

                                End With
                                Dim mode = DirectCast(_profileEditor.ActiveMode, ProfileEditorMode)
                                ' Each save of the profile queues a new feature build on the
                                ' thread pool, so the UI thread is not blocked. Nothing
                                ' unsubscribes the handler, and the editor stays open.
                                AddHandler mode.ProfileSaved, Sub()
                                                                  ThreadPool.QueueUserWorkItem(Sub()
                                                                                                   mode.BuildFeatures(targetDirectoryName)
                                                                                               End Sub)
                                                              End Sub
                            Else
                                Me.Shutdown(ExitCode.InvalidArguments)
                                Exit Sub
                            End If
                        Case "-Help", "-?"
                            Dim b As New StringBuilder
                            b.AppendLine("Usage:")
                            ' The usage line uses the assembly name, so it matches whatever the
                            ' executable is built as.
                            b.AppendLine(String.Format("{0} [command] {{arguments}}", My.Application.Info.AssemblyName))
                            b.AppendLine("Valid commands:")
                            b.AppendLine("-EditProfile {path_to_profile}")
                            b.AppendLine("Opens profile for editing.")
                            b.AppendLine("-BuildFeatures {path_to_profile target_directory_name}")
                            b.AppendLine("Builds profile features to external files into target directory.")
                            b.AppendLine("-EditFeatures {path_to_profile target_directory_name}")
                            b.AppendLine("Builds profile features to external files into target directory interactively.")
                            b.AppendLine("-Help|-?")
                            b.AppendLine("Shows this help message.")
                            MessageBox.Show(b.ToString, "Profile Editor Command Line Usage", MessageBoxButton.OK, MessageBoxImage.Information)
                            ' Shutdown without an argument exits with code zero after the message
                            ' box closes.
                            Me.Shutdown()
                            Exit Sub
                        ' Unrecognised commands exit with InvalidArguments and show nothing.
                        Case Else
                            Me.Shutdown(ExitCode.InvalidArguments)
                            Exit Sub
                    End Select

                End If
            End If
            ' Paths that reach this line leave the editor open; hooking its UI means closing it
            ' ends the application.
            _mainUserInterface = _profileEditor.MainUserInterface
        Catch ex As Exception
            Dim sb As New StringBuilder()
            sb.AppendLine("Unhandled exception occured while trying to start CustomWorks Profile Editor:")
            sb.AppendLine("Unhandled exception occured while trying to start Profile Editor:")
            sb.AppendLine(ex.ToString)
            sb.AppendLine("Stack trace:")
            sb.AppendLine(ex.StackTrace)
            sb.AppendLine("The application will now exit.")
            MsgBox(sb.ToString, MsgBoxStyle.Critical, "Error")
            Try
                ' If recording the exception fails too, the original exception is written to the
                ' trace instead, and the secondary error is dropped.
                UsageProxy.ProfileEditor.UsageRecorder.RecordException(ex)
            Catch ex1 As Exception
                Trace.TraceError(ex.ToString)
            End Try

            Me.Shutdown(ExitCode.UnhandledException)
        End Try
    End Sub

    ''' <summary>
    ''' Teardown runs roughly in reverse order of startup. The null-conditional calls cover a
    ''' startup that failed before the editor was created, and diagnostics go last so that earlier
    ''' shutdown steps can still trace.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        If Not _state Is Nothing Then
            _state.Dispose()
            _state = Nothing
        End If
        ' Closing is raised before the editor and services are terminated, so subscribers can
        ' still use them.
        OnClosing(EventArgs.Empty)
        _profileEditor?.TerminateApplication()
        _profileEditor?.TerminateServices()
        DirectCast(Me, IApplicationHost).TerminateServices()
        UsageProxy.ProfileEditor.Application.Shutdown()
        SolbeLia.ProfileEditor.Application.TerminateUsageProxy()
        If Not _diagnosticsService Is Nothing Then
            _diagnosticsService.Dispose()
            _diagnosticsService = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The view and mode factories are both keyed by the name "StandaloneApplication"; the view
    ''' factory also needs the editor's theme, so _profileEditor must already be set.
    ''' </summary>
    Private Sub IApplicationHost_InitializeServices() Implements IApplicationHost.InitializeServices
        _userInterfaceFactory = New UserInterfaceFactory()
        _viewFactory = New ViewFactory(Me.GetType.Assembly, "StandaloneApplication")
        Dim themeName = Me.ProfileEditor.GetCustomWorksTheme()
        _viewFactory.Initialize(themeName)
        _modeFactory = New CallingAssemblyModeFactory(_profileEditor)
        _modeFactory.Initialize("StandaloneApplication")
        _imageResource = New ImageResource(Me, ".png")
        _services = New Services(_profileEditor)
    End Sub

    Private Sub IApplicationHost_TerminateServices() Implements IApplicationHost.TerminateServices
        ' Only the UI factory and Services are disposed; the other references are just cleared.
        _userInterfaceFactory?.Dispose()
        _userInterfaceFactory = Nothing
        _viewFactory = Nothing
        _modeFactory = Nothing
        _services?.Dispose()
        _services = Nothing

    End Sub

    ''' <summary>
    ''' The host itself, then the mode, view and UI factories and the image resource are tried in
    ''' that order, and the first whose type is assignable to T wins. For example, asking for
    ''' IApplicationHost returns this instance. Anything else falls through to the Services object.
    ''' </summary>
    Public Function GetService(Of T As Class)() As T Implements IApplicationHost.GetService
        For Each service In {Me, _modeFactory, _viewFactory, _userInterfaceFactory, _imageResource}
            If GetType(T).IsAssignableFrom(service.GetType()) Then Return CType(service, T)
        Next
        Return _services.GetService(Of T)()
    End Function

    ReadOnly Property HostType() As ApplicationHostType Implements IApplicationHost.HostType
        Get
            Return _hostType
        End Get
    End Property

    ''' <summary>
    ''' Closing the main UI window ends the whole application.
    ''' </summary>
    Private Sub _mainUserInterface_Terminated(ByVal sender As Object, ByVal e As EventArgs) Handles _mainUserInterface.Terminated
        Me.Shutdown()
    End Sub

    Private Sub IApplicationHost_Close() Implements IApplicationHost.Close
        Me.Shutdown()
    End Sub

    ''' <summary>
    ''' Raised once from Application_Exit before the editor and services are terminated.
    ''' </summary>
    Public Event Closing As EventHandler

    Protected Sub OnClosing(ByVal e As EventArgs)
        RaiseEvent Closing(Me, e)
    End Sub

    ''' <summary>
    ''' Feed notifications are accepted and ignored by this host.
    ''' </summary>
    Public Sub OnCompleted() Implements IObserver(Of IFeed).OnCompleted
    End Sub

    Public Sub OnError([error] As Exception) Implements IObserver(Of IFeed).OnError
    End Sub

    Public Sub OnNext(value As IFeed) Implements IObserver(Of IFeed).OnNext
    End Sub

    ''' <summary>
    ''' The standalone host allows every mode.
    ''' </summary>
    Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean Implements IApplicationHost.CanActivateMode
        Return True
    End Function

    ''' <summary>
    ''' Returns zero when there is no editor, no main UI, or no window hosting it; otherwise it
    ''' returns that window's native handle converted with ToInt32.
    ''' </summary>
    ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get
            If _profileEditor Is Nothing Then Return Nothing
            If _profileEditor.MainUserInterface Is Nothing Then Return Nothing
            Dim w = Window.GetWindow(DirectCast(_profileEditor.MainUserInterface, System.Windows.DependencyObject))
            If w Is Nothing Then Return Nothing
            Dim helper As System.Windows.Interop.WindowInteropHelper = New System.Windows.Interop.WindowInteropHelper(w)
            Return helper.Handle.ToInt32
        End Get
    End Property
End Class
#Disable Warning IDE1006 ' Naming Styles
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.3.0"), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
Partial Friend NotInheritable Class MySettings
#Enable Warning IDE1006 ' Naming Styles
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' ApplicationSettingsBase.Synchronized wraps the single shared instance so that access to it
    ''' is synchronised across threads.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

End Class
