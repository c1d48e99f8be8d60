Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Public Class Main

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        'Launch Remoting
        Dim channel8085 As Tcp.TcpChannel
        channel8085 = New Tcp.TcpChannel(8085)

        ChannelServices.RegisterChannel(channel8085)

        _remoteControl = New RemoteControl
        RemotingServices.Marshal(_remoteControl, "Lanreria.SourceWatch.Server.RemoteControl")

    End Sub

    Private WithEvents _remoteControl As RemoteControl

    Private Sub _remoteControl_Action(ByVal sender As Object, ByVal e As RemoteControlActionEventArgs) Handles _remoteControl.Action
        ' The event arrives on a remoting thread: the window's own thread updates the log.
        Me.BeginInvoke(New MethodInvoker(Sub() Me.log.Text = Now & vbTab & e.Description & vbNewLine & Me.log.Text))
    End Sub

    <STAThread()> _
    Shared Sub Main()
        Application.Run(New Main)
    End Sub

End Class
