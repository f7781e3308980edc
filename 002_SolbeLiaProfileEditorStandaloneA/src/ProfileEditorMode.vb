Imports SolbeLia.CustomWorks
Imports SolbeLia.Interfaces.Application

''' <summary>
''' The editor's mode: a profile opened for editing, saved, and built into feature files.
''' </summary>
Public Class ProfileEditorMode : Implements IApplicationModeDescriptor, IPresenter
    Private ReadOnly _application As SolbeLia.ProfileEditor.Application

    Public Sub New(application As SolbeLia.ProfileEditor.Application)
        _application = application
    End Sub

    Public Event ProfileSaved As EventHandler

    Public ReadOnly Property Name As String Implements IApplicationModeDescriptor.Name
        Get
            Return "ProfileEditor"
        End Get
    End Property

    Public ReadOnly Property Profile As Profile

    ''' <summary>Opens the profile at the path, or a new one when the path is empty.</summary>
    Public Sub Open(path As String)
        _Profile = If(String.IsNullOrEmpty(path), New Profile(), Profile.Load(path))
    End Sub

    ''' <summary>Saves the profile through the editor's task queue, then raises ProfileSaved.</summary>
    Public Sub Save(path As String)
        _application.EnqueueTask(Sub(token) Profile.Save(path), "Saving profile " & path, Sub() RaiseEvent ProfileSaved(Me, EventArgs.Empty), Nothing, False, False)
        _application.RunPendingTasks()
    End Sub

    Public Sub BuildFeatures(targetDirectory As String)
        Profile.Sections.OfType(Of FeaturesSection)().Single().Build(targetDirectory)
    End Sub
End Class
