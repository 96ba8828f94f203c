Imports System.IO
Imports System.Configuration
Imports System.Reflection
Imports DORVONIA

''' <summary>
''' DORVONIA's synoptic screen on unit 0 as the program's start sets it up
''' (QUAVOVEXController.SetupUnit from the unit's settings, on a bus to the hardware stand-in).
''' </summary>
Public Class SynopticTests

    ''' <summary>
    ''' The test unit: Temp (RTD input, auto above its value), Agit and Pump1 in manual with an
    ''' output, N2 a gas loop on device 1 in manual, Pump2 off, OvlAir; no Volume loop.
    ''' </summary>
    Private Const BoardIni As String =
        "[Control]|NumTMFCs=1|GasMixMode=1|SCADAMode=Off|" &
        "[Loop0]|Name=Temp|Type=0|DecimalPlaces=1|InputModule=0|InputDevice=0|InputType=1|SetpointHighLimit=60|Setpoint=38|PGain=10|NormConst=1|ControlMode=1|" &
        "[Loop1]|Name=Agit|Type=1|DecimalPlaces=0|SetpointHighLimit=100|Setpoint=40|ControlMode=2|" &
        "[Loop2]|Name=N2|Type=5|DecimalPlaces=2|OutputModuleA=3|OutputADevice=1|OutputTypeA=2|SetpointHighLimit=100|Setpoint=10|ControlMode=2|" &
        "[Loop3]|Name=Pump1|Type=10|SetpointHighLimit=100|Setpoint=30|ControlMode=2|" &
        "[Loop4]|Name=Pump2|Type=10|ControlMode=0|" &
        "[Loop5]|Name=OvlAir|Type=13|ControlMode=0"

    ''' <summary>
    ''' Writes the test unit's board.ini and calibration.ini under a temp working folder and runs
    ''' the start's SetupUnit there on controller 0.
    ''' </summary>
    Private Shared Sub SetupTestUnit(ByVal s As StandIn)
        Dim sOld As String = Environment.CurrentDirectory
        Dim sTemp As String = Path.Combine(Path.GetTempPath(), "synoptic-" & Guid.NewGuid().ToString("N"))
        Dim sUnit As String = Path.Combine(Path.Combine(sTemp, If(ConfigurationManager.AppSettings("SettingsFolder"), "Settings")), "Unit0")
        Directory.CreateDirectory(sUnit)
        File.WriteAllText(Path.Combine(sUnit, "board.ini"), BoardIni.Replace("|", vbLf))
        File.WriteAllText(Path.Combine(sUnit, "calibration.ini"), "[Temp]" & vbLf & "CalSpanGain=0.01")
        Try
            Environment.CurrentDirectory = sTemp
            QUAVOVEXController.SetupUnit(s.Bus(0))
        Finally
            Environment.CurrentDirectory = sOld
            Directory.Delete(sTemp, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the synoptic and activates it: no window manager runs under the tests' Xvfb, so
    ''' Activated is raised as Windows raises it on Show.
    ''' </summary>
    Private Shared Function OpenSynoptic() As frmCGSynoptic
        Dim frm As New frmCGSynoptic
        frm.Show()
        GetType(Form).GetMethod("OnActivated", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frm, New Object() {EventArgs.Empty})
        Return frm
    End Function

    Private Shared Sub CloseSynoptic(ByVal frm As frmCGSynoptic)
        Dim oMain As Form = frm.Owner
        frm.Dispose()
        If oMain IsNot Nothing Then oMain.Dispose()
    End Sub

    Private Shared Function Gauge(ByVal frm As Form, ByVal sName As String) As SynLoop
        Return CType(frm.Controls(sName), SynLoop)
    End Function

    <Fact>
    Public Sub GaugesMatchLoopsByTagHideTheRestAndSwitchForTMFCs()
        Using s As New StandIn("unit0=0;in.0.0=116,14")
            SetupTestUnit(s)
            Dim frm As frmCGSynoptic = OpenSynoptic()
            Try
                ' Tag "Temp" is the prefix of loop 0's name: name, setpoint with 1 decimal, mode.
                Assert.Equal(0, Gauge(frm, "SynLoop8").LpNum)
                Assert.Equal("Temp", Gauge(frm, "SynLoop8").LpName)
                Assert.Equal("38.0", Gauge(frm, "SynLoop8").SP)
                Assert.Equal(1, Gauge(frm, "SynLoop8").Mode)
                Assert.True(Gauge(frm, "SynLoop8").Visible)
                Assert.Equal(3, Gauge(frm, "SynLoop1").LpNum)
                Assert.True(Gauge(frm, "SynLoop1").Visible)
                ' The OvlMix gauge shows loop OvlAir under its own name.
                Assert.Equal(5, Gauge(frm, "SynLoop15").LpNum)
                Assert.Equal("OvlMix", Gauge(frm, "SynLoop15").LpName)
                ' The N2 gas loop on device 1 shows mode 0 in gas-mix mode 1, though in manual.
                Assert.Equal(2, Gauge(frm, "SynLoop6").LpNum)
                Assert.Equal(0, Gauge(frm, "SynLoop6").Mode)
                ' No loop named Volume...: the gauge is cleared and hidden.
                Assert.Equal(-1, Gauge(frm, "SynLoop12").LpNum)
                Assert.Equal("", Gauge(frm, "SynLoop12").LpName)
                Assert.False(Gauge(frm, "SynLoop12").Visible)
                Assert.Same(CType(frm.Controls("picBk1"), PictureBox).Image, frm.BackgroundImage)

                ' More than one TMFC: the second background and the Flo tags, matched loops kept.
                UnitIni(0).NumTMFCs = 2
                frm.UpdateForm()
                Assert.Same(CType(frm.Controls("picBk2"), PictureBox).Image, frm.BackgroundImage)
                Assert.Equal("AirFlo", Gauge(frm, "SynLoop4").Tag)
                Assert.Equal("CO2Flo", Gauge(frm, "SynLoop7").Tag)
                Assert.Equal(2, Gauge(frm, "SynLoop6").LpNum)
            Finally
                CloseSynoptic(frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GaugesFollowTheLoopsAndAClickOpensTheLoop()
        Using s As New StandIn("unit0=0;in.0.0=116,14")
            SetupTestUnit(s)
            Dim frm As frmCGSynoptic = OpenSynoptic()
            Try
                ' RTD count 3750 is 37.5: the form's 2 s timer brings it and the outputs in.
                s.SetInput(0, 0, 166, 14)
                Assert.True(StandIn.WaitFor(Function()
                                                Application.DoEvents()
                                                Return Gauge(frm, "SynLoop8").PV = "37.5" And CType(frm.Controls("SynPump1"), SynPump).Mode = 1
                                            End Function))
                Assert.Equal(1, CType(frm.Controls("SynHeater1"), SynHeater).Mode)
                Assert.Same(CType(frm.Controls("picMtrOn"), PictureBox).Image, CType(frm.Controls("picMotor"), PictureBox).Image)
                Assert.Equal(0, CType(frm.Controls("SynPump2"), SynPump).Mode)

                ' A click on the Temp gauge opens loop 0 on the main window.
                GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Gauge(frm, "SynLoop8"), New Object() {EventArgs.Empty})
                Assert.StartsWith("Temp    PV 37.5    SP 38.0", frm.Owner.Controls("lblGauge").Text)
            Finally
                CloseSynoptic(frm)
            End Try
        End Using
    End Sub

End Class
