Namespace Global.SolbeLia.Library
    ''' <summary>
    ''' The trace log could not be opened.
    ''' </summary>
    Public Class TraceHelperException : Inherits Exception
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
