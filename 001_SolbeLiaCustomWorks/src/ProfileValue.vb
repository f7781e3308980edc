''' <summary>
''' A named value of a profile section.
''' </summary>
Public Class ProfileValue
    Public Property Name As String
    Public Property Value As String
End Class
