''' <summary>
''' A profile: one section of each concrete <see cref="ProfileSection"/> type of this assembly,
''' kept in an XML file with an element per section that holds its values.
''' </summary>
Public Class Profile
    ''' <summary>The file the profile was loaded from or saved to, as it was given.</summary>
    Public Property Path As String

    Public ReadOnly Property Sections As List(Of ProfileSection) = (From sectionType In GetType(Profile).Assembly.GetTypes()
                                                                   Where sectionType.IsSubclassOf(GetType(ProfileSection)) AndAlso Not sectionType.IsAbstract
                                                                   Select DirectCast(Activator.CreateInstance(sectionType), ProfileSection)).ToList()

    ''' <summary>A section whose element the file lacks stays empty.</summary>
    Public Shared Function Load(path As String) As Profile
        Dim profile As New Profile With {.Path = path}
        Dim document = XDocument.Load(path)
        For Each section In profile.Sections
            section.Values.AddRange(From value In document.Root.Elements(section.Name).<Value>
                                    Select New ProfileValue With {.Name = value.@Name, .Value = value.Value})
        Next
        Return profile
    End Function

    Public Sub Save(path As String)
        Dim document = <Profile><%= From section In Sections
                                    Select New XElement(section.Name, From value In section.Values
                                                                      Select <Value Name=<%= value.Name %>><%= value.Value %></Value>) %></Profile>
        document.Save(path)
        Me.Path = path
    End Sub
End Class
