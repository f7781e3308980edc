Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Global.SolbeLia.Library.Application
    ''' <summary>
    ''' Makes the modes of the assembly that creates it.
    ''' </summary>
    Public Class CallingAssemblyModeFactory : Inherits ModeFactory
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub New(application As Object)
            MyBase.New(Assembly.GetCallingAssembly(), application)
        End Sub
    End Class
End Namespace
