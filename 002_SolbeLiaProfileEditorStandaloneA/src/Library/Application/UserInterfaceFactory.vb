Imports System.Windows.Media
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library.Application
    ''' <summary>
    ''' Makes the windows of an editor and closes those still open when it is disposed.
    ''' </summary>
    Public Class UserInterfaceFactory : Implements IDisposable
        ''' <summary>
        ''' Windows made here that are not yet closed; each one removes itself through its
        ''' Terminated handler.
        ''' </summary>
        Private ReadOnly _openUserInterfaces As New List(Of UserInterface)

        Public Function CreateUserInterface(icon As ImageSource) As IUserInterface
            Dim userInterface As New UserInterface With {.Icon = icon}
            _openUserInterfaces.Add(userInterface)
            AddHandler userInterface.Terminated, Sub() _openUserInterfaces.Remove(userInterface)
            Return userInterface
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Loops over a copy because each Close raises Terminated, and its handler removes that
            ' window from the list while the loop runs; changing the list being enumerated would
            ' throw.
            For Each userInterface In _openUserInterfaces.ToList()
                userInterface.Close()
            Next
        End Sub
    End Class
End Namespace
