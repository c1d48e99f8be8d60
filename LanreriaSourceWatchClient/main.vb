' A Windows Forms client that drives a remote server object through .NET Remoting over TCP on
' localhost port 8085. Each handler gets a fresh proxy from GetRemoteControl and makes one remote
' call, while a timer polls the server state and last build time into two status labels. One
' button instead runs nant.exe locally in a fixed folder and reports its exit code. Another starts
' the remote get-and-build call on a worker thread so the form stays responsive.
Imports Lanreria.SourceWatch.Shared

Partial Public Class main
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ' The main entry point for the application.
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New main)
    End Sub

    Private Function GetRemoteControl() As IRemoteControl

        ' Activator.GetObject only builds a proxy and does not contact the server, so a missing
        ' server shows up as an exception on the first member call.
        Return CType(Activator.GetObject( _
           GetType(IRemoteControl), _
           "tcp://localhost:8085/Lanreria.SourceWatch.Server.RemoteControl"), _
           IRemoteControl _
           )

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        GetRemoteControl().GetLatestVersion()

    End Sub

    Private Sub stateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stateTimer.Tick

        ' Each GetRemoteControl use creates a new proxy, so one tick makes two separate remote
        ' calls.
        statusServer.Text = "Server state: " & GetRemoteControl.ServerState.ToString()
        Dim t As Date = GetRemoteControl.LatestSuccesfullBuild()
        ' Date.MinValue is treated as meaning no build has succeeded yet.
        If t = Date.MinValue Then
            statusBuild.Text = "Latest build: n/a"
        Else
            statusBuild.Text = "Latest build: " & t.ToShortTimeString() & " " & t.ToShortDateString()
        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        GetRemoteControl.GetLatestVersionNeeded()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        MsgBox(GetRemoteControl.Build().Output)

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        Dim builder As New Process()
        builder.StartInfo.RedirectStandardOutput = True
        builder.StartInfo.RedirectStandardError = True
        builder.StartInfo.UseShellExecute = False
        builder.StartInfo.Arguments = ""
        builder.StartInfo.WorkingDirectory = "D:\DotNET Projects 1.1\WorkingFolders\DevUser\TestApp.Root\TestApp\TestApp\"
        builder.StartInfo.FileName = "nant.exe"
        Try
            builder.Start()
        Catch ex As Exception
            Throw New ApplicationException("Error while building.", ex)
        End Try
        ' Both streams are drained while nant runs, so that a full pipe cannot block it.
        builder.BeginErrorReadLine()
        builder.StandardOutput.ReadToEnd()
        builder.WaitForExit()
        ' NAnt returns a nonzero exit code when the build fails.
        If builder.ExitCode <> 0 Then
            MsgBox("NOK")
        Else
            MsgBox("OK")
        End If
        builder.Close()

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        If GetRemoteControl.ServerState = ServerState.Free Then
            ' The remote call can run long, so it runs off the UI thread.
            Dim t As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf StartBuildingProcess))
            t.Start()
        Else
            MsgBox("Busy...")
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and touches no controls.
    ''' </summary>
    Private Sub StartBuildingProcess()

        GetRemoteControl.GetLatestVersionAndBuild()

    End Sub

End Class
