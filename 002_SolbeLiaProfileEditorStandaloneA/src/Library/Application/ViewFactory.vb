Imports System.Reflection
Imports System.Windows
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library.Application
    ''' <summary>
    ''' Makes the view of a presenter: the type of the assembly, in the namespace that ends in
    ''' the given name, whose constructor takes that presenter.
    ''' </summary>
    Public Class ViewFactory
        Private ReadOnly _assembly As Assembly
        Private ReadOnly _name As String
        Private _themeName As String

        Public Sub New(assembly As Assembly, name As String)
            _assembly = assembly
            _name = name
        End Sub

        ''' <summary>Keeps the theme each view merges: one of WPF's own, such as Classic or Luna.Metallic; Nothing for none.</summary>
        Public Sub Initialize(themeName As String)
            _themeName = themeName
        End Sub

        Public Function CreateView(presenter As IPresenter) As Object
            Dim viewType = _assembly.GetTypes().First(Function(t) t.Namespace Like "*." & _name AndAlso t.GetConstructor({presenter.GetType()}) IsNot Nothing)
            Dim view = DirectCast(Activator.CreateInstance(viewType, presenter), FrameworkElement)
            If Not String.IsNullOrEmpty(_themeName) Then
                view.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri(String.Format("/PresentationFramework.{0};component/themes/{1}.xaml", _themeName.Split("."c)(0), _themeName), UriKind.Relative)})
            End If
            Return view
        End Function
    End Class
End Namespace
