Partial Class MainForm

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents CmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdopen As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Comboip As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDir As System.Windows.Forms.TextBox
    Friend WithEvents CmdBrowse As System.Windows.Forms.Button
    Friend WithEvents FB1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents TxtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblConnections As System.Windows.Forms.Label
    Friend WithEvents TimerUpdateDisplay As System.Windows.Forms.Timer
    Friend WithEvents TimerCleanup As System.Windows.Forms.Timer
    Friend WithEvents TxtName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TxtConnects As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.CmdStart = New System.Windows.Forms.Button
        Me.cmdopen = New System.Windows.Forms.Button
        Me.Comboip = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TxtPort = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtDir = New System.Windows.Forms.TextBox
        Me.CmdBrowse = New System.Windows.Forms.Button
        Me.FB1 = New System.Windows.Forms.FolderBrowserDialog
        Me.lblConnections = New System.Windows.Forms.Label
        Me.TimerUpdateDisplay = New System.Windows.Forms.Timer(Me.components)
        Me.TimerCleanup = New System.Windows.Forms.Timer(Me.components)
        Me.TxtName = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TxtConnects = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'CmdStart
        '
        Me.CmdStart.Location = New System.Drawing.Point(8, 320)
        Me.CmdStart.Name = "CmdStart"
        Me.CmdStart.Size = New System.Drawing.Size(400, 32)
        Me.CmdStart.TabIndex = 0
        Me.CmdStart.Text = "Start Server"
        '
        'cmdopen
        '
        Me.cmdopen.Location = New System.Drawing.Point(8, 280)
        Me.cmdopen.Name = "cmdopen"
        Me.cmdopen.Size = New System.Drawing.Size(400, 32)
        Me.cmdopen.TabIndex = 1
        Me.cmdopen.Text = "Open Stream"
        '
        'Comboip
        '
        Me.Comboip.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Comboip.Location = New System.Drawing.Point(72, 24)
        Me.Comboip.Name = "Comboip"
        Me.Comboip.Size = New System.Drawing.Size(152, 21)
        Me.Comboip.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 40)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Server IP:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(240, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 40)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Server Port:"
        '
        'TxtPort
        '
        Me.TxtPort.Location = New System.Drawing.Point(312, 24)
        Me.TxtPort.Name = "TxtPort"
        Me.TxtPort.Size = New System.Drawing.Size(56, 20)
        Me.TxtPort.TabIndex = 5
        Me.TxtPort.Text = "8282"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 24)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Audio Files:"
        '
        'txtDir
        '
        Me.txtDir.Location = New System.Drawing.Point(72, 59)
        Me.txtDir.Name = "txtDir"
        Me.txtDir.Size = New System.Drawing.Size(256, 20)
        Me.txtDir.TabIndex = 7
        Me.txtDir.Text = "g:\-data-\-mp3-"
        '
        'CmdBrowse
        '
        Me.CmdBrowse.Location = New System.Drawing.Point(344, 56)
        Me.CmdBrowse.Name = "CmdBrowse"
        Me.CmdBrowse.Size = New System.Drawing.Size(64, 24)
        Me.CmdBrowse.TabIndex = 8
        Me.CmdBrowse.Text = "Browse"
        '
        'lblConnections
        '
        Me.lblConnections.Location = New System.Drawing.Point(8, 136)
        Me.lblConnections.Name = "lblConnections"
        Me.lblConnections.Size = New System.Drawing.Size(168, 24)
        Me.lblConnections.TabIndex = 9
        Me.lblConnections.Visible = False
        '
        'TimerUpdateDisplay
        '
        Me.TimerUpdateDisplay.Enabled = True
        Me.TimerUpdateDisplay.Interval = 950
        '
        'TimerCleanup
        '
        Me.TimerCleanup.Enabled = True
        Me.TimerCleanup.Interval = 600000
        '
        'TxtName
        '
        Me.TxtName.Location = New System.Drawing.Point(72, 96)
        Me.TxtName.Name = "TxtName"
        Me.TxtName.Size = New System.Drawing.Size(256, 20)
        Me.TxtName.TabIndex = 11
        Me.TxtName.Text = "VB.net Shoutcast Application"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 99)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 24)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Name:"
        '
        'TxtConnects
        '
        Me.TxtConnects.Location = New System.Drawing.Point(128, 128)
        Me.TxtConnects.Multiline = True
        Me.TxtConnects.Name = "TxtConnects"
        Me.TxtConnects.Size = New System.Drawing.Size(200, 136)
        Me.TxtConnects.TabIndex = 12
        Me.TxtConnects.Text = ""
        Me.TxtConnects.Visible = False
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(416, 357)
        Me.Controls.Add(Me.TxtConnects)
        Me.Controls.Add(Me.TxtName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblConnections)
        Me.Controls.Add(Me.CmdBrowse)
        Me.Controls.Add(Me.txtDir)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxtPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Comboip)
        Me.Controls.Add(Me.cmdopen)
        Me.Controls.Add(Me.CmdStart)
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VB.net Shoutcast Server"
        Me.ResumeLayout(False)

    End Sub

End Class
