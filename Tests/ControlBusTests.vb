Imports B310CTRL

''' <summary>
''' The jobs of clsB310ControlBus on the hardware-module stand-in.
''' </summary>
Public Class ControlBusTests

    ''' <summary>
    ''' Count bytes of ab from iStart as "b,b,...", or "" when ab is too short or Nothing.
    ''' </summary>
    Private Shared Function Bytes(ByVal ab() As Byte, ByVal iStart As Integer, ByVal iCount As Integer) As String
        If ab Is Nothing OrElse ab.Length < iStart + iCount Then Return ""
        Return String.Join(",", New ArraySegment(Of Byte)(ab, iStart, iCount))
    End Function

    ''' <summary>
    ''' A Single as a TMFC carries it, most significant byte first.
    ''' </summary>
    Private Shared Function TMFCBytes(ByVal fValue As Single) As Byte()
        Dim ab() As Byte = BitConverter.GetBytes(fValue)
        Array.Reverse(ab)
        Return ab
    End Function

    <Fact>
    Public Sub ControllerAndAnsweringModulesGoActive()
        ' The firmware revision reads the same where the decimal separator is a comma.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Using s As New StandIn("unit0=0,1,3,8;fw.0.3=1.6;unit8=1,3;fw.8.3=1.2", False)
                ' Found by the info scan at the start, long before the 60th tick (15 s).
                Assert.True(StandIn.WaitFor(Function() s.Bus(0)(8).Active, 10000))
                Assert.True(StandIn.WaitFor(Function() s.Bus.NewHardware(1).Active And s.Bus.NewHardware(3).Active))
                Assert.True(s.Bus(0)(0).Active And s.Bus(0)(1).Active And s.Bus(0)(3).Active)
                Assert.False(s.Bus(0)(2).Active)
                Assert.False(s.Bus(1).Active)
                ' The info a module sent: the gas mix firmware above 1.5 adds its four outputs.
                Assert.Equal(1.6F, s.Bus(0)(3).FWRev)
                Assert.Equal(31, UBound(s.Bus(0)(3).Outputs))
                Assert.Equal(1.2F, s.Bus.NewHardware(3).FWRev)
                Assert.Equal(15, UBound(s.Bus.NewHardware(3).Outputs))
            End Using
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ControlIntervalRunsNoPassOnAnInactiveController()
        Using s As New StandIn("unit0=0")
            ' Unit 1 does not answer; the new-hardware slot has no control timer or Modbus slave.
            s.Bus(1).ControlTimerInterval = 100
            s.Bus.NewHardware.ControlTimerInterval = 100
            Assert.Equal(0, s.Bus.NewHardware.ModbusAddress)
            Threading.Thread.Sleep(1000)
            Assert.Equal(0L, s.Bus(1).ControlPassCount)
        End Using
    End Sub

    <Fact>
    Public Sub InputsShowInModules()
        Using s As New StandIn("unit0=0,8")
            s.SetInput(0, 0, 52, 18)
            s.SetInput(0, 8, TMFCBytes(12.5F))
            Assert.True(StandIn.WaitFor(Function() s.Bus(0)(0).RTDCount = 4660))
            Assert.True(StandIn.WaitFor(Function() s.Bus(0)(8).DigTMFCIn = 12.5F))
        End Using
    End Sub

    <Fact>
    Public Sub OutputsReachTheModules()
        Using s As New StandIn("unit0=0,8")
            s.Bus(0)(0).SetSPWM(5, 1000, 250)
            s.Bus(0)(8).SetDigTMFCOut(2.5F)
            Assert.True(StandIn.WaitFor(Function() Bytes(s.ReadOutputs(0, 0), 16, 4) = "232,3,250,0"))
            Assert.True(StandIn.WaitFor(Function() Bytes(s.ReadOutputs(0, 8), 0, 4) = String.Join(",", TMFCBytes(2.5F))))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigBlockWrittenIsReadBack()
        Using s As New StandIn("unit0=0")
            Dim abData(63) As Byte
            For i As Integer = 0 To 63
                abData(i) = CByte(i * 3 + 1)
            Next
            ' No unit 1 answers: the write and the read report the failure, and the next
            ' calls to unit 0 are not spoilt by it.
            Assert.False(s.Bus(1).WriteConfigBlock(5, abData))
            Assert.True(s.Bus(0).WriteConfigBlock(5, abData))
            Assert.Null(s.Bus(1).ReadConfigBlock(5))
            Assert.Equal(abData, s.Bus(0).ReadConfigBlock(5))
        End Using
    End Sub

    <Fact>
    Public Sub RenumberMovesUnitHardware()
        Using s As New StandIn("unit0=0,1,8")
            Assert.True(StandIn.WaitFor(Function() s.Bus(0)(8).Active))
            s.Bus.ChangeUnitID(0, 1)
            Assert.True(StandIn.WaitFor(Function() s.Bus(1).Active And s.Bus(1)(1).Active And s.Bus(1)(8).Active))
            Assert.True(StandIn.WaitFor(Function() Not s.Bus(0).Active))
        End Using
    End Sub

    <Fact>
    Public Sub ModuleThatStopsAnsweringGoesInactive()
        Using s As New StandIn("unit0=0,1")
            Assert.True(StandIn.WaitFor(Function() s.Bus(0)(1).Active))
            ' A module goes inactive on its fourth failure in a row; any but the base power module
            ' leaves its controller active.
            s.SetSetting("mute.0.1", "1")
            Assert.True(StandIn.WaitFor(Function() Not s.Bus(0)(1).Active))
            Assert.Equal(4, s.Bus(0)(1).RetryCount)
            Assert.True(s.Bus(0).Active)
            ' The base power module takes its controller with it.
            s.SetSetting("mute.0.0", "1")
            Assert.True(StandIn.WaitFor(Function() Not s.Bus(0).Active))
            Assert.False(s.Bus(0)(0).Active)
            Assert.Equal(4, s.Bus(0)(0).RetryCount)
        End Using
    End Sub

    <Fact>
    Public Sub AudibleAlarmDrivesModule0Channel9()
        Using s As New StandIn("unit0=0")
            s.Bus(0).AudibleAlarm = True
            Assert.True(StandIn.WaitFor(Function() Bytes(s.ReadOutputs(0, 0), 32, 4) = "208,7,244,1"))
            s.Bus(0).AudibleAlarm = False
            Assert.True(StandIn.WaitFor(Function() Bytes(s.ReadOutputs(0, 0), 32, 4) = "208,7,0,0"))
        End Using
    End Sub

    <Fact>
    Public Sub BusPollsAgainAfterBaudrateReopensPort()
        Using s As New StandIn("unit0=0")
            s.Bus.Baudrate = 19200
            Dim liCount As Integer = s.Bus.GoodGetInpCount
            Assert.True(StandIn.WaitFor(Function() s.Bus.GoodGetInpCount > liCount + 2))
        End Using
    End Sub

End Class
