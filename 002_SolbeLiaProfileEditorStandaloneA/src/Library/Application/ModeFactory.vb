Imports System.Reflection
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library.Application
    ''' <summary>
    ''' Makes the modes of an assembly by name: the type name less "Mode".
    ''' </summary>
    Public MustInherit Class ModeFactory
        Private ReadOnly _assembly As Assembly
        Private ReadOnly _application As Object
        Private ReadOnly _modeTypes As New Dictionary(Of String, Type)

        Protected Sub New(assembly As Assembly, application As Object)
            _assembly = assembly
            _application = application
        End Sub

        ''' <summary>Registers the concrete modes in the namespace that ends in the given name.</summary>
        Public Sub Initialize(name As String)
            For Each modeType In _assembly.GetTypes()
                If modeType.Namespace Like "*." & name AndAlso Not modeType.IsAbstract AndAlso GetType(IApplicationModeDescriptor).IsAssignableFrom(modeType) Then
                    _modeTypes(modeType.Name.Replace("Mode", "")) = modeType
                End If
            Next
        End Sub

        Public Function CreateMode(modeName As String) As IApplicationModeDescriptor
            Return DirectCast(Activator.CreateInstance(_modeTypes(modeName), _application), IApplicationModeDescriptor)
        End Function
    End Class
End Namespace
