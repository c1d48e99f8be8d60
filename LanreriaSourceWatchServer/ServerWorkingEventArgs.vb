' Carries the progress text that Server sends with its Working event; the constructor sets
' Description, which can be changed afterwards.
Option Explicit On
Option Strict On

Public Class ServerWorkingEventArgs
    Inherits EventArgs

    Private _description As String

    Public Sub New(ByVal description As String)
        MyBase.New()

        Me.Description = description
    End Sub

    Public Property Description() As String
        Get
            Return Me._description
        End Get

        Set(ByVal Value As String)
            Me._description = Value
        End Set
    End Property
End Class
