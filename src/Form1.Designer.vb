<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ComGB = New System.Windows.Forms.GroupBox
        Me.ComLB = New System.Windows.Forms.ComboBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.XBeeDL = New System.Windows.Forms.ComboBox
        Me.Connect = New System.Windows.Forms.Button
        Me.LJoyLR = New System.Windows.Forms.TrackBar
        Me.LJoyUD = New System.Windows.Forms.TrackBar
        Me.LJoyCenter = New System.Windows.Forms.Button
        Me.RJoyCenter = New System.Windows.Forms.Button
        Me.RJoyUD = New System.Windows.Forms.TrackBar
        Me.RJoyLR = New System.Windows.Forms.TrackBar
        Me.RJOY = New System.Windows.Forms.GroupBox
        Me.RJoyUDVal = New System.Windows.Forms.Label
        Me.RJoyLRVal = New System.Windows.Forms.Label
        Me.LJoy = New System.Windows.Forms.GroupBox
        Me.LJoyLRVal = New System.Windows.Forms.Label
        Me.LJoyUDVal = New System.Windows.Forms.Label
        Me.LSlider = New System.Windows.Forms.TrackBar
        Me.RSlider = New System.Windows.Forms.TrackBar
        Me.B1 = New System.Windows.Forms.Button
        Me.B2 = New System.Windows.Forms.Button
        Me.B3 = New System.Windows.Forms.Button
        Me.BA = New System.Windows.Forms.Button
        Me.BB = New System.Windows.Forms.Button
        Me.B6 = New System.Windows.Forms.Button
        Me.B5 = New System.Windows.Forms.Button
        Me.B4 = New System.Windows.Forms.Button
        Me.BC = New System.Windows.Forms.Button
        Me.B9 = New System.Windows.Forms.Button
        Me.B8 = New System.Windows.Forms.Button
        Me.B7 = New System.Windows.Forms.Button
        Me.BD = New System.Windows.Forms.Button
        Me.BE = New System.Windows.Forms.Button
        Me.BF = New System.Windows.Forms.Button
        Me.B0 = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.XBeeMy = New System.Windows.Forms.TextBox
        Me.CommThread = New System.ComponentModel.BackgroundWorker
        Me.LSliderVal = New System.Windows.Forms.Label
        Me.RSliderVal = New System.Windows.Forms.Label
        Me.OpenPEP = New System.Windows.Forms.OpenFileDialog
        Me.TestSSC = New System.Windows.Forms.Button
        Me.Discover = New System.Windows.Forms.Button
        Me.CogX = New System.Windows.Forms.TextBox
        Me.CogY = New System.Windows.Forms.TextBox
        Me.VBPipe = New System.ComponentModel.BackgroundWorker
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Connect_pipe = New System.Windows.Forms.Button
        Me.LCDLB = New System.Windows.Forms.ListBox
        Me.LCDGroup = New System.Windows.Forms.GroupBox
        Me.PMTerminal = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.LBTerminalSelectAll = New System.Windows.Forms.ToolStripMenuItem
        Me.LBTerminalCopytoClipBoard = New System.Windows.Forms.ToolStripMenuItem
        Me.LBTerminalClear = New System.Windows.Forms.ToolStripMenuItem
        Me.LCDLBClear = New System.Windows.Forms.ToolStripMenuItem
        Me.XBeeDLContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.XBDLCM_DeleteItem = New System.Windows.Forms.ToolStripMenuItem
        Me.XBDLCM_Clear = New System.Windows.Forms.ToolStripMenuItem
        Me.ComGB.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.LJoyLR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LJoyUD, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RJoyUD, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RJoyLR, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.RJOY.SuspendLayout()
        Me.LJoy.SuspendLayout()
        CType(Me.LSlider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RSlider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.LCDGroup.SuspendLayout()
        Me.PMTerminal.SuspendLayout()
        Me.XBeeDLContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComGB
        '
        Me.ComGB.Controls.Add(Me.ComLB)
        Me.ComGB.Location = New System.Drawing.Point(610, 171)
        Me.ComGB.Name = "ComGB"
        Me.ComGB.Size = New System.Drawing.Size(122, 47)
        Me.ComGB.TabIndex = 12
        Me.ComGB.TabStop = False
        Me.ComGB.Text = "Comm Port"
        '
        'ComLB
        '
        Me.ComLB.FormattingEnabled = True
        Me.ComLB.Location = New System.Drawing.Point(1, 19)
        Me.ComLB.Name = "ComLB"
        Me.ComLB.Size = New System.Drawing.Size(122, 21)
        Me.ComLB.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.XBeeDL)
        Me.GroupBox1.Location = New System.Drawing.Point(18, 178)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(272, 47)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "XBEE Destination Low"
        '
        'XBeeDL
        '
        Me.XBeeDL.FormattingEnabled = True
        Me.XBeeDL.Location = New System.Drawing.Point(1, 19)
        Me.XBeeDL.Name = "XBeeDL"
        Me.XBeeDL.Size = New System.Drawing.Size(265, 21)
        Me.XBeeDL.TabIndex = 2
        '
        'Connect
        '
        Me.Connect.Location = New System.Drawing.Point(616, 33)
        Me.Connect.Name = "Connect"
        Me.Connect.Size = New System.Drawing.Size(97, 23)
        Me.Connect.TabIndex = 15
        Me.Connect.Text = "Connect"
        Me.Connect.UseVisualStyleBackColor = True
        '
        'LJoyLR
        '
        Me.LJoyLR.Location = New System.Drawing.Point(30, 110)
        Me.LJoyLR.Maximum = 255
        Me.LJoyLR.Name = "LJoyLR"
        Me.LJoyLR.Size = New System.Drawing.Size(128, 45)
        Me.LJoyLR.TabIndex = 16
        Me.LJoyLR.Value = 128
        '
        'LJoyUD
        '
        Me.LJoyUD.Location = New System.Drawing.Point(6, 13)
        Me.LJoyUD.Maximum = 255
        Me.LJoyUD.Name = "LJoyUD"
        Me.LJoyUD.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.LJoyUD.Size = New System.Drawing.Size(45, 128)
        Me.LJoyUD.TabIndex = 17
        Me.LJoyUD.Value = 128
        '
        'LJoyCenter
        '
        Me.LJoyCenter.Location = New System.Drawing.Point(57, 48)
        Me.LJoyCenter.Name = "LJoyCenter"
        Me.LJoyCenter.Size = New System.Drawing.Size(75, 23)
        Me.LJoyCenter.TabIndex = 18
        Me.LJoyCenter.Text = "Center"
        Me.LJoyCenter.UseVisualStyleBackColor = True
        '
        'RJoyCenter
        '
        Me.RJoyCenter.Location = New System.Drawing.Point(65, 48)
        Me.RJoyCenter.Name = "RJoyCenter"
        Me.RJoyCenter.Size = New System.Drawing.Size(75, 23)
        Me.RJoyCenter.TabIndex = 21
        Me.RJoyCenter.Text = "Center"
        Me.RJoyCenter.UseVisualStyleBackColor = True
        '
        'RJoyUD
        '
        Me.RJoyUD.Location = New System.Drawing.Point(7, 14)
        Me.RJoyUD.Maximum = 255
        Me.RJoyUD.Name = "RJoyUD"
        Me.RJoyUD.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.RJoyUD.Size = New System.Drawing.Size(45, 128)
        Me.RJoyUD.TabIndex = 20
        Me.RJoyUD.Value = 128
        '
        'RJoyLR
        '
        Me.RJoyLR.Location = New System.Drawing.Point(39, 110)
        Me.RJoyLR.Maximum = 255
        Me.RJoyLR.Name = "RJoyLR"
        Me.RJoyLR.Size = New System.Drawing.Size(128, 45)
        Me.RJoyLR.TabIndex = 19
        Me.RJoyLR.Value = 128
        '
        'RJOY
        '
        Me.RJOY.Controls.Add(Me.RJoyUDVal)
        Me.RJOY.Controls.Add(Me.RJoyLRVal)
        Me.RJOY.Controls.Add(Me.RJoyCenter)
        Me.RJOY.Controls.Add(Me.RJoyUD)
        Me.RJOY.Controls.Add(Me.RJoyLR)
        Me.RJOY.Location = New System.Drawing.Point(186, 11)
        Me.RJOY.Name = "RJOY"
        Me.RJOY.Size = New System.Drawing.Size(181, 161)
        Me.RJOY.TabIndex = 22
        Me.RJOY.TabStop = False
        Me.RJOY.Text = "Right Joystick"
        '
        'RJoyUDVal
        '
        Me.RJoyUDVal.Location = New System.Drawing.Point(44, 21)
        Me.RJoyUDVal.Name = "RJoyUDVal"
        Me.RJoyUDVal.Size = New System.Drawing.Size(48, 24)
        Me.RJoyUDVal.TabIndex = 22
        Me.RJoyUDVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RJoyLRVal
        '
        Me.RJoyLRVal.Location = New System.Drawing.Point(119, 83)
        Me.RJoyLRVal.Name = "RJoyLRVal"
        Me.RJoyLRVal.Size = New System.Drawing.Size(48, 24)
        Me.RJoyLRVal.TabIndex = 21
        Me.RJoyLRVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LJoy
        '
        Me.LJoy.Controls.Add(Me.LJoyLRVal)
        Me.LJoy.Controls.Add(Me.LJoyUDVal)
        Me.LJoy.Controls.Add(Me.LJoyCenter)
        Me.LJoy.Controls.Add(Me.LJoyUD)
        Me.LJoy.Controls.Add(Me.LJoyLR)
        Me.LJoy.Location = New System.Drawing.Point(12, 11)
        Me.LJoy.Name = "LJoy"
        Me.LJoy.Size = New System.Drawing.Size(168, 161)
        Me.LJoy.TabIndex = 23
        Me.LJoy.TabStop = False
        Me.LJoy.Text = "Left Joystick"
        '
        'LJoyLRVal
        '
        Me.LJoyLRVal.Location = New System.Drawing.Point(74, 83)
        Me.LJoyLRVal.Name = "LJoyLRVal"
        Me.LJoyLRVal.Size = New System.Drawing.Size(48, 24)
        Me.LJoyLRVal.TabIndex = 20
        Me.LJoyLRVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LJoyUDVal
        '
        Me.LJoyUDVal.Location = New System.Drawing.Point(22, 21)
        Me.LJoyUDVal.Name = "LJoyUDVal"
        Me.LJoyUDVal.Size = New System.Drawing.Size(48, 24)
        Me.LJoyUDVal.TabIndex = 19
        Me.LJoyUDVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LSlider
        '
        Me.LSlider.Location = New System.Drawing.Point(373, 32)
        Me.LSlider.Maximum = 255
        Me.LSlider.Name = "LSlider"
        Me.LSlider.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.LSlider.Size = New System.Drawing.Size(45, 128)
        Me.LSlider.TabIndex = 24
        '
        'RSlider
        '
        Me.RSlider.Location = New System.Drawing.Point(417, 32)
        Me.RSlider.Maximum = 255
        Me.RSlider.Name = "RSlider"
        Me.RSlider.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.RSlider.Size = New System.Drawing.Size(45, 128)
        Me.RSlider.TabIndex = 25
        '
        'B1
        '
        Me.B1.Location = New System.Drawing.Point(458, 42)
        Me.B1.Name = "B1"
        Me.B1.Size = New System.Drawing.Size(26, 23)
        Me.B1.TabIndex = 26
        Me.B1.Text = "1"
        Me.B1.UseVisualStyleBackColor = True
        '
        'B2
        '
        Me.B2.Location = New System.Drawing.Point(490, 42)
        Me.B2.Name = "B2"
        Me.B2.Size = New System.Drawing.Size(26, 23)
        Me.B2.TabIndex = 27
        Me.B2.Text = "2"
        Me.B2.UseVisualStyleBackColor = True
        '
        'B3
        '
        Me.B3.Location = New System.Drawing.Point(522, 42)
        Me.B3.Name = "B3"
        Me.B3.Size = New System.Drawing.Size(26, 23)
        Me.B3.TabIndex = 28
        Me.B3.Text = "3"
        Me.B3.UseVisualStyleBackColor = True
        '
        'BA
        '
        Me.BA.Location = New System.Drawing.Point(551, 42)
        Me.BA.Name = "BA"
        Me.BA.Size = New System.Drawing.Size(26, 23)
        Me.BA.TabIndex = 29
        Me.BA.Text = "A"
        Me.BA.UseVisualStyleBackColor = True
        '
        'BB
        '
        Me.BB.Location = New System.Drawing.Point(551, 71)
        Me.BB.Name = "BB"
        Me.BB.Size = New System.Drawing.Size(26, 23)
        Me.BB.TabIndex = 33
        Me.BB.Text = "B"
        Me.BB.UseVisualStyleBackColor = True
        '
        'B6
        '
        Me.B6.Location = New System.Drawing.Point(522, 71)
        Me.B6.Name = "B6"
        Me.B6.Size = New System.Drawing.Size(26, 23)
        Me.B6.TabIndex = 32
        Me.B6.Text = "6"
        Me.B6.UseVisualStyleBackColor = True
        '
        'B5
        '
        Me.B5.Location = New System.Drawing.Point(490, 71)
        Me.B5.Name = "B5"
        Me.B5.Size = New System.Drawing.Size(26, 23)
        Me.B5.TabIndex = 31
        Me.B5.Text = "5"
        Me.B5.UseVisualStyleBackColor = True
        '
        'B4
        '
        Me.B4.Location = New System.Drawing.Point(458, 71)
        Me.B4.Name = "B4"
        Me.B4.Size = New System.Drawing.Size(26, 23)
        Me.B4.TabIndex = 30
        Me.B4.Text = "4"
        Me.B4.UseVisualStyleBackColor = True
        '
        'BC
        '
        Me.BC.Location = New System.Drawing.Point(551, 100)
        Me.BC.Name = "BC"
        Me.BC.Size = New System.Drawing.Size(26, 23)
        Me.BC.TabIndex = 37
        Me.BC.Text = "C"
        Me.BC.UseVisualStyleBackColor = True
        '
        'B9
        '
        Me.B9.Location = New System.Drawing.Point(522, 100)
        Me.B9.Name = "B9"
        Me.B9.Size = New System.Drawing.Size(26, 23)
        Me.B9.TabIndex = 36
        Me.B9.Text = "9"
        Me.B9.UseVisualStyleBackColor = True
        '
        'B8
        '
        Me.B8.Location = New System.Drawing.Point(490, 100)
        Me.B8.Name = "B8"
        Me.B8.Size = New System.Drawing.Size(26, 23)
        Me.B8.TabIndex = 35
        Me.B8.Text = "8"
        Me.B8.UseVisualStyleBackColor = True
        '
        'B7
        '
        Me.B7.Location = New System.Drawing.Point(458, 100)
        Me.B7.Name = "B7"
        Me.B7.Size = New System.Drawing.Size(26, 23)
        Me.B7.TabIndex = 34
        Me.B7.Text = "7"
        Me.B7.UseVisualStyleBackColor = True
        '
        'BD
        '
        Me.BD.Location = New System.Drawing.Point(551, 129)
        Me.BD.Name = "BD"
        Me.BD.Size = New System.Drawing.Size(26, 23)
        Me.BD.TabIndex = 41
        Me.BD.Text = "D"
        Me.BD.UseVisualStyleBackColor = True
        '
        'BE
        '
        Me.BE.Location = New System.Drawing.Point(522, 129)
        Me.BE.Name = "BE"
        Me.BE.Size = New System.Drawing.Size(26, 23)
        Me.BE.TabIndex = 40
        Me.BE.Text = "E"
        Me.BE.UseVisualStyleBackColor = True
        '
        'BF
        '
        Me.BF.Location = New System.Drawing.Point(490, 129)
        Me.BF.Name = "BF"
        Me.BF.Size = New System.Drawing.Size(26, 23)
        Me.BF.TabIndex = 39
        Me.BF.Text = "F"
        Me.BF.UseVisualStyleBackColor = True
        '
        'B0
        '
        Me.B0.Location = New System.Drawing.Point(458, 129)
        Me.B0.Name = "B0"
        Me.B0.Size = New System.Drawing.Size(26, 23)
        Me.B0.TabIndex = 38
        Me.B0.Text = "0"
        Me.B0.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.XBeeMy)
        Me.GroupBox2.Location = New System.Drawing.Point(458, 171)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(134, 47)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "XBEE My"
        '
        'XBeeMy
        '
        Me.XBeeMy.Location = New System.Drawing.Point(0, 19)
        Me.XBeeMy.Name = "XBeeMy"
        Me.XBeeMy.Size = New System.Drawing.Size(122, 20)
        Me.XBeeMy.TabIndex = 15
        '
        'CommThread
        '
        Me.CommThread.WorkerReportsProgress = True
        Me.CommThread.WorkerSupportsCancellation = True
        '
        'LSliderVal
        '
        Me.LSliderVal.Location = New System.Drawing.Point(360, 5)
        Me.LSliderVal.Name = "LSliderVal"
        Me.LSliderVal.Size = New System.Drawing.Size(48, 24)
        Me.LSliderVal.TabIndex = 23
        Me.LSliderVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RSliderVal
        '
        Me.RSliderVal.Location = New System.Drawing.Point(414, 5)
        Me.RSliderVal.Name = "RSliderVal"
        Me.RSliderVal.Size = New System.Drawing.Size(48, 24)
        Me.RSliderVal.TabIndex = 44
        Me.RSliderVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TestSSC
        '
        Me.TestSSC.Location = New System.Drawing.Point(616, 137)
        Me.TestSSC.Name = "TestSSC"
        Me.TestSSC.Size = New System.Drawing.Size(97, 23)
        Me.TestSSC.TabIndex = 47
        Me.TestSSC.Text = "Test SSC"
        Me.TestSSC.UseVisualStyleBackColor = True
        '
        'Discover
        '
        Me.Discover.Location = New System.Drawing.Point(616, 100)
        Me.Discover.Name = "Discover"
        Me.Discover.Size = New System.Drawing.Size(96, 23)
        Me.Discover.TabIndex = 48
        Me.Discover.Text = "Discover DLs"
        Me.Discover.UseVisualStyleBackColor = True
        '
        'CogX
        '
        Me.CogX.Location = New System.Drawing.Point(34, 12)
        Me.CogX.Name = "CogX"
        Me.CogX.Size = New System.Drawing.Size(33, 20)
        Me.CogX.TabIndex = 49
        '
        'CogY
        '
        Me.CogY.Location = New System.Drawing.Point(93, 12)
        Me.CogY.Name = "CogY"
        Me.CogY.Size = New System.Drawing.Size(33, 20)
        Me.CogY.TabIndex = 50
        '
        'VBPipe
        '
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.CogY)
        Me.GroupBox3.Controls.Add(Me.CogX)
        Me.GroupBox3.Location = New System.Drawing.Point(305, 178)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(147, 47)
        Me.GroupBox3.TabIndex = 52
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Cog data"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(73, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(14, 13)
        Me.Label2.TabIndex = 52
        Me.Label2.Text = "Y"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(14, 13)
        Me.Label1.TabIndex = 51
        Me.Label1.Text = "X"
        '
        'Connect_pipe
        '
        Me.Connect_pipe.Enabled = False
        Me.Connect_pipe.Location = New System.Drawing.Point(615, 62)
        Me.Connect_pipe.Name = "Connect_pipe"
        Me.Connect_pipe.Size = New System.Drawing.Size(97, 23)
        Me.Connect_pipe.TabIndex = 15
        Me.Connect_pipe.Text = "Conn-RoboRelm"
        Me.Connect_pipe.UseVisualStyleBackColor = True
        '
        'LCDLB
        '
        Me.LCDLB.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LCDLB.FormattingEnabled = True
        Me.LCDLB.Location = New System.Drawing.Point(3, 16)
        Me.LCDLB.Name = "LCDLB"
        Me.LCDLB.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.LCDLB.Size = New System.Drawing.Size(712, 43)
        Me.LCDLB.TabIndex = 0
        '
        'LCDGroup
        '
        Me.LCDGroup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LCDGroup.Controls.Add(Me.LCDLB)
        Me.LCDGroup.Location = New System.Drawing.Point(12, 231)
        Me.LCDGroup.Name = "LCDGroup"
        Me.LCDGroup.Size = New System.Drawing.Size(721, 79)
        Me.LCDGroup.TabIndex = 43
        Me.LCDGroup.TabStop = False
        Me.LCDGroup.Text = "LCD"
        '
        'PMTerminal
        '
        Me.PMTerminal.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LBTerminalSelectAll, Me.LBTerminalCopytoClipBoard, Me.LBTerminalClear})
        Me.PMTerminal.Name = "PMTerminal"
        Me.PMTerminal.Size = New System.Drawing.Size(123, 70)
        '
        'LBTerminalSelectAll
        '
        Me.LBTerminalSelectAll.Name = "LBTerminalSelectAll"
        Me.LBTerminalSelectAll.Size = New System.Drawing.Size(122, 22)
        Me.LBTerminalSelectAll.Text = "Select All"
        '
        'LBTerminalCopytoClipBoard
        '
        Me.LBTerminalCopytoClipBoard.Name = "LBTerminalCopytoClipBoard"
        Me.LBTerminalCopytoClipBoard.Size = New System.Drawing.Size(122, 22)
        Me.LBTerminalCopytoClipBoard.Text = "Copy"
        '
        'LBTerminalClear
        '
        Me.LBTerminalClear.Name = "LBTerminalClear"
        Me.LBTerminalClear.Size = New System.Drawing.Size(122, 22)
        Me.LBTerminalClear.Text = "Clear"
        '
        'LCDLBClear
        '
        Me.LCDLBClear.Name = "LCDLBClear"
        Me.LCDLBClear.Size = New System.Drawing.Size(152, 22)
        Me.LCDLBClear.Text = "Clear"
        '
        'XBeeDLContextMenu
        '
        Me.XBeeDLContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.XBDLCM_DeleteItem, Me.XBDLCM_Clear})
        Me.XBeeDLContextMenu.Name = "PMTerminal"
        Me.XBeeDLContextMenu.Size = New System.Drawing.Size(153, 70)
        '
        'XBDLCM_DeleteItem
        '
        Me.XBDLCM_DeleteItem.Name = "XBDLCM_DeleteItem"
        Me.XBDLCM_DeleteItem.Size = New System.Drawing.Size(152, 22)
        Me.XBDLCM_DeleteItem.Text = "Delete Item"
        '
        'XBDLCM_Clear
        '
        Me.XBDLCM_Clear.Name = "XBDLCM_Clear"
        Me.XBDLCM_Clear.Size = New System.Drawing.Size(152, 22)
        Me.XBDLCM_Clear.Text = "Clear List"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 322)
        Me.Controls.Add(Me.Discover)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.TestSSC)
        Me.Controls.Add(Me.RSliderVal)
        Me.Controls.Add(Me.LSliderVal)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.BD)
        Me.Controls.Add(Me.BE)
        Me.Controls.Add(Me.BF)
        Me.Controls.Add(Me.B0)
        Me.Controls.Add(Me.BC)
        Me.Controls.Add(Me.B9)
        Me.Controls.Add(Me.B8)
        Me.Controls.Add(Me.B7)
        Me.Controls.Add(Me.BB)
        Me.Controls.Add(Me.B6)
        Me.Controls.Add(Me.B5)
        Me.Controls.Add(Me.B4)
        Me.Controls.Add(Me.BA)
        Me.Controls.Add(Me.B3)
        Me.Controls.Add(Me.B2)
        Me.Controls.Add(Me.B1)
        Me.Controls.Add(Me.RSlider)
        Me.Controls.Add(Me.LSlider)
        Me.Controls.Add(Me.LJoy)
        Me.Controls.Add(Me.RJOY)
        Me.Controls.Add(Me.Connect_pipe)
        Me.Controls.Add(Me.Connect)
        Me.Controls.Add(Me.ComGB)
        Me.Controls.Add(Me.LCDGroup)
        Me.MinimumSize = New System.Drawing.Size(760, 360)
        Me.Name = "Form1"
        Me.Text = "XBEE DIY Remote"
        Me.ComGB.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.LJoyLR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LJoyUD, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RJoyUD, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RJoyLR, System.ComponentModel.ISupportInitialize).EndInit()
        Me.RJOY.ResumeLayout(False)
        Me.RJOY.PerformLayout()
        Me.LJoy.ResumeLayout(False)
        Me.LJoy.PerformLayout()
        CType(Me.LSlider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RSlider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.LCDGroup.ResumeLayout(False)
        Me.PMTerminal.ResumeLayout(False)
        Me.XBeeDLContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ComGB As System.Windows.Forms.GroupBox
    Friend WithEvents ComLB As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Connect As System.Windows.Forms.Button
    Friend WithEvents LJoyLR As System.Windows.Forms.TrackBar
    Friend WithEvents LJoyUD As System.Windows.Forms.TrackBar
    Friend WithEvents LJoyCenter As System.Windows.Forms.Button
    Friend WithEvents RJoyCenter As System.Windows.Forms.Button
    Friend WithEvents RJoyUD As System.Windows.Forms.TrackBar
    Friend WithEvents RJoyLR As System.Windows.Forms.TrackBar
    Friend WithEvents RJOY As System.Windows.Forms.GroupBox
    Friend WithEvents LJoy As System.Windows.Forms.GroupBox
    Friend WithEvents LSlider As System.Windows.Forms.TrackBar
    Friend WithEvents RSlider As System.Windows.Forms.TrackBar
    Friend WithEvents B1 As System.Windows.Forms.Button
    Friend WithEvents B2 As System.Windows.Forms.Button
    Friend WithEvents B3 As System.Windows.Forms.Button
    Friend WithEvents BA As System.Windows.Forms.Button
    Friend WithEvents BB As System.Windows.Forms.Button
    Friend WithEvents B6 As System.Windows.Forms.Button
    Friend WithEvents B5 As System.Windows.Forms.Button
    Friend WithEvents B4 As System.Windows.Forms.Button
    Friend WithEvents BC As System.Windows.Forms.Button
    Friend WithEvents B9 As System.Windows.Forms.Button
    Friend WithEvents B8 As System.Windows.Forms.Button
    Friend WithEvents B7 As System.Windows.Forms.Button
    Friend WithEvents BD As System.Windows.Forms.Button
    Friend WithEvents BE As System.Windows.Forms.Button
    Friend WithEvents BF As System.Windows.Forms.Button
    Friend WithEvents B0 As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents XBeeMy As System.Windows.Forms.TextBox
    Friend WithEvents CommThread As System.ComponentModel.BackgroundWorker
    Friend WithEvents RJoyLRVal As System.Windows.Forms.Label
    Friend WithEvents LJoyLRVal As System.Windows.Forms.Label
    Friend WithEvents LJoyUDVal As System.Windows.Forms.Label
    Friend WithEvents RJoyUDVal As System.Windows.Forms.Label
    Friend WithEvents LSliderVal As System.Windows.Forms.Label
    Friend WithEvents RSliderVal As System.Windows.Forms.Label
    Friend WithEvents OpenPEP As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TestSSC As System.Windows.Forms.Button
    Friend WithEvents Discover As System.Windows.Forms.Button
    Friend WithEvents XBeeDL As System.Windows.Forms.ComboBox
    Friend WithEvents CogX As System.Windows.Forms.TextBox
    Friend WithEvents CogY As System.Windows.Forms.TextBox
    Friend WithEvents VBPipe As System.ComponentModel.BackgroundWorker
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Connect_pipe As System.Windows.Forms.Button
    Friend WithEvents LCDLB As System.Windows.Forms.ListBox
    Friend WithEvents LCDGroup As System.Windows.Forms.GroupBox
    Friend WithEvents PMTerminal As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents LCDLBClear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LBTerminalSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LBTerminalCopytoClipBoard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LBTerminalClear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents XBeeDLContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents XBDLCM_DeleteItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents XBDLCM_Clear As System.Windows.Forms.ToolStripMenuItem

End Class
