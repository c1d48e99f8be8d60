' Stand-in for Visual SourceSafe's COM type library (SourceSafeTypeLib), which can't be had here.
' It holds only what Server.vb calls, and does the work on a plain folder: the database is the
' folder that holds the INI file, project $/A/B is its subfolder A/B, and check-ins, check-outs
' and labels are kept in history.txt at the database's root.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices

Public Class VSSDatabaseClass
    Private _folder As String
    Private _username As String

    ''' <summary>
    ''' Fails with a COMException when the INI file is missing.
    ''' </summary>
    Public Sub Open(ByVal iniPath As String, ByVal username As String, ByVal password As String)
        Dim ini As String = LocalPath(iniPath)
        If Not File.Exists(ini) Then
            Throw New COMException("SourceSafe database not found: " & iniPath)
        End If
        Me._folder = Path.GetDirectoryName(Path.GetFullPath(ini))
        Me._username = username
    End Sub

    Public ReadOnly Property VSSItem(ByVal spec As String, ByVal deleted As Boolean) As VSSItem
        Get
            Return New VSSItem(Me, spec)
        End Get
    End Property

    Friend ReadOnly Property Folder() As String
        Get
            Return Me._folder
        End Get
    End Property

    Private ReadOnly Property HistoryFile() As String
        Get
            Return Path.Combine(Me._folder, "history.txt")
        End Get
    End Property

    ''' <summary>
    ''' One line an action: date, user, action, item, label and comment, separated by tabs.
    ''' </summary>
    Friend Sub Record(ByVal action As String, ByVal spec As String, ByVal label As String, ByVal comment As String)
        File.AppendAllText(HistoryFile, String.Join(vbTab, Now.ToString("s"), Me._username, action, spec, label, comment) & vbLf)
    End Sub

    ''' <summary>
    ''' The history lines of one item, oldest first, each split into its fields.
    ''' </summary>
    Friend Function History(ByVal spec As String) As List(Of String())
        Dim lines As New List(Of String())
        If File.Exists(HistoryFile) Then
            For Each line As String In File.ReadAllLines(HistoryFile)
                Dim fields As String() = line.Split(CChar(vbTab))
                If fields.Length = 6 AndAlso String.Equals(fields(3), spec, StringComparison.OrdinalIgnoreCase) Then
                    lines.Add(fields)
                End If
            Next
        End If
        Return lines
    End Function

    ''' <summary>
    ''' The callers pass Windows paths; this machine separates folders with a slash.
    ''' </summary>
    Friend Shared Function LocalPath(ByVal windowsPath As String) As String
        Return windowsPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function
End Class
