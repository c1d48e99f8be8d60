' Stand-in for Visual SourceSafe's COM type library (SourceSafeTypeLib), which can't be had here:
' a project or file of the folder database that VSSDatabaseClass opens.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices

Public Class VSSItem
    Private _database As VSSDatabaseClass
    Private _spec As String

    Friend Sub New(ByVal database As VSSDatabaseClass, ByVal spec As String)
        Me._database = database
        Me._spec = spec.TrimEnd("/"c)
    End Sub

    Private ReadOnly Property RepositoryPath() As String
        Get
            Return Path.Combine(Me._database.Folder, Me._spec.TrimStart("$"c).TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
        End Get
    End Property

    ''' <summary>
    ''' 0 for a project, 1 for a file.
    ''' </summary>
    Public ReadOnly Property Type() As Integer
        Get
            If Directory.Exists(RepositoryPath) Then
                Return 0
            End If
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Path.GetFileName(RepositoryPath)
        End Get
    End Property

    ''' <summary>
    ''' Ignores includeDeleted; the real library also returns deleted children when it is True.
    ''' </summary>
    Public ReadOnly Property Items(ByVal includeDeleted As Boolean) As VSSItem()
        Get
            Dim entries As String() = Directory.GetFileSystemEntries(RepositoryPath)
            Array.Sort(entries, StringComparer.Ordinal)
            Dim children As New List(Of VSSItem)
            For Each entry As String In entries
                children.Add(New VSSItem(Me._database, Me._spec & "/" & Path.GetFileName(entry)))
            Next
            Return children.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Compares the repository file with the local one; a missing local file is a COMException.
    ''' </summary>
    Public Function IsDifferent(ByVal local As String) As Boolean
        Dim localFile As String = VSSDatabaseClass.LocalPath(local)
        If Not File.Exists(localFile) Then
            Throw New COMException("Local file not found: " & local)
        End If
        Return Not File.ReadAllBytes(RepositoryPath).SequenceEqual(File.ReadAllBytes(localFile))
    End Function

    ''' <summary>
    ''' Ignores flags, which the real library reads for options such as recursion.
    ''' </summary>
    Public Sub [Get](ByVal local As String, ByVal flags As Integer)
        Dim localFile As String = VSSDatabaseClass.LocalPath(local)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(localFile)))
        File.Copy(RepositoryPath, localFile, True)
    End Sub

    ''' <summary>
    ''' The versions that adding and checking in made, newest first.
    ''' </summary>
    Public ReadOnly Property Versions(ByVal flags As Integer) As VSSVersion()
        Get
            Dim result As New List(Of VSSVersion)
            For Each fields As String() In Me._database.History(Me._spec)
                If fields(2) = "Added" OrElse fields(2) = "Checked in" Then
                    result.Insert(0, New VSSVersion(fields(5)))
                End If
            Next
            Return result.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' 1 while the item's latest check-out has no check-in after it, else 0.
    ''' </summary>
    Public ReadOnly Property IsCheckedOut() As Integer
        Get
            ' Gives only 0 or 1; the real library also returns 2 when the current user holds the
            ' check-out.
            Dim result As Integer = 0
            For Each fields As String() In Me._database.History(Me._spec)
                If fields(2) = "Checked out" Then
                    result = 1
                ElseIf fields(2) = "Checked in" Then
                    result = 0
                End If
            Next
            Return result
        End Get
    End Property

    Public Sub Checkout(ByVal comment As String, ByVal local As String, ByVal flags As Integer)
        [Get](local, flags)
        Me._database.Record("Checked out", Me._spec, "", comment)
    End Sub

    ''' <summary>
    ''' Copies the file in without checking for a check-out, whereas the real library fails on an
    ''' item that is not checked out.
    ''' </summary>
    Public Sub Checkin(ByVal comment As String, ByVal local As String, ByVal flags As Integer)
        File.Copy(VSSDatabaseClass.LocalPath(local), RepositoryPath, True)
        Me._database.Record("Checked in", Me._spec, "", comment)
    End Sub

    Public Sub Label(ByVal label As String, ByVal comment As String)
        Me._database.Record("Labeled", Me._spec, label, comment)
    End Sub
End Class
