' Shows a live synoptic panel for unit 0, where fifteen gauge controls are each bound to one of 32
' control loops by name. The constructor gathers the gauges into colGauges, Load positions the
' form and binds each gauge to a loop, and Activated sets the background and tags, then starts
' Timer1. UpdateForm runs right away and on every tick. It copies each bound loop's setpoint,
' value and mode onto its gauge and lights the heater, motor and pump icons from loop output.
' Clicking a gauge, pump or the motor passes a loop number to MainForm.CallGaugeScreen.
Option Strict Off
Option Explicit On

Imports DORVONIA.QUAVOVEXController

Public Class frmCGSynoptic


    Private Style As Integer = 0
    Private Toggle As Integer = 0
    ''' <summary>
    ''' Holds SynLoop1 to SynLoop15 in that order, and is the set that Activated, SetupGauges and
    ''' UpdateForm loop over.
    ''' </summary>
    Private colGauges As Collection


    Private Sub frmCGSynoptic_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim lcl As Control


        ' Every gauge is shown here first, and the UpdateForm call below then hides any whose
        ' LpNum is outside 0 to 31.
        For Each lcl In colGauges
            lcl.Visible = True
        Next


        SynPump1.Visible = True
        SynPump2.Visible = True
        SynPump3.Visible = True

        ' With more than one TMFC, picBk2 becomes the background and the four gas gauges take the
        ' "Flo" tag names; otherwise picBk1 and the plain gas names are used.
        If UnitIni(0).NumTMFCs > 1 Then
            BackgroundImage = picBk2.Image
            SynLoop4.Tag = "AirFlo"
            SynLoop5.Tag = "O2Flo"
            SynLoop6.Tag = "N2Flo"
            SynLoop7.Tag = "CO2Flo"
        Else
            BackgroundImage = picBk1.Image
            SynLoop4.Tag = "Air"
            SynLoop5.Tag = "O2"
            SynLoop6.Tag = "N2"
            SynLoop7.Tag = "CO2"
        End If

        ' Fills the gauges at once so the form is current before the first timer tick.
        UpdateForm()

        Timer1.Enabled = True

    End Sub


    Private Sub frmCGSynoptic_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.Visible = False
    End Sub

    Private Sub frmCGSynoptic_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PositionScreen(Me)
        ' Binding runs here, after the designer has set each gauge's Tag, and SetupGauges is not
        ' called again from this form.
        SetupGauges()
    End Sub


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The collection is filled after InitializeComponent because the SynLoop controls do not
        ' exist until then.
        colGauges = New Collection
        colGauges.Add(SynLoop1)
        colGauges.Add(SynLoop2)
        colGauges.Add(SynLoop3)
        colGauges.Add(SynLoop4)
        colGauges.Add(SynLoop5)
        colGauges.Add(SynLoop6)
        colGauges.Add(SynLoop7)
        colGauges.Add(SynLoop8)
        colGauges.Add(SynLoop9)
        colGauges.Add(SynLoop10)
        colGauges.Add(SynLoop11)
        colGauges.Add(SynLoop12)
        colGauges.Add(SynLoop13)
        colGauges.Add(SynLoop14)
        colGauges.Add(SynLoop15)

    End Sub

    Public Sub ChangeUnitUpdate(ByVal NewUnit As Integer)
    End Sub

    ''' <summary>
    ''' Binds each gauge by setting its LpNum to the first loop index whose upper-cased name starts
    ''' with the gauge's upper-cased Tag, or leaving it at -1 when none match. For example, if loop
    ''' 3 is the first named "Temp1", a gauge tagged "temp" gets LpNum 3.
    ''' </summary>
    Private Sub SetupGauges()

        Dim Gauge As SynLoop
        Dim iPos As Integer
        Dim lp As String
        Dim i As Integer

        Try
            For Each Gauge In colGauges
                Gauge.LpNum = -1
                lp = UCase(Gauge.Tag)

                ' A gauge tagged OvlMix is matched against the OvlAir loop; UpdateForm turns the
                ' name back into OvlMix for display.
                If lp = "OVLMIX" Then lp = "OVLAIR"

                For i = 0 To 31
                    iPos = InStr(UCase(goLoops(0, i).LpName), lp)
                    ' InStr returning 1 means a prefix match, so a short tag can bind to a longer
                    ' name whose start is the same.
                    If iPos = 1 Then
                        Gauge.LpNum = i
                        Exit For
                    End If
                Next i

            Next

        Catch ex As Exception

            ' Any exception stops the scan at that gauge and is shown in a message box, so later
            ' gauges are left unbound by this pass.
            MsgBox((ex.ToString))
        End Try
    End Sub


    Public Sub UpdateForm()
        Dim Gauge As SynLoop
        Dim HeaterLoopNum As Integer
        Dim MotorLoopNum As Integer
        Dim lpnum, i As Integer
        Dim lp As String
        Dim VisibleChanged As Boolean = False

        ' Repeats the background and tag choice from Activated so a change in the TMFC count shows
        ' up on the next tick.
        If UnitIni(0).NumTMFCs > 1 Then
            BackgroundImage = picBk2.Image
            SynLoop4.Tag = "AirFlo"
            SynLoop5.Tag = "O2Flo"
            SynLoop6.Tag = "N2Flo"
            SynLoop7.Tag = "CO2Flo"
        Else
            BackgroundImage = picBk1.Image
            SynLoop4.Tag = "Air"
            SynLoop5.Tag = "O2"
            SynLoop6.Tag = "N2"
            SynLoop7.Tag = "CO2"
        End If

        ' The heater icon follows the first loop whose name starts with TEMP. For example, an
        ' OutPercent of 0.05 gives Mode 0 and 0.2 gives Mode 1, and with no such loop the icon
        ' stays at Mode 0.
        HeaterLoopNum = -1
        For i = 0 To 31
            lp = UCase(goLoops(0, i).LpName)
            If InStr(lp, "TEMP") = 1 Then
                HeaterLoopNum = i
                Exit For
            End If
        Next
        If HeaterLoopNum >= 0 Then
            If goLoops(0, HeaterLoopNum).OutPercent > 0.1 Then
                SynHeater1.Mode = 1
            Else
                SynHeater1.Mode = 0
            End If
        Else
            SynHeater1.Mode = 0
        End If
        SynHeater1.Refresh()

        ' The motor picture uses the same rule on the first loop whose name starts with AGIT,
        ' swapping between the on and off images.
        MotorLoopNum = -1
        For i = 0 To 31
            lp = UCase(goLoops(0, i).LpName)
            If InStr(lp, "AGIT") = 1 Then
                MotorLoopNum = i
                Exit For
            End If
        Next
        If MotorLoopNum >= 0 Then
            If goLoops(0, MotorLoopNum).OutPercent > 0.1 Then
                picMotor.Image = picMtrOn.Image
            Else
                picMotor.Image = picMtrOff.Image
            End If
        Else
            picMotor.Image = picMtrOff.Image
        End If


        For Each Gauge In colGauges
            lpnum = Gauge.LpNum
            ' -1 marks an unbound gauge, and the upper bound keeps goLoops indexing within the 32
            ' loops that are scanned.
            If lpnum >= 0 And lpnum < 32 Then
                ' This test is case-sensitive, unlike the matching in SetupGauges.
                If goLoops(0, lpnum).LpName = "OvlAir" Then
                    Gauge.LpName = "OvlMix"
                Else
                    Gauge.LpName = goLoops(0, lpnum).LpName
                End If
                ' Setpoint and current value are turned into display text by FormatDecimal for
                ' unit 0 and this loop.
                Gauge.SP = FormatDecimal(0, lpnum, CStr(goLoops(0, lpnum).SetPoint))

                Gauge.PV = FormatDecimal(0, lpnum, CStr(goLoops(0, lpnum).CurrValue))
                Gauge.Mode = goLoops(0, lpnum).ControlMode
                ' Gas loops on output device 1 (nitrogen, which gas-mix mode 1 does not mix) show
                ' mode 0 when GasMixMode is 1, whatever their ControlMode.
                If goLoops(0, lpnum).LoopType = B310CTRL.clsB310Loop.LpType.LT_GAS And goLoops(0, lpnum).OutputADevice = 1 And _
                     UnitIni(0).GasMixMode = 1 Then
                    Gauge.Mode = 0
                End If
                If Gauge.Visible = False Then
                    Gauge.Visible = True
                    VisibleChanged = True
                End If
                ' Gauges tagged Pump1 to Pump3 also drive the matching pump icon, which is on when
                ' the loop's output is above 0.1 percent.
                If Gauge.Tag = "Pump1" Then
                    If goLoops(0, lpnum).OutPercent > 0.1 Then
                        SynPump1.Mode = 1
                    Else
                        SynPump1.Mode = 0
                    End If
                    SynPump1.Refresh()
                ElseIf Gauge.Tag = "Pump2" Then
                    If goLoops(0, lpnum).OutPercent > 0.1 Then
                        SynPump2.Mode = 1
                    Else
                        SynPump2.Mode = 0
                    End If
                    SynPump2.Refresh()
                ElseIf Gauge.Tag = "Pump3" Then
                    If goLoops(0, lpnum).OutPercent > 0.1 Then
                        SynPump3.Mode = 1
                    Else
                        SynPump3.Mode = 0
                    End If
                    SynPump3.Refresh()
                End If
            Else
                ' Unbound gauges are cleared and hidden, so a loop that drops out of range
                ' disappears from the panel.
                Gauge.LpName = ""
                Gauge.SP = ""
                Gauge.PV = ""

                If Gauge.Visible = True Then
                    Gauge.Visible = False
                    VisibleChanged = True
                End If

            End If
        Next

        ' Repaints the whole form after all the gauge and icon changes.
        Refresh()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        UpdateForm()
    End Sub

    Private Sub SynLoop1_CtrlClick(ByVal sender As Object) Handles SynLoop1.CtrlClick
        MainForm.CallGaugeScreen(SynLoop1.LpNum)
    End Sub


    Private Sub SynLoop2_CtrlClick(ByVal sender As Object) Handles SynLoop2.CtrlClick
        MainForm.CallGaugeScreen(SynLoop2.LpNum)
    End Sub


    Private Sub SynLoop3_CtrlClick(ByVal sender As Object) Handles SynLoop3.CtrlClick
        MainForm.CallGaugeScreen(SynLoop3.LpNum)
    End Sub


    ''' <summary>
    ''' Each pump icon opens the loop bound to the gauge with the same number, here SynLoop1.
    ''' </summary>
    Private Sub SynPump1_CtrlClick(ByVal Sender As Object) Handles SynPump1.CtrlClick
        MainForm.CallGaugeScreen(SynLoop1.LpNum)
    End Sub


    Private Sub SynPump2_CtrlClick(ByVal Sender As Object) Handles SynPump2.CtrlClick
        MainForm.CallGaugeScreen(SynLoop2.LpNum)
    End Sub


    Private Sub SynPump3_CtrlClick(ByVal Sender As Object) Handles SynPump3.CtrlClick
        MainForm.CallGaugeScreen(SynLoop3.LpNum)
    End Sub


    Private Sub SynLoop10_CtrlClick(ByVal sender As Object) Handles SynLoop10.CtrlClick
        MainForm.CallGaugeScreen(SynLoop10.LpNum)
    End Sub


    Private Sub SynLoop11_CtrlClick(ByVal sender As Object) Handles SynLoop11.CtrlClick
        MainForm.CallGaugeScreen(SynLoop11.LpNum)
    End Sub


    Private Sub SynLoop12_CtrlClick(ByVal sender As Object) Handles SynLoop12.CtrlClick
        MainForm.CallGaugeScreen(SynLoop12.LpNum)
    End Sub


    Private Sub SynLoop13_CtrlClick(ByVal sender As Object) Handles SynLoop13.CtrlClick
        MainForm.CallGaugeScreen(SynLoop13.LpNum)
    End Sub


    Private Sub SynLoop4_CtrlClick(ByVal sender As Object) Handles SynLoop4.CtrlClick
        MainForm.CallGaugeScreen(SynLoop4.LpNum)
    End Sub


    Private Sub SynLoop5_CtrlClick(ByVal sender As Object) Handles SynLoop5.CtrlClick
        MainForm.CallGaugeScreen(SynLoop5.LpNum)
    End Sub


    Private Sub SynLoop6_CtrlClick(ByVal sender As Object) Handles SynLoop6.CtrlClick
        MainForm.CallGaugeScreen(SynLoop6.LpNum)
    End Sub


    Private Sub SynLoop7_CtrlClick(ByVal sender As Object) Handles SynLoop7.CtrlClick
        MainForm.CallGaugeScreen(SynLoop7.LpNum)
    End Sub


    Private Sub SynLoop8_CtrlClick(ByVal sender As Object) Handles SynLoop8.CtrlClick
        MainForm.CallGaugeScreen(SynLoop8.LpNum)
    End Sub


    Private Sub SynLoop9_CtrlClick(ByVal sender As Object) Handles SynLoop9.CtrlClick
        MainForm.CallGaugeScreen(SynLoop9.LpNum)
    End Sub

    ''' <summary>
    ''' The motor picture opens the loop bound to SynLoop9.
    ''' </summary>
    Private Sub picMotor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMotor.Click
        MainForm.CallGaugeScreen(SynLoop9.LpNum)
    End Sub

    Private Sub SynLoop13_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SynLoop13.Load

    End Sub

    ''' <summary>
    ''' SynLoop14 and SynLoop15 react to the standard Click event rather than CtrlClick.
    ''' </summary>
    Private Sub SynLoop14_Click(sender As Object, e As EventArgs) Handles SynLoop14.Click
        MainForm.CallGaugeScreen(SynLoop14.LpNum)
    End Sub

    Private Sub SynLoop15_Click(sender As Object, e As EventArgs) Handles SynLoop15.Click
        MainForm.CallGaugeScreen(SynLoop15.LpNum)
    End Sub
End Class
