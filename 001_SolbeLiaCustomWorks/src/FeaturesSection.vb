''' <summary>
''' The profile's features. Each value is a feature that builds to a file named by the value's
''' name and holding its text.
''' </summary>
Public Class FeaturesSection : Inherits ProfileSection
    Public Sub Build(targetDirectory As String)
        For Each feature In Values
            IO.File.WriteAllText(IO.Path.Combine(targetDirectory, feature.Name), feature.Value)
        Next
    End Sub
End Class
