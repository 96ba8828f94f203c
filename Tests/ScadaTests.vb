Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Configuration
Imports B310CTRL

''' <summary>
''' The SCADA link (Modbus RTU slave) over socket and serial, and the writes it keeps in
''' the unit's board.ini / calibration.ini (SettingsFolder of Tests.dll.config).
''' </summary>
Public Class ScadaTests

    ''' <summary>
    ''' The frame with its Modbus CRC16 appended (low byte first).
    ''' </summary>
    Private Shared Function Frame(ByVal ParamArray ab() As Byte) As Byte()
        Dim iCrc As Integer = &HFFFF
        For Each b As Byte In ab
            iCrc = iCrc Xor b
            For i As Integer = 1 To 8
                If (iCrc And 1) <> 0 Then iCrc = (iCrc >> 1) Xor &HA001 Else iCrc = iCrc >> 1
            Next
        Next
        Dim abOut(ab.Length + 1) As Byte
        ab.CopyTo(abOut, 0)
        abOut(ab.Length) = CByte(iCrc And &HFF)
        abOut(ab.Length + 1) = CByte(iCrc >> 8)
        Return abOut
    End Function

    ''' <summary>
    ''' Sends a frame and returns the reply, or Nothing when none came within iWaitMs.
    ''' </summary>
    Private Shared Function Exchange(ByVal oSock As Socket, ByVal abFrame() As Byte, Optional ByVal iWaitMs As Integer = 3000) As Byte()
        ' A reply that came too late for the frame before is dropped first.
        If oSock.Available > 0 Then oSock.Receive(New Byte(oSock.Available - 1) {})
        oSock.Send(abFrame)
        If Not oSock.Poll(iWaitMs * 1000, SelectMode.SelectRead) Then Return Nothing
        Threading.Thread.Sleep(150)
        Dim abReply(oSock.Available - 1) As Byte
        oSock.Receive(abReply)
        Return abReply
    End Function

    Private Shared Function Hi(ByVal i As Integer) As Byte
        Return CByte(i \ 256)
    End Function

    Private Shared Function Lo(ByVal i As Integer) As Byte
        Return CByte(i Mod 256)
    End Function

    ''' <summary>
    ''' Register pairs as the map keeps a Single: high word first, each word high byte first.
    ''' </summary>
    Private Shared Function FloatBytes(ByVal f As Single) As Byte()
        Dim ab() As Byte = BitConverter.GetBytes(f)
        Return New Byte() {ab(3), ab(2), ab(1), ab(0)}
    End Function

    Private Shared Function ReplyFloat(ByVal abReply() As Byte, ByVal iReg As Integer) As Single
        Return BitConverter.ToSingle(New Byte() {abReply(6 + iReg * 2), abReply(5 + iReg * 2), abReply(4 + iReg * 2), abReply(3 + iReg * 2)}, 0)
    End Function

    Private Shared Function ReplyText(ByVal abReply() As Byte) As String
        Dim s As String = ""
        For i As Integer = 0 To abReply(2) \ 2 - 1
            s &= ChrW(abReply(4 + i * 2))
        Next
        Return s
    End Function

    ''' <summary>
    ''' "Section|Key" of each Key=Value line; a key twice in a section is counted "Section|Key|2".
    ''' </summary>
    Private Shared Function ReadIni(ByVal sFile As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sSection As String = ""
        For Each sLine As String In File.ReadAllLines(sFile)
            If sLine.StartsWith("[") Then
                sSection = sLine.Trim("["c, "]"c)
            ElseIf sLine.Contains("=") Then
                Dim sKey As String = sSection & "|" & sLine.Substring(0, sLine.IndexOf("="))
                If d.ContainsKey(sKey) Then d(sKey & "|2") = ""
                d(sKey) = sLine.Substring(sLine.IndexOf("=") + 1)
            End If
        Next
        Return d
    End Function

    ''' <summary>
    ''' A master on the link reads loop 0 (value, setpoint, output, name, mode) and writes its
    ''' setpoint, mode and gain, a gas loop's mode (all gas loops follow), a mix loop's mode (the mix
    ''' loops of its gas follow) and an agitation loop's cascade linearity; the writes land in
    ''' board.ini / calibration.ini around the lines already there. Controller 3 answers at its own
    ''' address. Frames for another address or with a bad CRC get no reply, function 4 gets 0x84.
    ''' A socket listener on a port in use logs its failure once and stops.
    ''' </summary>
    <Theory>
    <InlineData("Socket")>
    <InlineData("Serial")>
    Public Sub MasterReadsAndWritesLoops(ByVal sConnection As String)
        Dim sUnit As String = Path.Combine(ConfigurationManager.AppSettings("SettingsFolder"), "Unit0")
        Dim sBoard As String = Path.Combine(sUnit, "board.ini")
        Dim oListener As TcpListener = Nothing
        Dim oSock As Socket = Nothing
        If Directory.Exists(sUnit) Then Directory.Delete(sUnit, True)
        Directory.CreateDirectory(sUnit)
        File.WriteAllLines(sBoard, New String() {"[Control]", "CommPort=1", "", "[Loop0]", "Name=Temp", "ControlMode=2", "", "[Loop5]", "Name=Spare"})
        Try
            Using s As New StandIn("unit0=0,5,7,8,9;in.0.0=52,18")
                Dim oCtrl As clsB310Controller = s.Bus(0)
                With oCtrl.Loops(0)
                    .LpName = "Temp"
                    .LoopType = clsB310Loop.LpType.LT_TEMP
                    .CalSpanGain = 0.01F
                    .SPHighLimit = 100
                    .SetPoint = 37.5F
                    .ControlMode = clsB310Loop.ContMode.CM_MANUAL
                    Assert.True(.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
                    .Active = True
                End With
                oCtrl.Loops(1).LoopType = clsB310Loop.LpType.LT_GAS
                oCtrl.Loops(2).LoopType = clsB310Loop.LpType.LT_GAS
                oCtrl.Loops(3).LoopType = clsB310Loop.LpType.LT_AGIT
                ' Mix loops (analog inputs 4 and 5 in gas mix mode 5 with two TMFCs): 4 and 6 air, 5 oxygen.
                oCtrl.GasMixMode = 5
                For Each aiLoop As Integer() In New Integer()() {New Integer() {4, 5, 4}, New Integer() {5, 5, 5}, New Integer() {6, 7, 4}}
                    oCtrl.Loops(aiLoop(0)).LoopType = clsB310Loop.LpType.LT_ANALOG
                    Assert.True(oCtrl.Loops(aiLoop(0)).AssignInputDev(aiLoop(1), aiLoop(2), clsB310Loop.InType.IT_ANALOG))
                Next
                Assert.True(StandIn.WaitFor(Function() oCtrl.GetNumTMFCs() = 2))
                Assert.True(StandIn.WaitFor(Function() Math.Abs(oCtrl.Loops(0).CurrValue - 46.6F) < 0.01 And oCtrl.Loops(0).OutPercent = 37.5F))

                Dim oPort As clsSCADAPort = oCtrl.SCADAPortObj
                oPort.SCADAMode = "Modbus"
                oCtrl.ModbusAddress = 7
                s.Bus(3).ModbusAddress = 9
                If sConnection = "Socket" Then
                    Dim sLog As String = Path.GetTempFileName()
                    Dim oLog As New clsQUAVOVEXEventLogger(sLog, "")
                    oListener = New TcpListener(Dns.GetHostByName(Dns.GetHostName()).AddressList(0), 0)
                    oListener.Start()
                    oPort.SCADATCPPort = CType(oListener.LocalEndpoint, IPEndPoint).Port
                    oPort.SCADAConnection = "Socket"
                    Threading.Thread.Sleep(1000)
                    Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(File.ReadAllText(sLog), "ERROR: ").Count)
                    File.Delete(sLog)
                    oListener.Stop()
                    oListener = Nothing
                    oPort.SCADAConnection = "Socket"
                    ' TCPSCADAComm listens on the host name's first address (Mono: the first interface's).
                    Assert.True(StandIn.WaitFor(Function()
                                                    Try
                                                        oSock = New TcpClient(Dns.GetHostByName(Dns.GetHostName()).AddressList(0).ToString(), oPort.SCADATCPPort).Client
                                                    Catch ex As SocketException
                                                    End Try
                                                    Return oSock IsNot Nothing
                                                End Function))
                Else
                    ' COMn leads to 127.0.0.1:(B310_COM_TCP_BASE + n); the master listens there first.
                    Dim iBase As Integer = CInt(Environment.GetEnvironmentVariable("B310_COM_TCP_BASE"))
                    For n As Integer = 2 To 98
                        Try
                            oListener = New TcpListener(IPAddress.Loopback, iBase + n)
                            oListener.Start()
                            oPort.SCADACommPort = n
                            Exit For
                        Catch ex As SocketException
                            oListener = Nothing
                        End Try
                    Next
                    oPort.SCADAConnection = "Serial"
                    oSock = oListener.AcceptSocket()
                    ' The link's thread counts its passes once slot 0 has a controller: it is past its purge.
                    Assert.True(StandIn.WaitFor(Function() oCtrl.ModThreadCount > 1))
                End If

                ' Function 3: value, setpoint, output pairs of loop 0 (0, 64, 128), name and mode.
                Dim abReply() As Byte = Exchange(oSock, Frame(7, 3, 0, 0, 0, 2))
                Assert.Equal(Frame(7, 3, 4, abReply(3), abReply(4), abReply(5), abReply(6)), abReply)
                Assert.Equal(oCtrl.Loops(0).CurrValue, ReplyFloat(abReply, 0))
                Assert.Equal(37.5F, ReplyFloat(Exchange(oSock, Frame(7, 3, 0, 64, 0, 2)), 0))
                Assert.Equal(37.5F, ReplyFloat(Exchange(oSock, Frame(7, 3, 0, 128, 0, 2)), 0))
                Assert.Equal("Temp            ", ReplyText(Exchange(oSock, Frame(7, 3, Hi(740), Lo(740), 0, 16))))
                Assert.Equal("Manual  ", ReplyText(Exchange(oSock, Frame(7, 3, Hi(1268), Lo(1268), 0, 8))))

                ' Function 16: setpoint pair; function 6: control mode (1536 + 5) and the PGain pair (2826).
                Dim abSP() As Byte = FloatBytes(42.25F)
                Assert.Equal(Frame(7, 16, 0, 64, 0, 2), Exchange(oSock, Frame(7, 16, 0, 64, 0, 2, 4, abSP(0), abSP(1), abSP(2), abSP(3))))
                Assert.Equal(42.25F, oCtrl.Loops(0).SetPoint)
                Assert.Equal(Frame(7, 6, Hi(1541), Lo(1541), 0, 1), Exchange(oSock, Frame(7, 6, Hi(1541), Lo(1541), 0, 1)))
                Assert.Equal(clsB310Loop.ContMode.CM_AUTO, oCtrl.Loops(0).ControlMode)
                Assert.Equal("Auto    ", ReplyText(Exchange(oSock, Frame(7, 3, Hi(1268), Lo(1268), 0, 8))))
                Dim abGain() As Byte = FloatBytes(2.5F)
                Assert.NotNull(Exchange(oSock, Frame(7, 6, Hi(2826), Lo(2826), abGain(0), abGain(1))))
                Assert.NotNull(Exchange(oSock, Frame(7, 6, Hi(2827), Lo(2827), abGain(2), abGain(3))))
                Assert.Equal(2.5F, oCtrl.Loops(0).PGain)
                ' Gas loop 1 to mode 7: loop 2 follows (a batch); agitation loop 3 linearity 1.0 (2816 + 120 + 26).
                Assert.NotNull(Exchange(oSock, Frame(7, 6, Hi(1573), Lo(1573), 0, 7)))
                Assert.Equal(clsB310Loop.ContMode.CM_4GAS, oCtrl.Loops(2).ControlMode)
                Assert.NotNull(Exchange(oSock, Frame(7, 6, Hi(1669), Lo(1669), 0, 2)))
                Assert.Equal(clsB310Loop.ContMode.CM_MANUAL, oCtrl.Loops(6).ControlMode)
                Assert.Equal(clsB310Loop.ContMode.CM_OFF, oCtrl.Loops(5).ControlMode)
                Dim abLin() As Byte = FloatBytes(1.0F)
                Assert.NotNull(Exchange(oSock, Frame(7, 16, Hi(2962), Lo(2962), 0, 2, 4, abLin(0), abLin(1), abLin(2), abLin(3))))

                Assert.Equal(Frame(9, 3, 4, 0, 0, 0, 0), Exchange(oSock, Frame(9, 3, 0, 0, 0, 2)))
                ' No reply for another address or a bad CRC; function 4 gets the exception reply.
                Assert.Null(Exchange(oSock, Frame(8, 3, 0, 0, 0, 2), 1500))
                Dim abBad() As Byte = Frame(7, 3, 0, 0, 0, 2)
                abBad(7) = CByte(abBad(7) Xor 1)
                Assert.Null(Exchange(oSock, abBad, 1500))
                Assert.Equal(Frame(7, 132, 1), Exchange(oSock, Frame(7, 4, 0, 0, 0, 2)))
            End Using

            Dim dBoard As Dictionary(Of String, String) = ReadIni(sBoard)
            Assert.Equal("1", dBoard("Loop0|ControlMode"))
            Assert.Equal("2.5", dBoard("Loop0|PGain"))
            Assert.Equal("7", dBoard("Loop1|ControlMode"))
            Assert.Equal("7", dBoard("Loop2|ControlMode"))
            Assert.Equal("1", dBoard("Control|DOAgitCascLinearity"))
            Assert.Equal("Temp", dBoard("Loop0|Name"))
            Assert.Equal("1", dBoard("Control|CommPort"))
            Assert.Equal("Spare", dBoard("Loop5|Name"))
            Assert.False(dBoard.ContainsKey("Loop0|ControlMode|2"))
            Assert.Equal("1", ReadIni(Path.Combine(sUnit, "calibration.ini"))("CONTROLLER|DOAgitCascLinearity"))
        Finally
            If oSock IsNot Nothing Then oSock.Close()
            If oListener IsNot Nothing Then oListener.Stop()
            Directory.Delete(sUnit, True)
            If Directory.GetFileSystemEntries(Path.GetDirectoryName(sUnit)).Length = 0 Then Directory.Delete(Path.GetDirectoryName(sUnit))
        End Try
    End Sub

End Class
