Imports B310CTRL

''' <summary>
''' clsB310Loop's channel assignment and control pass, through the controller's control
''' timer on the hardware-module stand-in.
''' </summary>
Public Class LoopTests

    ''' <summary>
    ''' Waits until a control pass has started and ended after the call.
    ''' </summary>
    Private Shared Sub NextPass(ByVal c As clsB310Controller)
        ' Waiting for two counts instead of one means a pass that was already running when lStart
        ' was read cannot end the wait by itself.
        Dim lStart As Long = c.ControlPassCount
        Assert.True(StandIn.WaitFor(Function() c.ControlPassCount >= lStart + 2))
    End Sub

    ''' <summary>
    ''' An active loop with setpoint limits -100..100 in the given mode.
    ''' </summary>
    Private Shared Function Setup(ByVal lp As clsB310Loop, ByVal eType As clsB310Loop.LpType, ByVal eMode As clsB310Loop.ContMode, ByVal fSP As Single) As clsB310Loop
        ' The type, limits, setpoint and mode are all set before Active is turned on last, so the
        ' loop is switched on only once it is fully set up.
        lp.LoopType = eType
        lp.SPHighLimit = 100
        lp.SPLowLimit = -100
        lp.SetPoint = fSP
        lp.ControlMode = eMode
        lp.Active = True
        Return lp
    End Function

    ''' <summary>
    ''' This reads a little-endian 16-bit word. For example, bytes 88 and 2 give 88 + 2 * 256 = 600.
    ''' </summary>
    Private Shared Function Word(ByVal ab() As Byte, ByVal i As Integer) As Integer
        Return ab(i) + ab(i + 1) * 256
    End Function

    <Fact>
    Public Sub TemperatureLoopHeatsInAutoAndWritesZeroWhenOff()
        Using s As New StandIn("unit0=0")
            Dim c As clsB310Controller = s.Bus(0)
            Dim lp As clsB310Loop = c.Loops(0)
            Assert.True(lp.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            Assert.True(lp.AssignOutputDevA(0, 2, clsB310Loop.OutType.OT_SPWM))
            lp.PWMPeriod = 1000
            lp.CalSpanGain = 0.01
            lp.PGain = 50
            lp.NormConst = 10
            ' The RTD count is 196 + 9 * 256 = 2500, and with CalSpanGain 0.01 the loop reads
            ' 25.0.
            s.SetInput(0, 0, 196, 9) ' RTD count 2500: 25.0
            Assert.True(StandIn.WaitFor(Function() c(0).RTDCount = 2500))
            Setup(lp, clsB310Loop.LpType.LT_TEMP, clsB310Loop.ContMode.CM_AUTO, 37)
            NextPass(c)
            Assert.Equal(25.0F, lp.CurrValue, 3)
            ' 12 below the setpoint, NormConst 10 and PGain 50 give 60%: width 600 of 1000.
            Assert.Equal(60.0F, lp.OutPercent, 3)
            Assert.True(StandIn.WaitFor(Function() s.ReadOutputs(0, 0) IsNot Nothing AndAlso Word(s.ReadOutputs(0, 0), 6) = 600))
            ' Switching to CM_OFF takes the loop's drive away: the next pass sends a width of 0 to
            ' the same channel.
            lp.ControlMode = clsB310Loop.ContMode.CM_OFF
            NextPass(c)
            Assert.True(StandIn.WaitFor(Function() Word(s.ReadOutputs(0, 0), 6) = 0))
        End Using
    End Sub

    <Fact>
    Public Sub TakenChannelIsRefusedAndFreedChannelTaken()
        Using s As New StandIn("unit0=0")
            Dim c As clsB310Controller = s.Bus(0)
            Dim l0 As clsB310Loop = c.Loops(0)
            Dim l1 As clsB310Loop = c.Loops(1)
            Assert.True(l0.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            ' Channel 0 is already held by loop 0, so the assignment is refused, and InputModule
            ' stays at -1 to show that loop 1 has no input.
            Assert.False(l1.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            Assert.Equal(-1, l1.InputModule)
            ' Channel 1 is the tach: the wrong type is refused and the channel handed back.
            Assert.False(l1.AssignInputDev(0, 1, clsB310Loop.InType.IT_RTD))
            ' Loop 1's refused RTD attempt on channel 1 did not keep the channel, because loop 2
            ' can still take it with the matching tach type.
            Assert.True(c.Loops(2).AssignInputDev(0, 1, clsB310Loop.InType.IT_TACH))
            ' Channel 9 is the controller's alarm output.
            Assert.False(l0.AssignOutputDevA(0, 9, clsB310Loop.OutType.OT_SPWM))
            Assert.True(l0.AssignOutputDevA(0, 2, clsB310Loop.OutType.OT_SPWM))
            ' Outputs A and B share one claim per channel, so loop 1's B output cannot take
            ' channel 2 while loop 0's A output holds it.
            Assert.False(l1.AssignOutputDevB(0, 2, clsB310Loop.OutType.OT_SPWM))
            l0.ReleaseOutputDevA()
            Assert.Equal(clsB310Loop.OutType.OT_NONE, l0.OutputTypeA)
            Assert.True(l1.AssignOutputDevB(0, 2, clsB310Loop.OutType.OT_SPWM))
            Assert.Equal(0, l1.OutputModuleB)
            Assert.Equal(2, l1.OutputBDevice)
            ' Assigning another channel frees the one held before.
            Assert.True(l1.AssignOutputDevB(0, 3, clsB310Loop.OutType.OT_SPWM))
            ' Loop 1 has just freed channel 2, so it is open to any output slot of another loop,
            ' here loop 0's aux output.
            Assert.True(l0.AssignAuxOutDev(0, 2, clsB310Loop.OutType.OT_SPWM))
            l0.ReleaseInputDevice()
            ' Releasing loop 0's input frees channel 0, so loop 1 now gets the RTD it was refused
            ' at the start of the test.
            Assert.True(l1.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            Assert.Equal(clsB310Loop.InType.IT_RTD, l1.InputType)
        End Using
    End Sub

    <Fact>
    Public Sub ZeroAndSpanMakeCurrValueReadTheStandards()
        Using s As New StandIn("unit0=0")
            Dim c As clsB310Controller = s.Bus(0)
            Dim lp As clsB310Loop = c.Loops(0)
            Assert.True(lp.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            lp.EnableCalibration = True
            Setup(lp, clsB310Loop.LpType.LT_TEMP, clsB310Loop.ContMode.CM_OFF, 0)
            ' 232 + 3 * 256 = 1000. The test waits for RawInput to show this value before SetZero,
            ' so the zero standard is paired with this raw count.
            s.SetInput(0, 0, 232, 3) ' 1000
            Assert.True(StandIn.WaitFor(Function() lp.RawInput = 1000))
            lp.SetZero(10)
            ' 184 + 11 * 256 = 3000. Together with the zero point this gives a slope of (50 - 10)
            ' / (3000 - 1000) = 0.02 per count.
            s.SetInput(0, 0, 184, 11) ' 3000
            Assert.True(StandIn.WaitFor(Function() lp.RawInput = 3000))
            lp.SetSpan(50)
            ' CurrValue is recalculated on a control pass, so one pass is needed after SetSpan
            ' before the calibrated value can be checked.
            NextPass(c)
            Assert.Equal(50.0F, lp.CurrValue, 3)
            s.SetInput(0, 0, 232, 3)
            Assert.True(StandIn.WaitFor(Function() lp.RawInput = 1000))
            NextPass(c)
            ' Going back to the raw zero count reads the zero standard: 10 + (1000 - 1000) * 0.02
            ' = 10.
            Assert.Equal(10.0F, lp.CurrValue, 3)
        End Using
    End Sub

    ''' <summary>
    ''' Loops without an input read 0, so the error is the setpoint.
    ''' </summary>
    <Fact>
    Public Sub PidTermsDeadBandAndLimits()
        Using s As New StandIn("unit0=0")
            Dim c As clsB310Controller = s.Bus(0)
            Dim aLp(5) As clsB310Loop
            Dim afSP() As Single = {5, 5, 50, 1, -5, -5}
            For i As Integer = 0 To 5
                aLp(i) = c.Loops(i)
                aLp(i).PGain = 100
                aLp(i).NormConst = 10
            Next
            ' Loop 1's error of 5 equals its dead band of 5, and the output stays at 0, so an
            ' error right at the band's edge still counts as inside it.
            aLp(1).DeadBand = 5
            aLp(2).IGain = 10
            aLp(3).PGain = 10
            ' Loop 3 has a setpoint of 1, so its P term is 10 * 1 / 10 = 1%. Any output above that
            ' has to come from the integral.
            aLp(3).IGain = 10
            ' Loop 4's two-channel action lets a negative error drive the output below 0: 100 * -5
            ' / 10 = -50. Loop 5 has the same error with the default action and stays at 0.
            aLp(4).OutputAction = clsB310Loop.Action.AC_2CH_DIRECT
            For i As Integer = 0 To 5
                Setup(aLp(i), clsB310Loop.LpType.LT_TEMP, clsB310Loop.ContMode.CM_AUTO, afSP(i))
            Next
            NextPass(c)
            Assert.Equal(50.0F, aLp(0).OutPercent, 3)  ' PGain * error / NormConst
            Assert.Equal(0.0F, aLp(1).OutPercent, 3)   ' error within the dead band
            ' Loop 2's P term is 100 * 50 / 10 = 500%, so the output is clamped at 100.
            Assert.Equal(100.0F, aLp(2).OutPercent, 3) ' clamped at 100
            Assert.Equal(0.0F, aLp(2).Integral, 3)     ' held outside the proportional band
            Assert.Equal(-50.0F, aLp(4).OutPercent, 3) ' two-channel actions go down to -100
            Assert.Equal(0.0F, aLp(5).OutPercent, 3)   ' direct action stops at 0
            ' IGain 10 on a normalized error of 0.1 adds 1 a second.
            Dim fIntegral As Single = aLp(3).Integral
            Assert.True(fIntegral >= 1)
            NextPass(c)
            Assert.True(aLp(3).Integral > fIntegral)
            ' The P term of 1 plus an integral above 1 pushes loop 3's output past 2.
            Assert.True(aLp(3).OutPercent > 2)
        End Using
    End Sub

    <Fact>
    Public Sub FilterFollowsStepsBeyondItsBandAndAnalogScales()
        Using s As New StandIn("unit0=0,5")
            Dim c As clsB310Controller = s.Bus(0)
            Dim lp As clsB310Loop = c.Loops(0)
            Dim la As clsB310Loop = c.Loops(1)
            Assert.True(lp.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
            lp.CalSpanGain = 0.01
            lp.FilterBand = 5
            lp.FilterGain = 0.5
            Assert.True(la.AssignInputDev(5, 0, clsB310Loop.InType.IT_ANALOG))
            la.CalSpanGain = 0.001
            la.InputOffset = 500
            la.ZeroStandard = 1
            la.OnModeScale = 2
            ' The bytes give 196 + 9 * 256 = 2500 for the RTD and 220 + 5 * 256 = 1500 for analog
            ' input 0 of module 5.
            s.SetInput(0, 0, 196, 9)  ' 2500
            s.SetInput(0, 5, 220, 5)  ' 1500
            Assert.True(StandIn.WaitFor(Function() c(0).RTDCount = 2500 And c(5).AnalogIn(0) = 1500))
            Setup(lp, clsB310Loop.LpType.LT_TEMP, clsB310Loop.ContMode.CM_OFF, 0)
            Setup(la, clsB310Loop.LpType.LT_ANALOG, clsB310Loop.ContMode.CM_OFF, 0)
            NextPass(c)
            Assert.Equal(25.0F, lp.CurrValue, 3)
            ' (1500 - 500) * 0.001 * full scale 2 + 1
            Assert.Equal(3.0F, la.CurrValue, 3)
            ' 140 + 10 * 256 = 2700 reads 27.0. That is a step of 2.0 from 25.0, inside FilterBand
            ' 5, so with FilterGain 0.5 the value moves to about 25 + 0.5 * 2 = 26.
            s.SetInput(0, 0, 140, 10) ' 2700: within the band, moves part way
            Assert.True(StandIn.WaitFor(Function() c(0).RTDCount = 2700))
            NextPass(c)
            Assert.InRange(lp.CurrValue, 25.9F, 26.9F)
            ' 136 + 19 * 256 = 5000 reads 50.0. That step of 25 is beyond the band of 5, so the
            ' filter is bypassed.
            s.SetInput(0, 0, 136, 19) ' 5000: beyond the band, followed at once
            Assert.True(StandIn.WaitFor(Function() c(0).RTDCount = 5000))
            NextPass(c)
            Assert.Equal(50.0F, lp.CurrValue, 3)
        End Using
    End Sub

    <Fact>
    Public Sub OutputTypesModesAndGasDuty()
        Using s As New StandIn("unit0=0,3,5,8")
            Dim c As clsB310Controller = s.Bus(0)
            Dim l(6) As clsB310Loop
            For i As Integer = 0 To 6
                l(i) = c.Loops(i)
            Next
            ' With FPWM the manual 25% is a 10-bit value: 0.25 * 1023 = 255.75, which rounds to
            ' 256 at byte 0.
            Assert.True(l(0).AssignOutputDevA(0, 0, clsB310Loop.OutType.OT_FPWM))
            Assert.True(l(0).AssignAuxOutDev(0, 3, clsB310Loop.OutType.OT_SPWM))
            ' The aux output uses the reverse action, so the same 25% goes out as 100 - 25 = 75%.
            l(0).AuxOutAction = clsB310Loop.Action.AC_REVERSE
            l(0).PWMPeriod = 1000
            Assert.True(l(1).AssignOutputDevA(5, 4, clsB310Loop.OutType.OT_ANALOG_V))
            Assert.True(l(2).AssignOutputDevA(5, 0, clsB310Loop.OutType.OT_ANALOG_I))
            Assert.True(l(3).AssignOutputDevA(5, 1, clsB310Loop.OutType.OT_ANALOG_I))
            ' Without this flag the 4-20 mA scaling applies, as on loop 2: 4 + 0.25 * 16 = 8 mA,
            ' and 8 / 20 * 4096 = 1638. With it, 25% of 4096 gives 1024.
            l(3).mAmp0To20 = True
            Assert.True(l(4).AssignOutputDevA(8, 0, clsB310Loop.OutType.OT_DTMFC))
            l(4).OnModeScale = 2
            Assert.True(l(5).AssignOutputDevA(3, 1, clsB310Loop.OutType.OT_SPWM))
            For i As Integer = 0 To 3
                Setup(l(i), clsB310Loop.LpType.LT_TEMP, clsB310Loop.ContMode.CM_MANUAL, 25)
            Next
            ' The analog outputs take two bytes per channel, so channels 0, 1 and 4 of module 5
            ' are read at bytes 0, 2 and 8.
            Setup(l(4), clsB310Loop.LpType.LT_ANALOG, clsB310Loop.ContMode.CM_ON, 1)
            Setup(l(5), clsB310Loop.LpType.LT_GAS, clsB310Loop.ContMode.CM_MANUAL, 40)
            Setup(l(6), clsB310Loop.LpType.LT_PH, clsB310Loop.ContMode.CM_MANUAL, -40)
            NextPass(c)
            Assert.Equal(256, Word(c(0).Outputs, 0))          ' FPWM 25% of 1023
            Assert.Equal(75.0F, c(0).GetSPWMOutPct(3), 3)     ' aux, reverse
            Assert.Equal(1024, Word(c(5).Outputs, 8))         ' 0-10 V
            Assert.Equal(1638, Word(c(5).Outputs, 0))         ' 4-20 mA
            Assert.Equal(1024, Word(c(5).Outputs, 2))         ' 0-20 mA
            ' On mode: setpoint 1 of full scale 2 is 50%, sent to the TMFC as flow 1.0.
            Assert.Equal(50.0F, l(4).OutPercent, 3)
            ' The TMFC holds its Single most significant byte first, so a copy of the outputs is
            ' reversed before BitConverter reads it.
            Dim ab() As Byte = CType(c(8).Outputs.Clone(), Byte())
            Array.Reverse(ab)
            Assert.Equal(1.0F, BitConverter.ToSingle(ab, 0), 3)
            ' The N2 gas loop's duty goes out on module 3 channel 1 with the gas mix period.
            Assert.Equal(40.0F, c(3).GetSPWMOutPct(1), 3)
            ' Loop 6 has no output assigned, yet its manual -40 shows up in the controller's
            ' pHOut, so negative pH outputs are kept.
            Assert.Equal(-40.0F, c.pHOut, 3)
        End Using
    End Sub

End Class
