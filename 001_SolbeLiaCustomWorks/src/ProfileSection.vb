''' <summary>
''' A part of a profile. Each concrete subclass is one section of every profile.
''' </summary>
Public MustInherit Class ProfileSection
    ''' <summary>The type's name less "Section", for example General.</summary>
    Public ReadOnly Property Name As String
        Get
            Return [GetType]().Name.Replace("Section", "")
        End Get
    End Property

    Public ReadOnly Property Values As New List(Of ProfileValue)
End Class
