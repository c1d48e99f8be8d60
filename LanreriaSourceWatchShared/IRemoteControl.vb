Option Explicit On
Option Strict On

''' <summary>
''' What the server publishes over remoting, and what the client calls.
''' </summary>
Public Interface IRemoteControl
    ReadOnly Property ServerState() As ServerState
    ReadOnly Property ServerTime() As Date
    Function GetLatestVersion() As SourceSafeItemChange()
    Function GetLatestVersionAndBuild() As BuildInfo
    Function GetLatestVersionNeeded() As Boolean
    Function Build() As BuildResult
    ''' <summary>
    ''' Date.MinValue while the server has had no successful build.
    ''' </summary>
    Function LatestSuccesfullBuild() As Date
End Interface

Public Enum ServerState
    Free
    BusyWithBuild
    BusyWithFullBuild
    BusyWithGetLatestVersion
    BusyWithGetLatestVersionNeeded
End Enum
