<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCGSynoptic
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCGSynoptic))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.picBk2 = New System.Windows.Forms.PictureBox
        Me.picBk1 = New System.Windows.Forms.PictureBox
        Me.picMtrOff = New System.Windows.Forms.PictureBox
        Me.picMtrOn = New System.Windows.Forms.PictureBox
        Me.picMotor = New System.Windows.Forms.PictureBox
        Me.SynLoop15 = New DORVONIA.SynLoop
        Me.SynLoop14 = New DORVONIA.SynLoop
        Me.SynHeater1 = New DORVONIA.SynHeater
        Me.SynPump3 = New DORVONIA.SynPump
        Me.SynPump2 = New DORVONIA.SynPump
        Me.SynPump1 = New DORVONIA.SynPump
        Me.SynLoop13 = New DORVONIA.SynLoop
        Me.SynLoop12 = New DORVONIA.SynLoop
        Me.SynLoop11 = New DORVONIA.SynLoop
        Me.SynLoop10 = New DORVONIA.SynLoop
        Me.SynLoop9 = New DORVONIA.SynLoop
        Me.SynLoop8 = New DORVONIA.SynLoop
        Me.SynLoop7 = New DORVONIA.SynLoop
        Me.SynLoop6 = New DORVONIA.SynLoop
        Me.SynLoop5 = New DORVONIA.SynLoop
        Me.SynLoop4 = New DORVONIA.SynLoop
        Me.SynLoop3 = New DORVONIA.SynLoop
        Me.SynLoop2 = New DORVONIA.SynLoop
        Me.SynLoop1 = New DORVONIA.SynLoop
        CType(Me.picBk2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBk1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMtrOff, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMtrOn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMotor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'picBk2
        '
        Me.picBk2.Image = CType(resources.GetObject("picBk2.Image"), System.Drawing.Image)
        Me.picBk2.Location = New System.Drawing.Point(68, 349)
        Me.picBk2.Name = "picBk2"
        Me.picBk2.Size = New System.Drawing.Size(40, 32)
        Me.picBk2.TabIndex = 55
        Me.picBk2.TabStop = False
        Me.picBk2.Visible = False
        '
        'picBk1
        '
        Me.picBk1.Image = CType(resources.GetObject("picBk1.Image"), System.Drawing.Image)
        Me.picBk1.Location = New System.Drawing.Point(16, 349)
        Me.picBk1.Name = "picBk1"
        Me.picBk1.Size = New System.Drawing.Size(35, 33)
        Me.picBk1.TabIndex = 54
        Me.picBk1.TabStop = False
        Me.picBk1.Visible = False
        '
        'picMtrOff
        '
        Me.picMtrOff.Image = CType(resources.GetObject("picMtrOff.Image"), System.Drawing.Image)
        Me.picMtrOff.Location = New System.Drawing.Point(71, 400)
        Me.picMtrOff.Name = "picMtrOff"
        Me.picMtrOff.Size = New System.Drawing.Size(37, 29)
        Me.picMtrOff.TabIndex = 53
        Me.picMtrOff.TabStop = False
        Me.picMtrOff.Visible = False
        '
        'picMtrOn
        '
        Me.picMtrOn.Image = CType(resources.GetObject("picMtrOn.Image"), System.Drawing.Image)
        Me.picMtrOn.Location = New System.Drawing.Point(16, 397)
        Me.picMtrOn.Name = "picMtrOn"
        Me.picMtrOn.Size = New System.Drawing.Size(37, 32)
        Me.picMtrOn.TabIndex = 52
        Me.picMtrOn.TabStop = False
        Me.picMtrOn.Visible = False
        '
        'picMotor
        '
        Me.picMotor.BackColor = System.Drawing.Color.White
        Me.picMotor.Image = CType(resources.GetObject("picMotor.Image"), System.Drawing.Image)
        Me.picMotor.Location = New System.Drawing.Point(375, 61)
        Me.picMotor.Name = "picMotor"
        Me.picMotor.Size = New System.Drawing.Size(39, 82)
        Me.picMotor.TabIndex = 51
        Me.picMotor.TabStop = False
        '
        'SynLoop15
        '
        Me.SynLoop15.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop15.BackgroundImage = CType(resources.GetObject("SynLoop15.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop15.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop15.Location = New System.Drawing.Point(168, 237)
        Me.SynLoop15.LpName = "Loop"
        Me.SynLoop15.LpNum = -1
        Me.SynLoop15.Mode = -1
        Me.SynLoop15.Name = "SynLoop15"
        Me.SynLoop15.PV = "0.0"
        Me.SynLoop15.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop15.SP = "0.0"
        Me.SynLoop15.Style = 0
        Me.SynLoop15.TabIndex = 74
        Me.SynLoop15.Tag = "OvlMix"
        '
        'SynLoop14
        '
        Me.SynLoop14.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop14.BackgroundImage = CType(resources.GetObject("SynLoop14.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop14.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop14.Location = New System.Drawing.Point(168, 194)
        Me.SynLoop14.LpName = "Loop"
        Me.SynLoop14.LpNum = -1
        Me.SynLoop14.Mode = -1
        Me.SynLoop14.Name = "SynLoop14"
        Me.SynLoop14.PV = "0.0"
        Me.SynLoop14.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop14.SP = "0.0"
        Me.SynLoop14.Style = 0
        Me.SynLoop14.TabIndex = 73
        Me.SynLoop14.Tag = "OvlFlo"
        '
        'SynHeater1
        '
        Me.SynHeater1.BackColor = System.Drawing.Color.Transparent
        Me.SynHeater1.BackgroundImage = CType(resources.GetObject("SynHeater1.BackgroundImage"), System.Drawing.Image)
        Me.SynHeater1.Location = New System.Drawing.Point(278, 286)
        Me.SynHeater1.Mode = 2
        Me.SynHeater1.Name = "SynHeater1"
        Me.SynHeater1.Size = New System.Drawing.Size(233, 73)
        Me.SynHeater1.TabIndex = 72
        '
        'SynPump3
        '
        Me.SynPump3.BackColor = System.Drawing.Color.Transparent
        Me.SynPump3.BackgroundImage = CType(resources.GetObject("SynPump3.BackgroundImage"), System.Drawing.Image)
        Me.SynPump3.Location = New System.Drawing.Point(587, 331)
        Me.SynPump3.Mode = 0
        Me.SynPump3.Name = "SynPump3"
        Me.SynPump3.Size = New System.Drawing.Size(48, 42)
        Me.SynPump3.TabIndex = 60
        Me.SynPump3.Visible = False
        '
        'SynPump2
        '
        Me.SynPump2.BackColor = System.Drawing.Color.Transparent
        Me.SynPump2.BackgroundImage = CType(resources.GetObject("SynPump2.BackgroundImage"), System.Drawing.Image)
        Me.SynPump2.Location = New System.Drawing.Point(587, 271)
        Me.SynPump2.Mode = 0
        Me.SynPump2.Name = "SynPump2"
        Me.SynPump2.Size = New System.Drawing.Size(48, 42)
        Me.SynPump2.TabIndex = 58
        Me.SynPump2.Visible = False
        '
        'SynPump1
        '
        Me.SynPump1.BackColor = System.Drawing.Color.Transparent
        Me.SynPump1.BackgroundImage = CType(resources.GetObject("SynPump1.BackgroundImage"), System.Drawing.Image)
        Me.SynPump1.Location = New System.Drawing.Point(587, 211)
        Me.SynPump1.Mode = 0
        Me.SynPump1.Name = "SynPump1"
        Me.SynPump1.Size = New System.Drawing.Size(48, 42)
        Me.SynPump1.TabIndex = 56
        Me.SynPump1.Visible = False
        '
        'SynLoop13
        '
        Me.SynLoop13.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop13.BackgroundImage = CType(resources.GetObject("SynLoop13.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop13.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop13.Location = New System.Drawing.Point(181, 112)
        Me.SynLoop13.LpName = "Loop"
        Me.SynLoop13.LpNum = -1
        Me.SynLoop13.Mode = 0
        Me.SynLoop13.Name = "SynLoop13"
        Me.SynLoop13.PV = "0.0"
        Me.SynLoop13.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop13.SP = "0.0"
        Me.SynLoop13.Style = 0
        Me.SynLoop13.TabIndex = 71
        Me.SynLoop13.Tag = "GasFlo"
        '
        'SynLoop12
        '
        Me.SynLoop12.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop12.BackgroundImage = CType(resources.GetObject("SynLoop12.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop12.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop12.Location = New System.Drawing.Point(89, 375)
        Me.SynLoop12.LpName = "Loop"
        Me.SynLoop12.LpNum = -1
        Me.SynLoop12.Mode = 0
        Me.SynLoop12.Name = "SynLoop12"
        Me.SynLoop12.PV = "0.0"
        Me.SynLoop12.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop12.SP = "0.0"
        Me.SynLoop12.Style = 0
        Me.SynLoop12.TabIndex = 70
        Me.SynLoop12.Tag = "Volume"
        '
        'SynLoop11
        '
        Me.SynLoop11.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop11.BackgroundImage = CType(resources.GetObject("SynLoop11.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop11.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop11.Location = New System.Drawing.Point(635, 10)
        Me.SynLoop11.LpName = "Loop"
        Me.SynLoop11.LpNum = -1
        Me.SynLoop11.Mode = 0
        Me.SynLoop11.Name = "SynLoop11"
        Me.SynLoop11.PV = "0.0"
        Me.SynLoop11.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop11.SP = "0.0"
        Me.SynLoop11.Style = 0
        Me.SynLoop11.TabIndex = 69
        Me.SynLoop11.Tag = "DO"
        '
        'SynLoop10
        '
        Me.SynLoop10.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop10.BackgroundImage = CType(resources.GetObject("SynLoop10.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop10.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop10.Location = New System.Drawing.Point(481, 10)
        Me.SynLoop10.LpName = "Loop"
        Me.SynLoop10.LpNum = -1
        Me.SynLoop10.Mode = 0
        Me.SynLoop10.Name = "SynLoop10"
        Me.SynLoop10.PV = "0.0"
        Me.SynLoop10.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop10.SP = "0.0"
        Me.SynLoop10.Style = 0
        Me.SynLoop10.TabIndex = 68
        Me.SynLoop10.Tag = "pH"
        '
        'SynLoop9
        '
        Me.SynLoop9.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop9.BackgroundImage = CType(resources.GetObject("SynLoop9.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop9.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop9.Location = New System.Drawing.Point(330, 10)
        Me.SynLoop9.LpName = "Loop"
        Me.SynLoop9.LpNum = -1
        Me.SynLoop9.Mode = 0
        Me.SynLoop9.Name = "SynLoop9"
        Me.SynLoop9.PV = "0.0"
        Me.SynLoop9.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop9.SP = "0.0"
        Me.SynLoop9.Style = 0
        Me.SynLoop9.TabIndex = 67
        Me.SynLoop9.Tag = "Agit"
        '
        'SynLoop8
        '
        Me.SynLoop8.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop8.BackgroundImage = CType(resources.GetObject("SynLoop8.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop8.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop8.Location = New System.Drawing.Point(173, 10)
        Me.SynLoop8.LpName = "Loop"
        Me.SynLoop8.LpNum = -1
        Me.SynLoop8.Mode = 0
        Me.SynLoop8.Name = "SynLoop8"
        Me.SynLoop8.PV = "0.0"
        Me.SynLoop8.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop8.SP = "0.0"
        Me.SynLoop8.Style = 0
        Me.SynLoop8.TabIndex = 66
        Me.SynLoop8.Tag = "Temp"
        '
        'SynLoop7
        '
        Me.SynLoop7.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop7.BackgroundImage = CType(resources.GetObject("SynLoop7.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop7.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop7.Location = New System.Drawing.Point(22, 279)
        Me.SynLoop7.LpName = "Loop"
        Me.SynLoop7.LpNum = -1
        Me.SynLoop7.Mode = 0
        Me.SynLoop7.Name = "SynLoop7"
        Me.SynLoop7.PV = "0.0"
        Me.SynLoop7.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop7.SP = "0.0"
        Me.SynLoop7.Style = 0
        Me.SynLoop7.TabIndex = 65
        Me.SynLoop7.Tag = "CO2"
        '
        'SynLoop6
        '
        Me.SynLoop6.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop6.BackgroundImage = CType(resources.GetObject("SynLoop6.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop6.Location = New System.Drawing.Point(22, 211)
        Me.SynLoop6.LpName = "Loop"
        Me.SynLoop6.LpNum = -1
        Me.SynLoop6.Mode = 0
        Me.SynLoop6.Name = "SynLoop6"
        Me.SynLoop6.PV = "0.0"
        Me.SynLoop6.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop6.SP = "0.0"
        Me.SynLoop6.Style = 0
        Me.SynLoop6.TabIndex = 64
        Me.SynLoop6.Tag = "N2"
        '
        'SynLoop5
        '
        Me.SynLoop5.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop5.BackgroundImage = CType(resources.GetObject("SynLoop5.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop5.Location = New System.Drawing.Point(22, 142)
        Me.SynLoop5.LpName = "Loop"
        Me.SynLoop5.LpNum = -1
        Me.SynLoop5.Mode = 0
        Me.SynLoop5.Name = "SynLoop5"
        Me.SynLoop5.PV = "0.0"
        Me.SynLoop5.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop5.SP = "0.0"
        Me.SynLoop5.Style = 0
        Me.SynLoop5.TabIndex = 63
        Me.SynLoop5.Tag = "O2"
        '
        'SynLoop4
        '
        Me.SynLoop4.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop4.BackgroundImage = CType(resources.GetObject("SynLoop4.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop4.Location = New System.Drawing.Point(22, 74)
        Me.SynLoop4.LpName = "Loop"
        Me.SynLoop4.LpNum = -1
        Me.SynLoop4.Mode = 0
        Me.SynLoop4.Name = "SynLoop4"
        Me.SynLoop4.PV = "0.0"
        Me.SynLoop4.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop4.SP = "0.0"
        Me.SynLoop4.Style = 0
        Me.SynLoop4.TabIndex = 62
        Me.SynLoop4.Tag = "Air"
        '
        'SynLoop3
        '
        Me.SynLoop3.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop3.BackgroundImage = CType(resources.GetObject("SynLoop3.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop3.Location = New System.Drawing.Point(637, 330)
        Me.SynLoop3.LpName = "Loop"
        Me.SynLoop3.LpNum = -1
        Me.SynLoop3.Mode = 0
        Me.SynLoop3.Name = "SynLoop3"
        Me.SynLoop3.PV = "0.0"
        Me.SynLoop3.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop3.SP = "0.0"
        Me.SynLoop3.Style = 0
        Me.SynLoop3.TabIndex = 61
        Me.SynLoop3.Tag = "Pump3"
        Me.SynLoop3.Visible = False
        '
        'SynLoop2
        '
        Me.SynLoop2.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop2.BackgroundImage = CType(resources.GetObject("SynLoop2.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop2.Location = New System.Drawing.Point(637, 270)
        Me.SynLoop2.LpName = "Loop"
        Me.SynLoop2.LpNum = -1
        Me.SynLoop2.Mode = 0
        Me.SynLoop2.Name = "SynLoop2"
        Me.SynLoop2.PV = "0.0"
        Me.SynLoop2.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop2.SP = "0.0"
        Me.SynLoop2.Style = 0
        Me.SynLoop2.TabIndex = 59
        Me.SynLoop2.Tag = "Pump2"
        Me.SynLoop2.Visible = False
        '
        'SynLoop1
        '
        Me.SynLoop1.BackColor = System.Drawing.Color.Transparent
        Me.SynLoop1.BackgroundImage = CType(resources.GetObject("SynLoop1.BackgroundImage"), System.Drawing.Image)
        Me.SynLoop1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SynLoop1.Location = New System.Drawing.Point(637, 210)
        Me.SynLoop1.LpName = "Loop"
        Me.SynLoop1.LpNum = -1
        Me.SynLoop1.Mode = 0
        Me.SynLoop1.Name = "SynLoop1"
        Me.SynLoop1.PV = "0.0"
        Me.SynLoop1.Size = New System.Drawing.Size(132, 42)
        Me.SynLoop1.SP = "0.0"
        Me.SynLoop1.Style = 0
        Me.SynLoop1.TabIndex = 57
        Me.SynLoop1.Tag = "Pump1"
        Me.SynLoop1.Visible = False
        '
        'frmCGSynoptic
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 438)
        Me.ControlBox = False
        Me.Controls.Add(Me.SynLoop15)
        Me.Controls.Add(Me.SynLoop14)
        Me.Controls.Add(Me.SynHeater1)
        Me.Controls.Add(Me.SynPump3)
        Me.Controls.Add(Me.SynPump2)
        Me.Controls.Add(Me.SynPump1)
        Me.Controls.Add(Me.SynLoop13)
        Me.Controls.Add(Me.SynLoop12)
        Me.Controls.Add(Me.SynLoop11)
        Me.Controls.Add(Me.SynLoop10)
        Me.Controls.Add(Me.SynLoop9)
        Me.Controls.Add(Me.SynLoop8)
        Me.Controls.Add(Me.SynLoop7)
        Me.Controls.Add(Me.SynLoop6)
        Me.Controls.Add(Me.SynLoop5)
        Me.Controls.Add(Me.SynLoop4)
        Me.Controls.Add(Me.SynLoop3)
        Me.Controls.Add(Me.SynLoop2)
        Me.Controls.Add(Me.SynLoop1)
        Me.Controls.Add(Me.picBk2)
        Me.Controls.Add(Me.picBk1)
        Me.Controls.Add(Me.picMtrOff)
        Me.Controls.Add(Me.picMtrOn)
        Me.Controls.Add(Me.picMotor)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmCGSynoptic"
        CType(Me.picBk2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBk1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMtrOff, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMtrOn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMotor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents SynHeater1 As DORVONIA.SynHeater
    Friend WithEvents SynPump3 As DORVONIA.SynPump
    Friend WithEvents SynPump2 As DORVONIA.SynPump
    Friend WithEvents SynPump1 As DORVONIA.SynPump
    Friend WithEvents SynLoop13 As DORVONIA.SynLoop
    Friend WithEvents SynLoop12 As DORVONIA.SynLoop
    Friend WithEvents SynLoop11 As DORVONIA.SynLoop
    Friend WithEvents SynLoop10 As DORVONIA.SynLoop
    Friend WithEvents SynLoop9 As DORVONIA.SynLoop
    Friend WithEvents SynLoop8 As DORVONIA.SynLoop
    Friend WithEvents SynLoop7 As DORVONIA.SynLoop
    Friend WithEvents SynLoop6 As DORVONIA.SynLoop
    Friend WithEvents SynLoop5 As DORVONIA.SynLoop
    Friend WithEvents SynLoop4 As DORVONIA.SynLoop
    Friend WithEvents SynLoop3 As DORVONIA.SynLoop
    Friend WithEvents SynLoop2 As DORVONIA.SynLoop
    Friend WithEvents SynLoop1 As DORVONIA.SynLoop
    Friend WithEvents picBk2 As System.Windows.Forms.PictureBox
    Friend WithEvents picBk1 As System.Windows.Forms.PictureBox
    Friend WithEvents picMtrOff As System.Windows.Forms.PictureBox
    Friend WithEvents picMtrOn As System.Windows.Forms.PictureBox
    Friend WithEvents picMotor As System.Windows.Forms.PictureBox
    Friend WithEvents SynLoop14 As DORVONIA.SynLoop
    Friend WithEvents SynLoop15 As DORVONIA.SynLoop
End Class
