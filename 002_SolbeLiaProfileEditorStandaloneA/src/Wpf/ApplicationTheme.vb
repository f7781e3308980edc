Imports System.Windows

Namespace Global.SolbeLia.Wpf
    ''' <summary>
    ''' The application's look: WPF's Aero2 theme.
    ''' </summary>
    Public Module ApplicationTheme
        Public Sub DefineApplicationTheme()
            ' Merges WPF's Aero2 normal-color theme into the application's resources, so elements
            ' without their own style take that look. It needs a running Application.
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/PresentationFramework.Aero2;component/themes/Aero2.NormalColor.xaml", UriKind.Relative)})
        End Sub
    End Module
End Namespace
