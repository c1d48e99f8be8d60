Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Lanreria.SourceWatch.Shared
Imports Xunit

''' <summary>
''' The client and the server's jobs, through the server's Main window over TCP. They run in the
''' order written: the client test needs a server that has had no successful build yet.
''' </summary>
<TestCaseOrderer("Lanreria.SourceWatch.Tests.DeclarationOrder", "LanreriaSourceWatchTests")>
Public Class SourceWatchTests

    ''' <summary>
    ''' Runs first because LatestSuccesfullBuild must still be Date.MinValue; DoEvents pumps
    ''' messages for up to 10 seconds so the client's timer can tick.
    ''' </summary>
    <Fact()> Public Sub ClientStatusBarShowsServerStateAndNoBuild()
        TestServer.ResetDatabase()
        ' Reading Window starts the server and registers port 8085 before the client polls it.
        Dim window As Server.Main = TestServer.Window
        Dim client As New Client.main
        client.Show()
        ' Panel 0 holds the server state and panel 1 the latest build, as the client's timer
        ' writes them.
        Dim status As StatusBar = CType(client.Controls("status"), StatusBar)
        Dim deadline As Date = Now.AddSeconds(10)
        While status.Panels(0).Text <> "Server state: Free" AndAlso Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.Equal("Server state: Free", status.Panels(0).Text)
        Assert.Equal("Latest build: n/a", status.Panels(1).Text)
        client.Close()
    End Sub

    <Fact()> Public Sub ServerTimeIsNow()
        Assert.InRange(TestServer.RemoteControl().ServerTime, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact()> Public Sub GetLatestVersionNeededUntilFetched()
        TestServer.ResetDatabase()
        ' On the empty working folder a fetch is needed; once GetLatestVersion has copied the
        ' files, nothing differs and the answer turns False.
        Assert.True(TestServer.RemoteControl().GetLatestVersionNeeded())
        TestServer.RemoteControl().GetLatestVersion()
        Assert.False(TestServer.RemoteControl().GetLatestVersionNeeded())
    End Sub

    <Fact()> Public Sub GetLatestVersionReportsAddedThenModified()
        TestServer.ResetDatabase()
        ' The sample project holds three files, AssemblyInfo.vb, build.sh and Source/Greeting.vb,
        ' all absent from the empty working folder, so each is Added.
        Dim added As SourceSafeItemChange() = TestServer.RemoteControl().GetLatestVersion()
        Assert.Equal(3, added.Length)
        Assert.All(added, Sub(c) Assert.Equal(SourceSafeItemChange.SourceSafeItemChangeReason.Added, c.Reason))
        Assert.True(File.Exists("testrun/work/Source/Greeting.vb"))

        ' Changing only the repository's Greeting.vb makes it the single Modified change, and the
        ' fetch overwrites the working copy with it.
        File.AppendAllText("testrun/db/TestApp/Source/Greeting.vb", "' Changed." & vbCrLf)
        Dim modified As SourceSafeItemChange() = TestServer.RemoteControl().GetLatestVersion()
        Assert.Equal("Greeting.vb", Assert.Single(modified).Name)
        Assert.Equal(SourceSafeItemChange.SourceSafeItemChangeReason.Modified, modified(0).Reason)
        Assert.Equal(File.ReadAllText("testrun/db/TestApp/Source/Greeting.vb"), File.ReadAllText("testrun/work/Source/Greeting.vb"))
    End Sub

    <Fact()> Public Sub BuildFollowsTheCommandsExitCode()
        TestServer.ResetDatabase()
        ' before is whatever an earlier test left, possibly Date.MinValue; the failed build must
        ' leave it unchanged and the good one must move it later.
        Dim before As Date = TestServer.RemoteControl().LatestSuccesfullBuild()

        ' build.sh in the working folder is the build command: exit 2 gives BuildSucceeded False,
        ' and what it echoes becomes Output.
        File.WriteAllText("testrun/work/build.sh", "echo broken; exit 2")
        Dim failed As BuildResult = TestServer.RemoteControl().Build()
        Assert.False(failed.BuildSucceeded)
        Assert.Equal("broken", failed.Output.Trim())
        Assert.Equal(before, TestServer.RemoteControl().LatestSuccesfullBuild())

        File.WriteAllText("testrun/work/build.sh", "echo built")
        Dim succeeded As BuildResult = TestServer.RemoteControl().Build()
        Assert.True(succeeded.BuildSucceeded)
        Assert.Equal("built", succeeded.Output.Trim())
        Assert.True(TestServer.RemoteControl().LatestSuccesfullBuild() > before)

        ' 100000 characters overflow a pipe, so this finishes only if the server reads output
        ' while the command runs; the task turns a hang into a failure after 30 seconds.
        File.WriteAllText("testrun/work/build.sh", "head -c 100000 /dev/zero | tr '\0' x")
        Dim large As Task(Of BuildResult) = Task.Run(Function() TestServer.RemoteControl().Build())
        Assert.True(large.Wait(30000), "A build that writes more than a pipe holds did not finish.")
        Assert.Equal(100000, large.Result.Output.Length)
    End Sub

    <Fact()> Public Sub GetLatestVersionAndBuildNumbersLabelsAndRecordsTheBuild()
        TestServer.ResetDatabase()
        Dim number As Long = Server.LatestBuildEngine.GetNewBuild().Number + 1
        Dim before As Date = TestServer.RemoteControl().LatestSuccesfullBuild()

        Dim info As BuildInfo = TestServer.RemoteControl().GetLatestVersionAndBuild()

        Assert.Equal(number, Server.LatestBuildEngine.GetLatestBuild().Number)
        Assert.True(info.BuildResult.BuildSucceeded)
        Assert.Contains("1.0.0." & number, info.BuildResult.Output)
        Assert.Contains(info.ItemChanges, Function(c) c.Name = "Greeting.vb" AndAlso c.Comment = "First source file of TestApp.")
        ' AssemblyInfo.vb must be stamped with the new version in the repository and checked in,
        ' and all three files labelled.
        Assert.Contains("<Assembly: AssemblyVersion(""1.0.0." & number & """)>" & vbCrLf, File.ReadAllText("testrun/db/TestApp/AssemblyInfo.vb"))
        Assert.Contains(vbTab & "Checked in" & vbTab & "$/TestApp/AssemblyInfo.vb" & vbTab, TestServer.History())
        For Each spec As String In New String() {"$/TestApp/AssemblyInfo.vb", "$/TestApp/build.sh", "$/TestApp/Source/Greeting.vb"}
            Assert.Contains(vbTab & "Labeled" & vbTab & spec & vbTab & "Build " & number & vbTab, TestServer.History())
        Next
        ' The relative path works because ResetDatabase set the current directory to the test base
        ' directory.
        Assert.True(File.Exists("BuildInfo" & number & ".xml"))
        Assert.True(TestServer.RemoteControl().LatestSuccesfullBuild() > before)
    End Sub

    <Fact()> Public Sub CheckedOutAssemblyInfoIsLabelledAndFetchedNotRewritten()
        TestServer.ResetDatabase()
        Dim db As New SourceSafeTypeLib.VSSDatabaseClass
        db.Open("testrun/db/srcsafe.ini", "Developer", "")
        db.VSSItem("$/TestApp/AssemblyInfo.vb", False).Checkout("Working on it.", "testrun/developer/AssemblyInfo.vb", 0)

        TestServer.RemoteControl().GetLatestVersionAndBuild()
        Dim number As Long = Server.LatestBuildEngine.GetLatestBuild().Number

        Assert.Contains("AssemblyVersion(""1.0.0.0"")", File.ReadAllText("testrun/db/TestApp/AssemblyInfo.vb"))
        Assert.Contains(vbTab & "Labeled" & vbTab & "$/TestApp/AssemblyInfo.vb" & vbTab & "Build " & number & vbTab, TestServer.History())
        Assert.Equal(File.ReadAllText("testrun/db/TestApp/AssemblyInfo.vb"), File.ReadAllText("testrun/work/AssemblyInfo.vb"))
    End Sub

    <Fact()> Public Sub RequestWhileBusyIsRefused()
        TestServer.ResetDatabase()
        ' Sleeping 2 seconds keeps the server BusyWithBuild while the next requests arrive; the
        ' exit code does not matter here.
        File.WriteAllText("testrun/work/build.sh", "sleep 2; exit 1")
        Dim build As New Thread(Sub() TestServer.RemoteControl().Build())
        build.Start()
        While TestServer.RemoteControl().ServerState = ServerState.Free
            Thread.Sleep(20)
        End While
        ' ServerBusyException reaches the client with its own type; the full build is only checked
        ' to fail, and neither refusal changes the state.
        Assert.Throws(Of ServerBusyException)(Function() TestServer.RemoteControl().GetLatestVersionNeeded())
        Assert.ThrowsAny(Of Exception)(Function() TestServer.RemoteControl().GetLatestVersionAndBuild())
        Assert.Equal(ServerState.BusyWithBuild, TestServer.RemoteControl().ServerState)
        build.Join()
        ' Once the build thread returns, the server is Free again even though the build failed.
        Assert.Equal(ServerState.Free, TestServer.RemoteControl().ServerState)
    End Sub

    <Fact()> Public Sub FailedRequestsFreeTheServer()
        TestServer.ResetDatabase()
        ' Without srcsafe.ini, opening the database fails, and each failed request must still
        ' leave the server Free.
        File.Delete("testrun/db/srcsafe.ini")
        Assert.ThrowsAny(Of Exception)(Function() TestServer.RemoteControl().GetLatestVersion())
        Assert.Equal(ServerState.Free, TestServer.RemoteControl().ServerState)
        Assert.ThrowsAny(Of Exception)(Function() TestServer.RemoteControl().GetLatestVersionNeeded())
        Assert.Equal(ServerState.Free, TestServer.RemoteControl().ServerState)

        ' With no PATH, the build command is not found and the build cannot start.
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", "")
        Try
            Assert.ThrowsAny(Of Exception)(Function() TestServer.RemoteControl().Build())
        Finally
            ' PATH is restored in Finally so that later tests find the build command even if the
            ' assertion fails.
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
        Assert.Equal(ServerState.Free, TestServer.RemoteControl().ServerState)
    End Sub

    <Fact()> Public Sub LogListsActionsNewestFirst()
        ' ServerTime is asked before the reset, so its log line lies below the later
        ' GetLatestVersionNeeded lines.
        Dim time As Date = TestServer.RemoteControl().ServerTime
        TestServer.ResetDatabase()
        TestServer.RemoteControl().GetLatestVersionNeeded()
        ' The log puts each new line on top, so lines(0) is the last action, the return to Free.
        Dim lines As String() = TestServer.LogText().Split(New String() {vbNewLine}, StringSplitOptions.None)
        Assert.EndsWith(vbTab & "Server state set to: Free", lines(0))
        Assert.EndsWith(vbTab & "GetLatestVersionNeeded finished!", lines(1))
        ' A smaller index is newer, so the request's line must sit above the earlier ServerTime
        ' line.
        Assert.True(Array.FindIndex(lines, Function(l) l.EndsWith("GetLatestVersionNeeded requested...")) < Array.FindIndex(lines, Function(l) l.EndsWith("ServerTime requested.")))
    End Sub
End Class
