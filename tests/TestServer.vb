Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Lanreria.SourceWatch.Shared
Imports Xunit
Imports Xunit.Abstractions
Imports Xunit.Sdk

' The server listens on one fixed port, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The server's Main window, started once for the run on a thread with its own message loop, as
''' the server program runs it, and a fresh copy of the sample database for each test.
''' </summary>
Module TestServer
    Private _window As Server.Main

    Public ReadOnly Property Window() As Server.Main
        Get
            If _window Is Nothing Then
                Dim started As New ManualResetEvent(False)
                Dim thread As New Thread(Sub()
                                             Dim main As New Server.Main
                                             Dim handle As IntPtr = main.Handle
                                             _window = main
                                             started.Set()
                                             Application.Run(main)
                                         End Sub)
                thread.IsBackground = True
                thread.Start()
                started.WaitOne()
            End If
            Return _window
        End Get
    End Property

    ''' <summary>
    ''' Calls the server over TCP, as the client does.
    ''' </summary>
    Public Function RemoteControl() As IRemoteControl
        Dim started As Server.Main = TestServer.Window
        Return CType(Activator.GetObject(GetType(IRemoteControl), "tcp://localhost:8085/Lanreria.SourceWatch.Server.RemoteControl"), IRemoteControl)
    End Function

    Public Function LogText() As String
        Return CStr(Window.Invoke(New Func(Of String)(Function() Window.Controls("log").Text)))
    End Function

    ''' <summary>
    ''' Copies the sample database to testrun/db and empties the working folder testrun/work.
    ''' </summary>
    Public Sub ResetDatabase()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        If Directory.Exists("testrun") Then
            Directory.Delete("testrun", True)
        End If
        For Each file As String In Directory.GetFiles("SampleDatabase", "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine("testrun/db", file.Substring("SampleDatabase/".Length))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Directory.CreateDirectory("testrun/work")
    End Sub

    Public Function History() As String
        Return IO.File.ReadAllText("testrun/db/history.txt")
    End Function
End Module

''' <summary>
''' Runs a class's tests in the order they are written.
''' </summary>
Public Class DeclarationOrder
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(c) c.TestMethod.Method.ToRuntimeMethod().MetadataToken)
    End Function
End Class
