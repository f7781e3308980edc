Imports System.Windows.Controls
Imports Microsoft.Win32

''' <summary>
''' The profile editor's view: a tab per section, each a grid over its values, and a Save button
''' that asks for a file when the profile has none yet.
''' </summary>
Public Class ProfileEditorView : Inherits DockPanel
    Public Sub New(mode As ProfileEditorMode)
        Dim saveButton As New Button With {.Content = "Save"}
        AddHandler saveButton.Click, Sub()
                                         Dim path = mode.Profile.Path
                                         If String.IsNullOrEmpty(path) Then
                                             Dim dialog As New SaveFileDialog With {.Filter = "Profile (*.xml)|*.xml"}
                                             If dialog.ShowDialog() <> True Then Return
                                             path = dialog.FileName
                                         End If
                                         mode.Save(path)
                                     End Sub
        SetDock(saveButton, Dock.Bottom)
        Children.Add(saveButton)
        Dim sectionTabs As New TabControl
        For Each section In mode.Profile.Sections
            sectionTabs.Items.Add(New TabItem With {.Header = section.Name, .Content = New DataGrid With {.ItemsSource = section.Values}})
        Next
        Children.Add(sectionTabs)
    End Sub
End Class
