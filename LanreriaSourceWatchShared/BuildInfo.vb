Option Explicit On
Option Strict On

''' <summary>
''' The outcome of the build command: whether it exited with 0, and its standard output.
''' </summary>
<Serializable()> Public Class BuildResult
    Private _buildSucceeded As Boolean
    Private _output As String

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to deserialize BuildInfoN.xml.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal buildSucceeded As Boolean, ByVal output As String)
        Me._buildSucceeded = buildSucceeded
        Me._output = output
    End Sub

    Public Property BuildSucceeded() As Boolean
        Get
            Return Me._buildSucceeded
        End Get

        Set(ByVal Value As Boolean)
            Me._buildSucceeded = Value
        End Set
    End Property

    Public Property Output() As String
        Get
            Return Me._output
        End Get

        Set(ByVal Value As String)
            Me._output = Value
        End Set
    End Property
End Class

''' <summary>
''' A numbered build: the build's result and the files the fetch found changed. It is written
''' as XML to BuildInfoN.xml.
''' </summary>
<Serializable()> Public Class BuildInfo
    Private _buildResult As BuildResult
    Private _itemChanges As SourceSafeItemChange()

    Public Property BuildResult() As BuildResult
        Get
            Return Me._buildResult
        End Get

        Set(ByVal Value As BuildResult)
            Me._buildResult = Value
        End Set
    End Property

    Public Property ItemChanges() As SourceSafeItemChange()
        Get
            Return Me._itemChanges
        End Get

        Set(ByVal Value As SourceSafeItemChange())
            Me._itemChanges = Value
        End Set
    End Property
End Class
