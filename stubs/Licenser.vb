' Stand-in for the licensing of Xceed's DataGrid for WPF, which can't be had here. It keeps the
' key it is given and checks nothing; the editor's grids are WPF's own DataGrid.
Namespace Global.Xceed.Wpf.DataGrid
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
