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
        Me.ComGB = New System.Windows.Forms.GroupBox()
        Me.ComLB = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.XBeeDL = New System.Windows.Forms.ComboBox()
        Me.XBeeDLX = New System.Windows.Forms.TextBox()
        Me.Connect = New System.Windows.Forms.Button()
        Me.LJoyLR = New System.Windows.Forms.TrackBar()
        Me.LJoyUD = New System.Windows.Forms.TrackBar()
        Me.LJoyCenter = New System.Windows.Forms.Button()
        Me.RJoyCenter = New System.Windows.Forms.Button()
        Me.RJoyUD = New System.Windows.Forms.TrackBar()
        Me.RJoyLR = New System.Windows.Forms.TrackBar()
        Me.RJOY = New System.Windows.Forms.GroupBox()
        Me.RJoyUDVal = New System.Windows.Forms.Label()
        Me.RJoyLRVal = New System.Windows.Forms.Label()
        Me.LJoy = New System.Windows.Forms.GroupBox()
        Me.LJoyLRVal = New System.Windows.Forms.Label()
        Me.LJoyUDVal = New System.Windows.Forms.Label()
        Me.LSlider = New System.Windows.Forms.TrackBar()
        Me.RSlider = New System.Windows.Forms.TrackBar()
        Me.B1 = New System.Windows.Forms.Button()
        Me.B2 = New System.Windows.Forms.Button()
        Me.B3 = New System.Windows.Forms.Button()
        Me.BA = New System.Windows.Forms.Button()
        Me.BB = New System.Windows.Forms.Button()
        Me.B6 = New System.Windows.Forms.Button()
        Me.B5 = New System.Windows.Forms.Button()
        Me.B4 = New System.Windows.Forms.Button()
        Me.BC = New System.Windows.Forms.Button()
        Me.B9 = New System.Windows.Forms.Button()
        Me.B8 = New System.Windows.Forms.Button()
        Me.B7 = New System.Windows.Forms.Button()
        Me.BD = New System.Windows.Forms.Button()
        Me.BE = New System.Windows.Forms.Button()
        Me.BF = New System.Windows.Forms.Button()
        Me.B0 = New System.Windows.Forms.Button()
        Me.LCDGroup = New System.Windows.Forms.GroupBox()
        Me.LCDLB = New System.Windows.Forms.ListBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.XBeeMy = New System.Windows.Forms.TextBox()
        Me.CommThread = New System.ComponentModel.BackgroundWorker()
        Me.LSliderVal = New System.Windows.Forms.Label()
        Me.RSliderVal = New System.Windows.Forms.Label()
        Me.OpenPEP = New System.Windows.Forms.OpenFileDialog()
        Me.TestSSC = New System.Windows.Forms.Button()
        Me.Discover = New System.Windows.Forms.Button()
        Me.CogX = New System.Windows.Forms.TextBox()
        Me.CogY = New System.Windows.Forms.TextBox()
        Me.VBPipe = New System.ComponentModel.BackgroundWorker()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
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
        Me.LCDGroup.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComGB
        '
        Me.ComGB.Controls.Add(Me.ComLB)
        Me.ComGB.Location = New System.Drawing.Point(552, 25)
        Me.ComGB.Name = "ComGB"
        Me.ComGB.Size = New System.Drawing.Size(164, 47)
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
        Me.GroupBox1.Location = New System.Drawing.Point(553, 178)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(133, 47)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "XBEE Destination Low"
        '
        'XBeeDL
        '
        Me.XBeeDL.FormattingEnabled = True
        Me.XBeeDL.Location = New System.Drawing.Point(1, 19)
        Me.XBeeDL.Name = "XBeeDL"
        Me.XBeeDL.Size = New System.Drawing.Size(121, 21)
        Me.XBeeDL.TabIndex = 2
        '
        'XBeeDLX
        '
        Me.XBeeDLX.Location = New System.Drawing.Point(565, 394)
        Me.XBeeDLX.Name = "XBeeDLX"
        Me.XBeeDLX.Size = New System.Drawing.Size(122, 20)
        Me.XBeeDLX.TabIndex = 15
        '
        'Connect
        '
        Me.Connect.Location = New System.Drawing.Point(552, 241)
        Me.Connect.Name = "Connect"
        Me.Connect.Size = New System.Drawing.Size(97, 23)
        Me.Connect.TabIndex = 15
        Me.Connect.Text = "Connect"
        Me.Connect.UseVisualStyleBackColor = True
        '
        'LJoyLR
        '
        Me.LJoyLR.Location = New System.Drawing.Point(44, 151)
        Me.LJoyLR.Maximum = 255
        Me.LJoyLR.Name = "LJoyLR"
        Me.LJoyLR.Size = New System.Drawing.Size(159, 45)
        Me.LJoyLR.TabIndex = 16
        Me.LJoyLR.Value = 128
        '
        'LJoyUD
        '
        Me.LJoyUD.Location = New System.Drawing.Point(9, 37)
        Me.LJoyUD.Maximum = 255
        Me.LJoyUD.Name = "LJoyUD"
        Me.LJoyUD.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.LJoyUD.Size = New System.Drawing.Size(45, 159)
        Me.LJoyUD.TabIndex = 17
        Me.LJoyUD.Value = 128
        '
        'LJoyCenter
        '
        Me.LJoyCenter.Location = New System.Drawing.Point(86, 84)
        Me.LJoyCenter.Name = "LJoyCenter"
        Me.LJoyCenter.Size = New System.Drawing.Size(75, 23)
        Me.LJoyCenter.TabIndex = 18
        Me.LJoyCenter.Text = "Center"
        Me.LJoyCenter.UseVisualStyleBackColor = True
        '
        'RJoyCenter
        '
        Me.RJoyCenter.Location = New System.Drawing.Point(106, 68)
        Me.RJoyCenter.Name = "RJoyCenter"
        Me.RJoyCenter.Size = New System.Drawing.Size(75, 23)
        Me.RJoyCenter.TabIndex = 21
        Me.RJoyCenter.Text = "Center"
        Me.RJoyCenter.UseVisualStyleBackColor = True
        '
        'RJoyUD
        '
        Me.RJoyUD.Location = New System.Drawing.Point(21, 21)
        Me.RJoyUD.Maximum = 255
        Me.RJoyUD.Name = "RJoyUD"
        Me.RJoyUD.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.RJoyUD.Size = New System.Drawing.Size(45, 159)
        Me.RJoyUD.TabIndex = 20
        Me.RJoyUD.Value = 128
        '
        'RJoyLR
        '
        Me.RJoyLR.Location = New System.Drawing.Point(64, 135)
        Me.RJoyLR.Maximum = 255
        Me.RJoyLR.Name = "RJoyLR"
        Me.RJoyLR.Size = New System.Drawing.Size(159, 45)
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
        Me.RJOY.Location = New System.Drawing.Point(274, 11)
        Me.RJOY.Name = "RJOY"
        Me.RJOY.Size = New System.Drawing.Size(239, 186)
        Me.RJOY.TabIndex = 22
        Me.RJOY.TabStop = False
        Me.RJOY.Text = "Right Joystick"
        '
        'RJoyUDVal
        '
        Me.RJoyUDVal.Location = New System.Drawing.Point(18, 14)
        Me.RJoyUDVal.Name = "RJoyUDVal"
        Me.RJoyUDVal.Size = New System.Drawing.Size(48, 24)
        Me.RJoyUDVal.TabIndex = 22
        Me.RJoyUDVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RJoyLRVal
        '
        Me.RJoyLRVal.Location = New System.Drawing.Point(119, 100)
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
        Me.LJoy.Size = New System.Drawing.Size(217, 196)
        Me.LJoy.TabIndex = 23
        Me.LJoy.TabStop = False
        Me.LJoy.Text = "Left Joystick"
        '
        'LJoyLRVal
        '
        Me.LJoyLRVal.Location = New System.Drawing.Point(99, 124)
        Me.LJoyLRVal.Name = "LJoyLRVal"
        Me.LJoyLRVal.Size = New System.Drawing.Size(48, 24)
        Me.LJoyLRVal.TabIndex = 20
        Me.LJoyLRVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LJoyUDVal
        '
        Me.LJoyUDVal.Location = New System.Drawing.Point(6, 21)
        Me.LJoyUDVal.Name = "LJoyUDVal"
        Me.LJoyUDVal.Size = New System.Drawing.Size(48, 24)
        Me.LJoyUDVal.TabIndex = 19
        Me.LJoyUDVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LSlider
        '
        Me.LSlider.Location = New System.Drawing.Point(428, 233)
        Me.LSlider.Maximum = 255
        Me.LSlider.Name = "LSlider"
        Me.LSlider.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.LSlider.Size = New System.Drawing.Size(45, 159)
        Me.LSlider.TabIndex = 24
        '
        'RSlider
        '
        Me.RSlider.Location = New System.Drawing.Point(482, 233)
        Me.RSlider.Maximum = 255
        Me.RSlider.Name = "RSlider"
        Me.RSlider.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.RSlider.Size = New System.Drawing.Size(45, 159)
        Me.RSlider.TabIndex = 25
        '
        'B1
        '
        Me.B1.Location = New System.Drawing.Point(5, 216)
        Me.B1.Name = "B1"
        Me.B1.Size = New System.Drawing.Size(26, 23)
        Me.B1.TabIndex = 26
        Me.B1.Text = "1"
        Me.B1.UseVisualStyleBackColor = True
        '
        'B2
        '
        Me.B2.Location = New System.Drawing.Point(56, 216)
        Me.B2.Name = "B2"
        Me.B2.Size = New System.Drawing.Size(26, 23)
        Me.B2.TabIndex = 27
        Me.B2.Text = "2"
        Me.B2.UseVisualStyleBackColor = True
        '
        'B3
        '
        Me.B3.Location = New System.Drawing.Point(107, 216)
        Me.B3.Name = "B3"
        Me.B3.Size = New System.Drawing.Size(26, 23)
        Me.B3.TabIndex = 28
        Me.B3.Text = "3"
        Me.B3.UseVisualStyleBackColor = True
        '
        'BA
        '
        Me.BA.Location = New System.Drawing.Point(158, 216)
        Me.BA.Name = "BA"
        Me.BA.Size = New System.Drawing.Size(26, 23)
        Me.BA.TabIndex = 29
        Me.BA.Text = "A"
        Me.BA.UseVisualStyleBackColor = True
        '
        'BB
        '
        Me.BB.Location = New System.Drawing.Point(158, 262)
        Me.BB.Name = "BB"
        Me.BB.Size = New System.Drawing.Size(26, 23)
        Me.BB.TabIndex = 33
        Me.BB.Text = "B"
        Me.BB.UseVisualStyleBackColor = True
        '
        'B6
        '
        Me.B6.Location = New System.Drawing.Point(107, 262)
        Me.B6.Name = "B6"
        Me.B6.Size = New System.Drawing.Size(26, 23)
        Me.B6.TabIndex = 32
        Me.B6.Text = "6"
        Me.B6.UseVisualStyleBackColor = True
        '
        'B5
        '
        Me.B5.Location = New System.Drawing.Point(56, 262)
        Me.B5.Name = "B5"
        Me.B5.Size = New System.Drawing.Size(26, 23)
        Me.B5.TabIndex = 31
        Me.B5.Text = "5"
        Me.B5.UseVisualStyleBackColor = True
        '
        'B4
        '
        Me.B4.Location = New System.Drawing.Point(5, 262)
        Me.B4.Name = "B4"
        Me.B4.Size = New System.Drawing.Size(26, 23)
        Me.B4.TabIndex = 30
        Me.B4.Text = "4"
        Me.B4.UseVisualStyleBackColor = True
        '
        'BC
        '
        Me.BC.Location = New System.Drawing.Point(158, 308)
        Me.BC.Name = "BC"
        Me.BC.Size = New System.Drawing.Size(26, 23)
        Me.BC.TabIndex = 37
        Me.BC.Text = "C"
        Me.BC.UseVisualStyleBackColor = True
        '
        'B9
        '
        Me.B9.Location = New System.Drawing.Point(107, 308)
        Me.B9.Name = "B9"
        Me.B9.Size = New System.Drawing.Size(26, 23)
        Me.B9.TabIndex = 36
        Me.B9.Text = "9"
        Me.B9.UseVisualStyleBackColor = True
        '
        'B8
        '
        Me.B8.Location = New System.Drawing.Point(56, 308)
        Me.B8.Name = "B8"
        Me.B8.Size = New System.Drawing.Size(26, 23)
        Me.B8.TabIndex = 35
        Me.B8.Text = "8"
        Me.B8.UseVisualStyleBackColor = True
        '
        'B7
        '
        Me.B7.Location = New System.Drawing.Point(5, 308)
        Me.B7.Name = "B7"
        Me.B7.Size = New System.Drawing.Size(26, 23)
        Me.B7.TabIndex = 34
        Me.B7.Text = "7"
        Me.B7.UseVisualStyleBackColor = True
        '
        'BD
        '
        Me.BD.Location = New System.Drawing.Point(158, 354)
        Me.BD.Name = "BD"
        Me.BD.Size = New System.Drawing.Size(26, 23)
        Me.BD.TabIndex = 41
        Me.BD.Text = "D"
        Me.BD.UseVisualStyleBackColor = True
        '
        'BE
        '
        Me.BE.Location = New System.Drawing.Point(107, 354)
        Me.BE.Name = "BE"
        Me.BE.Size = New System.Drawing.Size(26, 23)
        Me.BE.TabIndex = 40
        Me.BE.Text = "E"
        Me.BE.UseVisualStyleBackColor = True
        '
        'BF
        '
        Me.BF.Location = New System.Drawing.Point(56, 354)
        Me.BF.Name = "BF"
        Me.BF.Size = New System.Drawing.Size(26, 23)
        Me.BF.TabIndex = 39
        Me.BF.Text = "F"
        Me.BF.UseVisualStyleBackColor = True
        '
        'B0
        '
        Me.B0.Location = New System.Drawing.Point(5, 354)
        Me.B0.Name = "B0"
        Me.B0.Size = New System.Drawing.Size(26, 23)
        Me.B0.TabIndex = 38
        Me.B0.Text = "0"
        Me.B0.UseVisualStyleBackColor = True
        '
        'LCDGroup
        '
        Me.LCDGroup.Controls.Add(Me.LCDLB)
        Me.LCDGroup.Location = New System.Drawing.Point(208, 241)
        Me.LCDGroup.Name = "LCDGroup"
        Me.LCDGroup.Size = New System.Drawing.Size(200, 100)
        Me.LCDGroup.TabIndex = 43
        Me.LCDGroup.TabStop = False
        Me.LCDGroup.Text = "LCD"
        '
        'LCDLB
        '
        Me.LCDLB.FormattingEnabled = True
        Me.LCDLB.Location = New System.Drawing.Point(3, 16)
        Me.LCDLB.Name = "LCDLB"
        Me.LCDLB.Size = New System.Drawing.Size(197, 82)
        Me.LCDLB.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.XBeeMy)
        Me.GroupBox2.Location = New System.Drawing.Point(553, 100)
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
        Me.LSliderVal.Location = New System.Drawing.Point(425, 206)
        Me.LSliderVal.Name = "LSliderVal"
        Me.LSliderVal.Size = New System.Drawing.Size(48, 24)
        Me.LSliderVal.TabIndex = 23
        Me.LSliderVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RSliderVal
        '
        Me.RSliderVal.Location = New System.Drawing.Point(479, 206)
        Me.RSliderVal.Name = "RSliderVal"
        Me.RSliderVal.Size = New System.Drawing.Size(48, 24)
        Me.RSliderVal.TabIndex = 44
        Me.RSliderVal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TestSSC
        '
        Me.TestSSC.Location = New System.Drawing.Point(552, 345)
        Me.TestSSC.Name = "TestSSC"
        Me.TestSSC.Size = New System.Drawing.Size(97, 23)
        Me.TestSSC.TabIndex = 47
        Me.TestSSC.Text = "Test SSC"
        Me.TestSSC.UseVisualStyleBackColor = True
        '
        'Discover
        '
        Me.Discover.Location = New System.Drawing.Point(553, 279)
        Me.Discover.Name = "Discover"
        Me.Discover.Size = New System.Drawing.Size(96, 23)
        Me.Discover.TabIndex = 48
        Me.Discover.Text = "Discover DLs"
        Me.Discover.UseVisualStyleBackColor = True
        '
        'CogX
        '
        Me.CogX.Location = New System.Drawing.Point(15, 29)
        Me.CogX.Name = "CogX"
        Me.CogX.Size = New System.Drawing.Size(33, 20)
        Me.CogX.TabIndex = 49
        '
        'CogY
        '
        Me.CogY.Location = New System.Drawing.Point(62, 29)
        Me.CogY.Name = "CogY"
        Me.CogY.Size = New System.Drawing.Size(33, 20)
        Me.CogY.TabIndex = 50
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.CogY)
        Me.GroupBox3.Controls.Add(Me.CogX)
        Me.GroupBox3.Location = New System.Drawing.Point(212, 354)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(114, 70)
        Me.GroupBox3.TabIndex = 52
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Cog data"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(59, 16)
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
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 434)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.XBeeDLX)
        Me.Controls.Add(Me.Discover)
        Me.Controls.Add(Me.TestSSC)
        Me.Controls.Add(Me.RSliderVal)
        Me.Controls.Add(Me.LSliderVal)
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
        Me.Controls.Add(Me.Connect)
        Me.Controls.Add(Me.ComGB)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.LCDGroup)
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
        Me.LCDGroup.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ComGB As System.Windows.Forms.GroupBox
    Friend WithEvents ComLB As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents XBeeDLX As System.Windows.Forms.TextBox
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
    Friend WithEvents LCDGroup As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents XBeeMy As System.Windows.Forms.TextBox
    Friend WithEvents CommThread As System.ComponentModel.BackgroundWorker
    Friend WithEvents LCDLB As System.Windows.Forms.ListBox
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

End Class
