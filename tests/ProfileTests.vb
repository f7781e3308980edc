Imports System.IO
Imports Xunit

''' <summary>
''' The profile model as the editor uses it: opened, saved, and built into feature files.
''' </summary>
Public Class ProfileTests : Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a fresh temporary folder, which
    ''' Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly _directory As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_directory, True)
    End Sub

    Private Shared Function Section(Of T As ProfileSection)(profile As Profile) As T
        Return profile.Sections.OfType(Of T)().Single()
    End Function

    <Fact>
    Public Sub NewProfileHoldsOneEmptySectionOfEachConcreteType()
        Dim profile As New Profile()
        ' Sections come from reflection over the assembly, whose order isn't fixed, so the names
        ' are sorted before comparing. Adding a concrete section type would fail this test.
        Assert.Equal({"Features", "General"}, profile.Sections.Select(Function(s) s.Name).OrderBy(Function(n) n))
        Assert.All(profile.Sections, Sub(s) Assert.Empty(s.Values))
    End Sub

    <Fact>
    Public Sub SavedProfileLoadsWithItsValuesAndPath()
        Dim path = IO.Path.Combine(_directory, "profile.xml")
        Dim profile As New Profile()
        ' The ampersand and angle brackets check that values are escaped on save and restored
        ' unchanged on load.
        Section(Of GeneralSection)(profile).Values.Add(New ProfileValue With {.Name = "Owner", .Value = "Ann & Bob"})
        Section(Of FeaturesSection)(profile).Values.Add(New ProfileValue With {.Name = "a.txt", .Value = "<first>"})
        Section(Of FeaturesSection)(profile).Values.Add(New ProfileValue With {.Name = "b.txt", .Value = "second"})
        profile.Save(path)

        Dim loaded = Profile.Load(path)

        ' Save records the path on the saved profile and Load on the loaded one, each exactly as
        ' given.
        Assert.Equal(path, profile.Path)
        Assert.Equal(path, loaded.Path)
        Assert.Equal({"Owner=Ann & Bob"}, Section(Of GeneralSection)(loaded).Values.Select(Function(v) v.Name & "=" & v.Value))
        Assert.Equal({"a.txt=<first>", "b.txt=second"}, Section(Of FeaturesSection)(loaded).Values.Select(Function(v) v.Name & "=" & v.Value))
    End Sub

    <Fact>
    Public Sub SectionMissingFromFileLoadsEmpty()
        Dim path = IO.Path.Combine(_directory, "profile.xml")
        ' The file has no General element, so that section finds no values and stays empty.
        File.WriteAllText(path, "<Profile><Features><Value Name=""a.txt"">text</Value></Features></Profile>")

        Dim loaded = Profile.Load(path)

        Assert.Empty(Section(Of GeneralSection)(loaded).Values)
        Assert.Single(Section(Of FeaturesSection)(loaded).Values)
    End Sub

    <Fact>
    Public Sub BuildWritesOneFilePerFeatureWithItsText()
        Dim path = IO.Path.Combine(_directory, "profile.xml")
        File.WriteAllText(path, "<Profile><General><Value Name=""Owner"">Ann</Value></General><Features><Value Name=""a.txt"">first</Value><Value Name=""b.txt"">second</Value></Features></Profile>")
        ' Builds into its own subfolder, so the profile.xml beside it is not counted among the
        ' output files.
        Dim target = Directory.CreateDirectory(IO.Path.Combine(_directory, "features")).FullName

        Section(Of FeaturesSection)(Profile.Load(path)).Build(target)

        ' Only the Features values become files; the General value Owner must not appear among
        ' them.
        Assert.Equal({"a.txt", "b.txt"}, Directory.GetFiles(target).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(n) n))
        Assert.Equal("first", File.ReadAllText(IO.Path.Combine(target, "a.txt")))
        Assert.Equal("second", File.ReadAllText(IO.Path.Combine(target, "b.txt")))
    End Sub
End Class
