Imports System.Windows
Imports SolbeLia.Interfaces.Application

Namespace Global.SolbeLia.Library.Application
    ''' <summary>
    ''' A window whose title is the header; closing it raises Terminated.
    ''' </summary>
    Public Class UserInterface : Inherits Window : Implements IUserInterface
        ''' <summary>
        ''' Raised from OnClosed after Window's own closing work is done, so a listener such as
        ''' UserInterfaceFactory can drop the window from its open list.
        ''' </summary>
        Public Event Terminated As EventHandler Implements IUserInterface.Terminated

        Public Property Header As String Implements IUserInterface.Header
            Get
                Return Title
            End Get
            Set(value As String)
                Title = value
            End Set
        End Property

        ''' <summary>
        ''' Overloads keeps Window's parameterless Show reachable; the view becomes the content
        ''' first, so the window opens already showing it.
        ''' </summary>
        Public Overloads Sub Show(view As Object) Implements IUserInterface.Show
            Content = view
            Show()
        End Sub

        Protected Overrides Sub OnClosed(e As EventArgs)
            MyBase.OnClosed(e)
            RaiseEvent Terminated(Me, e)
        End Sub
    End Class
End Namespace
