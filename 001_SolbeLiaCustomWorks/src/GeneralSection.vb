''' <summary>
''' The profile's general values.
''' </summary>
Public Class GeneralSection : Inherits ProfileSection
End Class
