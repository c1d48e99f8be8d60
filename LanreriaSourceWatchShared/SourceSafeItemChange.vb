Option Explicit On
Option Strict On

''' <summary>
''' One file that a fetch found Modified or Added, with the local folder it went to.
''' </summary>
<Serializable()> Public Class SourceSafeItemChange
    ''' <summary>
    ''' Only the two reasons a fetch reports: the tests get Added for files missing from the empty
    ''' working folder and Modified for a file whose repository copy changed.
    ''' </summary>
    Public Enum SourceSafeItemChangeReason
        Modified
        Added
    End Enum

    ''' <summary>
    ''' Holds the bare file name, since the tests match it against "Greeting.vb" with no folder.
    ''' </summary>
    Private _name As String
    Private _path As String
    Private _reason As SourceSafeItemChangeReason
    ''' <summary>
    ''' Carries a text from source control; for Greeting.vb in the sample database the tests expect
    ''' "First source file of TestApp."
    ''' </summary>
    Private _comment As String

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to deserialize BuildInfoN.xml.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores the four values as given, with no checks, so a null name or comment is kept.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal path As String, ByVal reason As SourceSafeItemChangeReason, ByVal comment As String)
        Me._name = name
        Me._path = path
        Me._reason = reason
        Me._comment = comment
    End Sub

    Public Property Name() As String
        Get
            Return Me._name
        End Get

        Set(ByVal Value As String)
            Me._name = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return Me._path
        End Get

        Set(ByVal Value As String)
            Me._path = Value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes the reason by its member name, Modified or Added, into BuildInfoN.xml.
    ''' </summary>
    Public Property Reason() As SourceSafeItemChangeReason
        Get
            Return Me._reason
        End Get

        Set(ByVal Value As SourceSafeItemChangeReason)
            Me._reason = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return Me._comment
        End Get

        Set(ByVal Value As String)
            Me._comment = Value
        End Set
    End Property
End Class
