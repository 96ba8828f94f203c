' STAND-IN for the B310 hardware modules on the control bus (a device, not on these machines).
' It answers the frames that B310CTRL's clsB310ControlBus sends over the serial line, which the
' kernel32 stand-in carries over loopback TCP. Usage: mono B310Modules.exe <tcpPort> <settingsFile>
' The settings and outputs files are described in README.md beside this file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module B310Modules

    ''' <summary>
    ''' Per module slot as the bus numbers them (clsB310HdwModule's ModIndex): the module type, the
    ''' aux flag and the number of input bytes the module reports.
    ''' </summary>
    Private ReadOnly maiType() As Integer = {0, 1, 2, 3, 6, 5, 1, 5, 8, 8, 8, 8}
    Private ReadOnly mabAux() As Boolean = {False, False, False, False, False, False, True, True, False, False, False, False}
    Private ReadOnly maiInLen() As Integer = {6, 4, 6, 0, 16, 17, 4, 17, 4, 4, 4, 4}

    ''' <summary>
    ''' A physical module, named "U.S" by the unit and slot it has in the settings file. miUnit is
    ''' the unit it answers as now (slots 0-7), miTMFCAddr the TMFC address (slots 8-11); a
    ''' renumber changes these, not the name.
    ''' </summary>
    Private Class HdwModule
        Public msName As String
        Public miSlot As Integer
        Public miUnit As Integer
        Public miTMFCAddr As Integer
    End Class

    Private msSettingsFile As String
    Private msOutputsFile As String
    Private msSettingsText As String = Nothing
    Private moSettings As New Dictionary(Of String, String)
    Private moModules As New Dictionary(Of String, HdwModule)
    Private moOutputs As New SortedDictionary(Of String, String)
    Private moBlocks As New Dictionary(Of String, Byte())

    Sub Main(ByVal args() As String)
        Dim loListener As TcpListener
        msSettingsFile = Path.GetFullPath(args(1))
        msOutputsFile = Path.Combine(Path.GetDirectoryName(msSettingsFile), "outputs.txt")
        ReadSettings()
        loListener = New TcpListener(IPAddress.Loopback, CInt(args(0)))
        loListener.Start()
        Console.WriteLine("B310Modules listening on 127.0.0.1:" & args(0))
        Do
            ' One bus at a time; a reconnect after the port is closed is accepted here.
            Using loClient As TcpClient = loListener.AcceptTcpClient()
                loClient.NoDelay = True
                Serve(loClient.GetStream())
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Collects the bytes of the line, answers each whole frame and drops bytes that start none.
    ''' </summary>
    Private Sub Serve(ByVal oStream As NetworkStream)
        Dim abRead(511) As Byte
        Dim loBuf As New List(Of Byte)
        Dim liCount As Integer
        Dim liLen As Integer
        Dim abReply() As Byte
        Try
            Do
                liCount = oStream.Read(abRead, 0, abRead.Length)
                If liCount <= 0 Then Exit Sub
                For i As Integer = 0 To liCount - 1
                    loBuf.Add(abRead(i))
                Next
                Do While loBuf.Count > 0
                    liLen = FrameLength(loBuf)
                    If liLen = 0 Then Exit Do
                    If liLen < 0 Then
                        loBuf.RemoveAt(0)
                    Else
                        ReadSettings()
                        abReply = Answer(loBuf.GetRange(0, liLen).ToArray())
                        loBuf.RemoveRange(0, liLen)
                        If abReply IsNot Nothing Then oStream.Write(abReply, 0, abReply.Length)
                    End If
                Loop
            Loop
        Catch ex As IOException
            ' The bus closed the port.
        End Try
    End Sub

    ''' <summary>
    ''' The length of the frame at the start of the buffer when it is whole and its check is
    ''' right, 0 when more bytes are needed, -1 when no frame starts there.
    ''' </summary>
    Private Function FrameLength(ByVal oBuf As List(Of Byte)) As Integer
        Dim liLen As Integer
        Dim liXor As Integer = 0
        If oBuf.Count < 2 Then Return 0
        If oBuf(0) = &HFF Then
            ' TMFC framing: FF FF 02, address + &H80, command, ..., XOR of bytes 2 onward.
            If oBuf(1) <> &HFF Then Return -1
            If oBuf.Count < 5 Then Return 0
            If oBuf(2) <> &H2 Then Return -1
            Select Case oBuf(4)
                Case &H0, &H1
                    liLen = 7
                Case &H92
                    liLen = 12
                Case &H6
                    liLen = 8
                Case Else
                    Return -1
            End Select
            If oBuf.Count < liLen Then Return 0
            For i As Integer = 2 To liLen - 2
                liXor = liXor Xor oBuf(i)
            Next
            If liXor <> oBuf(liLen - 1) Then Return -1
            Return liLen
        End If
        ' Bus framing: address or unit, function, ..., CRC16 high table byte first.
        Select Case oBuf(1)
            Case &H0, &H1, &H20 To &H2F
                liLen = 4
            Case &H2
                If oBuf.Count < 3 Then Return 0
                liLen = oBuf(2) + 5
            Case &H10
                liLen = 5
            Case &H11
                liLen = 70
            Case Else
                Return -1
        End Select
        If oBuf.Count < liLen Then Return 0
        Dim abCRC() As Byte = CRC16(oBuf.GetRange(0, liLen - 2).ToArray())
        If abCRC(0) <> oBuf(liLen - 2) Or abCRC(1) <> oBuf(liLen - 1) Then Return -1
        Return liLen
    End Function

    ''' <summary>
    ''' The bus's CRC16 (Modbus polynomial, both bytes starting at &amp;HFF), first byte as the bus
    ''' sends it first.
    ''' </summary>
    Private Function CRC16(ByVal abData() As Byte) As Byte()
        Dim liCRC As Integer = &HFFFF
        For Each b As Byte In abData
            liCRC = liCRC Xor b
            For i As Integer = 1 To 8
                If (liCRC And 1) = 1 Then
                    liCRC = (liCRC >> 1) Xor &HA001
                Else
                    liCRC = liCRC >> 1
                End If
            Next
        Next
        Return New Byte() {CByte(liCRC And &HFF), CByte(liCRC >> 8)}
    End Function

    ''' <summary>
    ''' Adds the CRC to a bus reply.
    ''' </summary>
    Private Function WithCRC(ByVal abBody() As Byte) As Byte()
        Dim loReply As New List(Of Byte)(abBody)
        loReply.AddRange(CRC16(abBody))
        Return loReply.ToArray()
    End Function

    ''' <summary>
    ''' Frames a TMFC reply: FF FF 06, address + &amp;H80, the body, and the XOR of bytes 2 onward.
    ''' </summary>
    Private Function TMFCReply(ByVal iAddr As Integer, ByVal abBody() As Byte) As Byte()
        Dim loReply As New List(Of Byte)(New Byte() {&HFF, &HFF, &H6, CByte(iAddr + &H80)})
        Dim liXor As Integer = 0
        loReply.AddRange(abBody)
        For i As Integer = 2 To loReply.Count - 1
            liXor = liXor Xor loReply(i)
        Next
        loReply.Add(CByte(liXor))
        Return loReply.ToArray()
    End Function

    ''' <summary>
    ''' The bus address of a module: ModID plus unit for slots 0-7, as clsB310HdwModule.ModID.
    ''' </summary>
    Private Function BusAddress(ByVal oMod As HdwModule) As Integer
        Return maiType(oMod.miSlot) * 16 + If(mabAux(oMod.miSlot), 4, 0) + oMod.miUnit
    End Function

    ''' <summary>
    ''' The answering module at a bus or TMFC address, or Nothing when none is there or it is muted.
    ''' </summary>
    Private Function FindModule(ByVal iAddr As Integer, ByVal bTMFC As Boolean) As HdwModule
        For Each loMod As HdwModule In moModules.Values
            If (loMod.miSlot >= 8) = bTMFC AndAlso If(bTMFC, loMod.miTMFCAddr, BusAddress(loMod)) = iAddr Then
                If Setting("mute." & loMod.msName, "0") = "1" Then Return Nothing
                Return loMod
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The reply to one whole frame, or Nothing when no module answers it.
    ''' </summary>
    Private Function Answer(ByVal abFrame() As Byte) As Byte()
        Dim loMod As HdwModule
        Dim liAddr As Integer
        Dim abIn() As Byte
        If abFrame(0) = &HFF Then
            liAddr = abFrame(3) - &H80
            loMod = FindModule(liAddr, True)
            If loMod Is Nothing Then Return Nothing
            abIn = Inputs(loMod)
            Select Case abFrame(4)
                Case &H0
                    ' Info: 2 status bytes, then 12 characters of type, address and firmware.
                    Dim sInfo As String = String.Format("TMFC{0:00} V{1}", liAddr, Setting("fw." & loMod.msName, "1.0")).PadRight(12).Substring(0, 12)
                    Dim loBody As New List(Of Byte)(New Byte() {&H0, 14, &H0, &H0})
                    loBody.AddRange(Text.Encoding.ASCII.GetBytes(sInfo))
                    Return TMFCReply(liAddr, loBody.ToArray())
                Case &H1, &H92
                    ' Read or write IO: 3 status bytes, then the 4 input bytes.
                    If abFrame(4) = &H92 Then SetOutputs(loMod, New ArraySegment(Of Byte)(abFrame, 7, 4))
                    Return TMFCReply(liAddr, New Byte() {abFrame(4), 7, &H0, &H0, &H0, abIn(0), abIn(1), abIn(2), abIn(3)})
                Case Else
                    ' &H6: set the device address to byte 6.
                    loMod.miTMFCAddr = abFrame(6)
                    Return TMFCReply(liAddr, New Byte() {&H6, &H1, abFrame(6), &H0, &H0})
            End Select
        End If

        If abFrame(1) = &H10 Or abFrame(1) = &H11 Then
            ' Configuration blocks are kept by the unit's base power module.
            loMod = FindModule(abFrame(0), False)
            If loMod Is Nothing OrElse loMod.miSlot <> 0 Then Return Nothing
            Dim sKey As String = loMod.msName & "/" & abFrame(2)
            If abFrame(1) = &H11 Then
                moBlocks(sKey) = New ArraySegment(Of Byte)(abFrame, 4, 64).ToArray()
                Return WithCRC(New Byte() {abFrame(0), &H11, abFrame(2)})
            End If
            Dim loBody As New List(Of Byte)(New Byte() {abFrame(0), &H10, abFrame(2), &H40})
            loBody.AddRange(If(moBlocks.ContainsKey(sKey), moBlocks(sKey), New Byte(63) {}))
            Return WithCRC(loBody.ToArray())
        End If

        loMod = FindModule(abFrame(0), False)
        If loMod Is Nothing Then Return Nothing
        Select Case abFrame(1)
            Case &H0
                ' Info: 16 characters, firmware revision at characters 7-9 as the gas mix module's.
                Dim sInfo As String = String.Format("TYPE{0:00}{1,-3} A{2:000}", maiType(loMod.miSlot), Setting("fw." & loMod.msName, "1.0"), BusAddress(loMod)).PadRight(16).Substring(0, 16)
                Dim loBody As New List(Of Byte)(New Byte() {abFrame(0), &H0, 16})
                loBody.AddRange(Text.Encoding.ASCII.GetBytes(sInfo))
                Return WithCRC(loBody.ToArray())
            Case &H1
                Dim loBody As New List(Of Byte)(New Byte() {abFrame(0), &H1, CByte(maiInLen(loMod.miSlot))})
                loBody.AddRange(Inputs(loMod))
                Return WithCRC(loBody.ToArray())
            Case &H2
                SetOutputs(loMod, New ArraySegment(Of Byte)(abFrame, 3, abFrame(2)))
                Return WithCRC(New Byte() {abFrame(0), &H2})
            Case Else
                ' &H20 + new unit: renumber; the echo comes from the old address.
                loMod.miUnit = abFrame(1) - &H20
                Return WithCRC(New Byte() {abFrame(0), abFrame(1)})
        End Select
    End Function

    ''' <summary>
    ''' The module's input bytes from "in.U.S", padded or cut to its input length.
    ''' </summary>
    Private Function Inputs(ByVal oMod As HdwModule) As Byte()
        Dim abIn(maiInLen(oMod.miSlot) - 1) As Byte
        Dim asVal() As String = Setting("in." & oMod.msName, "").Split(","c)
        For i As Integer = 0 To Math.Min(asVal.Length, abIn.Length) - 1
            If asVal(i).Trim() <> "" Then abIn(i) = CByte(asVal(i).Trim())
        Next
        Return abIn
    End Function

    ''' <summary>
    ''' Records the outputs a module was sent and rewrites the outputs file when they changed.
    ''' </summary>
    Private Sub SetOutputs(ByVal oMod As HdwModule, ByVal oData As ArraySegment(Of Byte))
        Dim sVal As String = String.Join(",", oData.ToArray())
        Dim sTmp As String = msOutputsFile & ".tmp"
        If moOutputs.ContainsKey(oMod.msName) AndAlso moOutputs(oMod.msName) = sVal Then Exit Sub
        moOutputs(oMod.msName) = sVal
        Using loWriter As New StreamWriter(sTmp)
            For Each loPair In moOutputs
                loWriter.WriteLine(loPair.Key & "=" & loPair.Value)
            Next
        End Using
        If File.Exists(msOutputsFile) Then File.Delete(msOutputsFile)
        File.Move(sTmp, msOutputsFile)
    End Sub

    Private Function Setting(ByVal sKey As String, ByVal sDefault As String) As String
        If moSettings.ContainsKey(sKey) Then Return moSettings(sKey)
        Return sDefault
    End Function

    ''' <summary>
    ''' Reads the settings file when its text changed. "unitU=S,S,..." names the modules present;
    ''' a module that is new gets its unit and TMFC address from there, one already known keeps
    ''' the ones a renumber gave it.
    ''' </summary>
    Private Sub ReadSettings()
        Dim sText As String
        Dim loModules As New Dictionary(Of String, HdwModule)
        Dim liUnit As Integer
        Try
            sText = File.ReadAllText(msSettingsFile)
        Catch ex As IOException
            ' Being replaced: keep the settings read last.
            Exit Sub
        End Try
        If sText = msSettingsText Then Exit Sub
        msSettingsText = sText
        moSettings.Clear()
        For Each sLine As String In sText.Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
            If sLine.Contains("=") And Not sLine.StartsWith("#") Then
                moSettings(sLine.Substring(0, sLine.IndexOf("=")).Trim()) = sLine.Substring(sLine.IndexOf("=") + 1).Trim()
            End If
        Next
        For Each sKey As String In moSettings.Keys
            If sKey.StartsWith("unit") Then
                liUnit = CInt(sKey.Substring(4))
                For Each sSlot As String In moSettings(sKey).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim loMod As HdwModule = Nothing
                    Dim sName As String = liUnit & "." & CInt(sSlot)
                    If Not moModules.TryGetValue(sName, loMod) Then
                        loMod = New HdwModule With {.msName = sName, .miSlot = CInt(sSlot), .miUnit = liUnit, .miTMFCAddr = -1}
                        ' The TMFC address rule of the bus: slot - 8 + (unit + 1) * 4, or slot - 8 on unit 8.
                        If liUnit < 3 Then loMod.miTMFCAddr = loMod.miSlot - 8 + (liUnit + 1) * 4
                        If liUnit = 8 Then loMod.miTMFCAddr = loMod.miSlot - 8
                    End If
                    loModules(sName) = loMod
                Next
            End If
        Next
        moModules = loModules
    End Sub

End Module
