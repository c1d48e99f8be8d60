' Stand-in for Visual SourceSafe's COM type library (SourceSafeTypeLib), which can't be had here:
' one version of an item, as history.txt records it.
Option Explicit On
Option Strict On

Public Class VSSVersion
    Private _comment As String

    Friend Sub New(ByVal comment As String)
        Me._comment = comment
    End Sub

    Public ReadOnly Property Comment() As String
        Get
            Return Me._comment
        End Get
    End Property
End Class
