Partial Public Class main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents stateTimer As System.Windows.Forms.Timer
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents status As System.Windows.Forms.StatusBar
    Friend WithEvents statusServer As System.Windows.Forms.StatusBarPanel
    Friend WithEvents statusBuild As System.Windows.Forms.StatusBarPanel
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Button5 As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(main))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.stateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.status = New System.Windows.Forms.StatusBar()
        Me.statusServer = New System.Windows.Forms.StatusBarPanel()
        Me.statusBuild = New System.Windows.Forms.StatusBarPanel()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Button5 = New System.Windows.Forms.Button()
        CType(Me.statusServer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.statusBuild, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(8, 16)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(168, 32)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "GetLatestVersion"
        '
        'stateTimer
        '
        Me.stateTimer.Enabled = True
        Me.stateTimer.Interval = 250
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(8, 56)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(168, 32)
        Me.Button2.TabIndex = 0
        Me.Button2.Text = "GetLatestVersionNeeded"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(224, 16)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(72, 32)
        Me.Button3.TabIndex = 0
        Me.Button3.Text = "Build"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(224, 64)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(72, 32)
        Me.Button4.TabIndex = 0
        Me.Button4.Text = "Button1"
        '
        'status
        '
        Me.status.Location = New System.Drawing.Point(0, 247)
        Me.status.Name = "status"
        Me.status.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.statusServer, Me.statusBuild})
        Me.status.ShowPanels = True
        Me.status.Size = New System.Drawing.Size(360, 22)
        Me.status.TabIndex = 2
        '
        'statusServer
        '
        Me.statusServer.Text = "Getting server state..."
        Me.statusServer.Width = 150
        '
        'statusBuild
        '
        Me.statusBuild.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.statusBuild.Text = "Latest build: n/a"
        Me.statusBuild.Width = 194
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = ""
        Me.NotifyIcon1.Visible = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(8, 96)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(168, 32)
        Me.Button5.TabIndex = 0
        Me.Button5.Text = "GetLatestVersionAndBuild"
        '
        'main
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(360, 269)
        Me.Controls.Add(Me.status)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button5)
        Me.Name = "main"
        Me.Text = "SourceWatch Client"
        CType(Me.statusServer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.statusBuild, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
