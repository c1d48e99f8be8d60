' Keeps a build counter in LatestBuild.xml, the file beside the running assembly. LatestBuild
' holds a number and a time stamp and is the type XmlSerializer reads and writes, which is why it
' has a public parameterless constructor and read-write properties. GetLatestBuild only reads the
' stored build, while GetNewBuild advances it and writes it back, so each GetNewBuild call uses up
' one number.
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports System.Reflection

<Serializable()> Public Class LatestBuild
    Private _number As Long
    Private _date As Date

    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        Return Number.ToString() & " (" & Me.Date & ")"
    End Function

    Public Property Number() As Long
        Get
            Return Me._number
        End Get

        Set(ByVal Value As Long)
            Me._number = Value
        End Set
    End Property

    Public Property [Date]() As Date
        Get
            Return Me._date
        End Get

        Set(ByVal Value As Date)
            Me._date = Value
        End Set
    End Property
End Class

Public Class LatestBuildEngine
    Private Sub New()
    End Sub

    ''' <summary>
    ''' There is no fallback here: a missing file, or XML that doesn't deserialize to LatestBuild,
    ''' passes its exception to the caller.
    ''' </summary>
    Public Shared Function GetLatestBuild() As LatestBuild
        Dim serializer As New XmlSerializer(GetType(LatestBuild))

        Dim location As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)

        Dim build As LatestBuild
        Using sr As New StreamReader(location & "\LatestBuild.xml")
            build = CType(serializer.Deserialize(sr), LatestBuild)
        End Using

        Return build
    End Function

    Public Shared Function GetNewBuild() As LatestBuild
        Dim serializer As New XmlSerializer(GetType(LatestBuild))
        Dim location As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)

        Dim build As LatestBuild

        Try
            Using sr As New StreamReader(location & "\LatestBuild.xml")
                build = CType(serializer.Deserialize(sr), LatestBuild)
                build.Number += 1
            End Using
        Catch ex As Exception
            ' Any failure to read or deserialize, including a missing file, restarts numbering at
            ' 1; otherwise a stored 41 becomes 42.
            build = New LatestBuild
            build.Number = 1
        End Try

        build.Date = Now
        ' Overwrites the file (append is False) with the new number and the current time, so the
        ' next call counts on from here.
        Dim sw As New StreamWriter(location & "\LatestBuild.xml", False)
        serializer.Serialize(sw, build)
        sw.Close()

        Return build
    End Function
End Class
