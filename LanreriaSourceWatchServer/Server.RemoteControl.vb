Imports Lanreria.SourceWatch.Shared
Imports System.IO
Imports System.Reflection

Public Class RemoteControl
    Inherits MarshalByRefObject
    Implements IRemoteControl

    ''' <summary>
    ''' Created lazily by the Server property on first use; because the field is WithEvents,
    ''' assigning it hooks _server_Working, so progress from the Server is relayed as Action events.
    ''' </summary>
    Private WithEvents _server As Server
    Public Event Action(ByVal sender As Object, ByVal e As RemoteControlActionEventArgs)

    Private ReadOnly Property Server() As Server
        Get
            If _server Is Nothing Then
                _server = New Server
            End If
            Return _server
        End Get
    End Property

    Public ReadOnly Property ServerState() As ServerState Implements IRemoteControl.ServerState
        Get
            Return _serverState
        End Get
    End Property

    ''' <summary>
    ''' Every busy state is granted only when the current state is Free, while Free is always
    ''' accepted. For example, during a build a GetLatestVersion call asks for
    ''' BusyWithGetLatestVersion, finds BusyWithBuild, and throws, leaving the state unchanged. The
    ''' lock is on the type object, so it is shared by all instances even though each keeps its own
    ''' state.
    ''' </summary>
    Private Sub SetServerState(ByVal newState As ServerState)
        SyncLock GetType(RemoteControl)
            Select Case newState
                Case [Shared].ServerState.Free
                    'Nothing required...
                Case [Shared].ServerState.BusyWithBuild, [Shared].ServerState.BusyWithFullBuild, [Shared].ServerState.BusyWithGetLatestVersion, [Shared].ServerState.BusyWithGetLatestVersionNeeded
                    If _serverState <> [Shared].ServerState.Free Then
                        ' The exception carries the state currently held, not the one requested.
                        Throw New ServerBusyException(ServerState)
                    End If
            End Select
            _serverState = newState
            ' The event is raised inside the lock, so handlers run while other state changes wait.
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Server state set to: " & newState.ToString))
        End SyncLock
    End Sub

    Public ReadOnly Property ServerTime() As Date Implements IRemoteControl.ServerTime
        Get
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("ServerTime requested."))
            Return Now
        End Get
    End Property

    Public Function GetLatestVersion() As [Shared].SourceSafeItemChange() Implements IRemoteControl.GetLatestVersion
        ' The state is claimed inside the Try, so a refusal reaches the Catch and the caller
        ' receives it wrapped in an ApplicationException.
        Try
            SetServerState(ServerState.BusyWithGetLatestVersion)
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersion requested..."))
            Dim result As SourceSafeItemChange() = Server.GetLatestVersion
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersion finished!"))
            SetServerState(ServerState.Free)
            Return result
        Catch ex As Exception
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Unexpected error whil getting latest version: " & ex.ToString))
            ' A refused call leaves the state to the operation that holds it.
            If Not TypeOf ex Is ServerBusyException Then SetServerState(ServerState.Free)
            Throw New ApplicationException("Unexpected error while getting latest version.", ex)
        End Try
    End Function

    Public Function GetLatestVersionAndBuild() As [Shared].BuildInfo Implements IRemoteControl.GetLatestVersionAndBuild
        Try
            SetServerState(ServerState.BusyWithFullBuild)
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionAndBuild requested..."))
            Dim result As BuildInfo = Server.GetLatestVersionAndBuild
            ' Only a successful build moves the timestamp; a failed one keeps the previous value.
            If result.BuildResult.BuildSucceeded Then
                _latestSuccesfullBuild = Now
            End If
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionAndBuild finished!"))

            ' The BuildInfo is written as XML beside the executing assembly, named from
            ' Server.LatestBuild.Number: build 12 gives BuildInfo12.xml. This happens before the
            ' state is freed, so if writing fails the Catch frees the state and the caller gets an
            ' exception instead of the result.
            Dim buildInfoPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
            Dim xmlSerializer As New Xml.Serialization.XmlSerializer(GetType(BuildInfo))
            Using xmlWriter As New StreamWriter(buildInfoPath & "\BuildInfo" & Server.LatestBuild.Number.ToString & ".xml")
                xmlSerializer.Serialize(xmlWriter, result)
            End Using

            SetServerState(ServerState.Free)

            Return result
        Catch ex As Exception
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Unexpected error whil getting latest version and building: " & ex.ToString))
            ' A refused call leaves the state to the operation that holds it.
            If Not TypeOf ex Is ServerBusyException Then SetServerState(ServerState.Free)
            Throw New ApplicationException("Unexpected error while getting latest version.", ex)
        End Try
    End Function

    Public Function GetLatestVersionNeeded() As Boolean Implements IRemoteControl.GetLatestVersionNeeded
        ' Here the claim is outside the Try: a refusal propagates as ServerBusyException unwrapped
        ' and the Finally does not run, while once the claim succeeds the Finally frees the state
        ' on success or error.
        SetServerState(ServerState.BusyWithGetLatestVersionNeeded)
        Try
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionNeeded requested..."))
            Dim result As Boolean = Server.GetLatestVersionNeeded
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionNeeded finished!"))
            Return result
        Finally
            SetServerState(ServerState.Free)
        End Try
    End Function

    Public Function Build() As [Shared].BuildResult Implements IRemoteControl.Build
        ' The same claim-then-Finally pattern as GetLatestVersionNeeded, so a busy refusal never
        ' frees the state held by another operation.
        SetServerState(ServerState.BusyWithBuild)
        Try
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Build requested..."))
            Dim result As BuildResult = Server.Build
            If result.BuildSucceeded Then
                _latestSuccesfullBuild = Now
                RaiseEvent Action(Me, New RemoteControlActionEventArgs("Build finished, BuildSucceeded = True!"))
            Else
                RaiseEvent Action(Me, New RemoteControlActionEventArgs("Build finishedBuild, Succeeded = False!"))
            End If
            Return result
        Finally
            SetServerState(ServerState.Free)
        End Try
    End Function

    ''' <summary>
    ''' Each Working event from the Server becomes an Action event prefixed with "Server: ", so
    ''' listeners see a single stream.
    ''' </summary>
    Private Sub _server_Working(ByVal sender As Object, ByVal e As ServerWorkingEventArgs) Handles _server.Working
        RaiseEvent Action(Me, New RemoteControlActionEventArgs("Server: " & e.Description))
    End Sub

    ''' <summary>
    ''' Starts at the enum's zero value until the first SetServerState call.
    ''' </summary>
    Private _serverState As ServerState
    ''' <summary>
    ''' Holds Date's default value until the first successful Build or GetLatestVersionAndBuild on
    ''' this instance.
    ''' </summary>
    Private _latestSuccesfullBuild As Date
    Private _latestBuildOutput As String
    Public Function LatestSuccesfullBuild() As Date Implements Lanreria.SourceWatch.Shared.IRemoteControl.LatestSuccesfullBuild
        Return _latestSuccesfullBuild
    End Function

    ' The published object lives as long as the server: no lease expires it.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Carries the text passed with each Action event; the description can be replaced after
''' construction through the property.
''' </summary>
Public Class RemoteControlActionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal description As String)
        _description = description
    End Sub

    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
End Class
