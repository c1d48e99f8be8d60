Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

''' <summary>
''' Refuses a request while the server is busy. It crosses the remoting boundary, so it can be
''' deserialized on the client's side.
''' </summary>
<Serializable()> Public Class ServerBusyException
    Inherits ApplicationException

    Public Sub New(ByVal state As ServerState)
        MyBase.New("The server is busy: " & state.ToString())
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
