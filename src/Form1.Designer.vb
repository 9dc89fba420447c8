Option Strict Off
Option Explicit On

Partial Class Form1
    Inherits System.Windows.Forms.Form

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
    Private components As System.ComponentModel.IContainer

    Friend WithEvents comboPort As System.Windows.Forms.ComboBox
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtTerm As System.Windows.Forms.TextBox
    Friend WithEvents cmdUpgrade As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmdPgm As System.Windows.Forms.Button
    Friend WithEvents cmdNorm As System.Windows.Forms.Button
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents cmdStop As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.comboPort = New System.Windows.Forms.ComboBox()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdOpen = New System.Windows.Forms.Button()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtTerm = New System.Windows.Forms.TextBox()
        Me.cmdUpgrade = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.cmdPgm = New System.Windows.Forms.Button()
        Me.cmdNorm = New System.Windows.Forms.Button()
        Me.cmdStart = New System.Windows.Forms.Button()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'comboPort
        '
        Me.comboPort.Items.AddRange(New Object() {"COM1", "COM2", "COM3", "COM4", "COM5", "COM6"})
        Me.comboPort.Location = New System.Drawing.Point(368, 24)
        Me.comboPort.MaxDropDownItems = 6
        Me.comboPort.Name = "comboPort"
        Me.comboPort.Size = New System.Drawing.Size(72, 21)
        Me.comboPort.TabIndex = 0
        Me.comboPort.Text = "COM1"
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(472, 368)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(88, 24)
        Me.cmdExit.TabIndex = 1
        Me.cmdExit.Text = "Exit"
        '
        'cmdOpen
        '
        Me.cmdOpen.Location = New System.Drawing.Point(472, 24)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(88, 24)
        Me.cmdOpen.TabIndex = 2
        Me.cmdOpen.Text = "Open Comms"
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(216, 24)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(136, 16)
        Me.lblPort.TabIndex = 3
        Me.lblPort.Text = "Communication Port"
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtTerm
        '
        Me.txtTerm.AcceptsReturn = True
        Me.txtTerm.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTerm.Location = New System.Drawing.Point(32, 72)
        Me.txtTerm.MaxLength = 0
        Me.txtTerm.Multiline = True
        Me.txtTerm.Name = "txtTerm"
        Me.txtTerm.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTerm.Size = New System.Drawing.Size(416, 216)
        Me.txtTerm.TabIndex = 4
        Me.txtTerm.Text = ""
        '
        'cmdUpgrade
        '
        Me.cmdUpgrade.Location = New System.Drawing.Point(472, 72)
        Me.cmdUpgrade.Name = "cmdUpgrade"
        Me.cmdUpgrade.Size = New System.Drawing.Size(88, 24)
        Me.cmdUpgrade.TabIndex = 6
        Me.cmdUpgrade.Text = "Firmware"
        '
        'Timer1
        '
        Me.Timer1.Interval = 50
        '
        'cmdPgm
        '
        Me.cmdPgm.Enabled = False
        Me.cmdPgm.Location = New System.Drawing.Point(472, 120)
        Me.cmdPgm.Name = "cmdPgm"
        Me.cmdPgm.Size = New System.Drawing.Size(88, 24)
        Me.cmdPgm.TabIndex = 7
        Me.cmdPgm.Text = "Program Mode"
        '
        'cmdNorm
        '
        Me.cmdNorm.Enabled = False
        Me.cmdNorm.Location = New System.Drawing.Point(472, 264)
        Me.cmdNorm.Name = "cmdNorm"
        Me.cmdNorm.Size = New System.Drawing.Size(88, 24)
        Me.cmdNorm.TabIndex = 8
        Me.cmdNorm.Text = "Normal Mode"
        '
        'cmdStart
        '
        Me.cmdStart.Enabled = False
        Me.cmdStart.Location = New System.Drawing.Point(472, 168)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(88, 24)
        Me.cmdStart.TabIndex = 9
        Me.cmdStart.Text = "Start"
        '
        'txtResult
        '
        Me.txtResult.Location = New System.Drawing.Point(32, 304)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(416, 88)
        Me.txtResult.TabIndex = 11
        Me.txtResult.Text = ""
        '
        'cmdStop
        '
        Me.cmdStop.Enabled = False
        Me.cmdStop.Location = New System.Drawing.Point(472, 216)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(88, 24)
        Me.cmdStop.TabIndex = 12
        Me.cmdStop.Text = "Stop"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(592, 414)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdNorm)
        Me.Controls.Add(Me.cmdPgm)
        Me.Controls.Add(Me.cmdUpgrade)
        Me.Controls.Add(Me.txtTerm)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.cmdOpen)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.comboPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "AXiS 64 Firmware Upgrade 1.0"
        Me.ResumeLayout(False)

    End Sub

End Class
