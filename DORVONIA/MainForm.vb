Option Strict Off
Option Explicit On

Imports DORVONIA.QUAVOVEXController

''' <summary>
''' The main window. Its top strip shows the loop a gauge click opened; the synoptic screen opens
''' over the rest of it.
''' </summary>
Public Class MainForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblGauge As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        SuspendLayout()
        lblGauge = New System.Windows.Forms.Label
        lblGauge.Name = "lblGauge"
        lblGauge.Dock = DockStyle.Top
        lblGauge.Height = 30
        lblGauge.TextAlign = ContentAlignment.MiddleLeft
        ' Scaled as the synoptic's designer code scales it, so the screen fits below the strip.
        AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(784, 30 + 438)
        Controls.Add(lblGauge)
        Name = "MainForm"
        Text = "DORVONIA"
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The synoptic opens once the main window is active, so it is the window activated last:
    ''' its Activated fills the gauges and starts their refresh.
    ''' </summary>
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Not frmCGSynoptic.Visible Then frmCGSynoptic.Show()
    End Sub

    ''' <summary>
    ''' Opens loop LpNum of unit 0: its name, value, setpoint, output and mode. A gauge with no
    ''' loop passes -1, which opens nothing.
    ''' </summary>
    Public Sub CallGaugeScreen(ByVal LpNum As Integer)
        If LpNum < 0 Or LpNum > 31 Then Exit Sub
        With goLoops(0, LpNum)
            lblGauge.Text = .LpName & "    PV " & FormatDecimal(0, LpNum, CStr(.CurrValue)) & _
                "    SP " & FormatDecimal(0, LpNum, CStr(.SetPoint)) & _
                "    Output " & Format(.OutPercent, "0.0") & " %    Mode " & ModeText(.ControlMode)
        End With
    End Sub

End Class
