''' <summary>
''' Serves as a Modbus slave: it takes a raw request frame, checks the slave address, length and
''' CRC, and builds the response frame for function codes 3, 6 and 16, answering any other function
''' code with exception code 1. Register reads and writes map onto a controller object:
''' ProcessMessage calls ReadRegister or WriteRegister once per register, and each of those turns an
''' address range into a loop index and a property. A float spans two registers, and on a
''' little-endian host its upper 16 bits sit at the even address; the halves are copied through
''' RtlMoveMemory. A set-point write keeps the high word in shared fields until the odd-address low
''' word arrives. The constructor fills the CRC lookup tables, which must happen before any frame is
''' processed.
''' </summary>
Friend Class clsB310ModbusSlv
    Implements IDisposable

    ''' <summary>
    ''' Controller whose Loops, lock flag and unit data back every register. New sets it and Dispose
    ''' clears it.
    ''' </summary>
    Private moController As clsB310Controller
    ''' <summary>
    ''' Compared with byte 0 of each request, and requests for any other address get no reply. It is
    ''' also written into byte 0 of every response built here, so it has to fit in a Byte.
    ''' </summary>
    Private miSlaveAddress As Integer
    ''' <summary>
    ''' Upper 16 bits of a set-point float, held from the even-address write until the matching
    ''' odd-address write completes the value.
    ''' </summary>
    Private WrRegData As UInt16
    ''' <summary>
    ''' Address of the last set-point register written. The odd-address half is applied only when
    ''' this equals its own address minus one.
    ''' </summary>
    Private WrRegAddr As Integer
    ''' <summary>
    ''' Lookup table indexed by the running low byte XOR the data byte. CalcCRC16 XORs its entry
    ''' into the new low byte, and InitializeCRCTables fills it.
    ''' </summary>
    Private HiCRC(255) As Byte
    ''' <summary>
    ''' Lookup table whose entry becomes the new high byte in CalcCRC16. InitializeCRCTables fills
    ''' it alongside HiCRC.
    ''' </summary>
    Private LoCRC(255) As Byte

    ' Used for copying Floating points to integer registers
    Private Declare Sub CpySngToInt Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Short, ByRef Source As Single, ByVal Length As IntPtr)
    ''' <summary>
    ''' Reverse copy: takes the 4 bytes starting at the first of two UShorts and writes them into a
    ''' Single, so a set point can be rebuilt from two registers.
    ''' </summary>
    Private Declare Sub CpyIntToSng Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As UShort, ByVal Length As IntPtr)

#Region " Public Methods "

    ''' <summary>
    ''' Modbus unit address this slave answers to. Nothing here restricts its value, and
    ''' ProcessMessage reads it for every frame.
    ''' </summary>
    Public Property SlaveAddress() As Integer
        Get
            SlaveAddress = miSlaveAddress
        End Get
        Set(ByVal Value As Integer)
            miSlaveAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Table-driven 16-bit check over the first Len bytes of bArray. Both halves start at &amp;HFF.
    ''' For each byte, the index is the current low half XOR that byte, the new low half is the old
    ''' high half XOR HiCRC(index), and the new high half is LoCRC(index). The result is low half
    ''' first, which is the order ProcessMessage compares and appends. With Len 0 the result stays
    ''' &amp;HFF, &amp;HFF. Len must not exceed the array length.
    ''' </summary>
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)
        Dim bHIByte As Integer, bLOByte, bHICRC, bLOCRC As Byte, Ind As Integer

        bLOCRC = &HFF : bHICRC = &HFF

        For Ind = 0 To Len - 1
            bHIByte = bLOCRC Xor bArray(Ind)
            bLOCRC = bHICRC Xor HiCRC(bHIByte)
            bHICRC = LoCRC(bHIByte)
        Next

        ' ReDim hands back a fresh two-byte array, so whatever the caller passed in is discarded
        ' rather than overwritten in place.
        ReDim bResult(1)
        bResult(0) = bLOCRC
        bResult(1) = bHICRC
    End Sub

    ''' <summary>
    ''' Fills HiCRC and LoCRC with fixed values, one entry for each possible byte index. It must run
    ''' before CalcCRC16 is used, and the constructor makes sure of that.
    ''' </summary>
    Private Sub InitializeCRCTables()

        HiCRC(0) = &H0 : HiCRC(1) = &HC1 : HiCRC(2) = &H81 : HiCRC(3) = &H40 : HiCRC(4) = &H1 : HiCRC(5) = &HC0 : HiCRC(6) = &H80 : HiCRC(7) = &H41 : HiCRC(8) = &H1 : HiCRC(9) = &HC0 : HiCRC(10) = &H80 : HiCRC(11) = &H41 : HiCRC(12) = &H0 : HiCRC(13) = &HC1 : HiCRC(14) = &H81 : HiCRC(15) = &H40 : HiCRC(16) = &H1 : HiCRC(17) = &HC0 : HiCRC(18) = &H80 : HiCRC(19) = &H41 : HiCRC(20) = &H0 : HiCRC(21) = &HC1 : HiCRC(22) = &H81 : HiCRC(23) = &H40 : HiCRC(24) = &H0 : HiCRC(25) = &HC1 : HiCRC(26) = &H81 : HiCRC(27) = &H40 : HiCRC(28) = &H1 : HiCRC(29) = &HC0 : HiCRC(30) = &H80 : HiCRC(31) = &H41 : HiCRC(32) = &H1 : HiCRC(33) = &HC0 : HiCRC(34) = &H80 : HiCRC(35) = &H41 : HiCRC(36) = &H0 : HiCRC(37) = &HC1 : HiCRC(38) = &H81 : HiCRC(39) = &H40 : HiCRC(40) = &H0 : HiCRC(41) = &HC1 : HiCRC(42) = &H81 : HiCRC(43) = &H40 : HiCRC(44) = &H1 : HiCRC(45) = &HC0 : HiCRC(46) = &H80 : HiCRC(47) = &H41 : HiCRC(48) = &H0 : HiCRC(49) = &HC1 : HiCRC(50) = &H81 : HiCRC(51) = &H40 : HiCRC(52) = &H1 : HiCRC(53) = &HC0 : HiCRC(54) = &H80 : HiCRC(55) = &H41 : HiCRC(56) = &H1 : HiCRC(57) = &HC0 : HiCRC(58) = &H80 : HiCRC(59) = &H41 : HiCRC(60) = &H0 : HiCRC(61) = &HC1 : HiCRC(62) = &H81 : HiCRC(63) = &H40 : HiCRC(64) = &H1 : HiCRC(65) = &HC0 : HiCRC(66) = &H80 : HiCRC(67) = &H41 : HiCRC(68) = &H0 : HiCRC(69) = &HC1 : HiCRC(70) = &H81 : HiCRC(71) = &H40 : HiCRC(72) = &H0 : HiCRC(73) = &HC1 : HiCRC(74) = &H81 : HiCRC(75) = &H40 : HiCRC(76) = &H1 : HiCRC(77) = &HC0 : HiCRC(78) = &H80 : HiCRC(79) = &H41 : HiCRC(80) = &H0 : HiCRC(81) = &HC1 : HiCRC(82) = &H81 : HiCRC(83) = &H40 : HiCRC(84) = &H1 : HiCRC(85) = &HC0 : HiCRC(86) = &H80 : HiCRC(87) = &H41 : HiCRC(88) = &H1 : HiCRC(89) = &HC0 : HiCRC(90) = &H80 : HiCRC(91) = &H41 : HiCRC(92) = &H0 : HiCRC(93) = &HC1 : HiCRC(94) = &H81 : HiCRC(95) = &H40 : HiCRC(96) = &H0 : HiCRC(97) = &HC1 : HiCRC(98) = &H81 : HiCRC(99) = &H40 : HiCRC(100) = &H1 : HiCRC(101) = &HC0 : HiCRC(102) = &H80 : HiCRC(103) = &H41 : HiCRC(104) = &H1 : HiCRC(105) = &HC0 : HiCRC(106) = &H80 : HiCRC(107) = &H41 : HiCRC(108) = &H0 : HiCRC(109) = &HC1 : HiCRC(110) = &H81 : HiCRC(111) = &H40 : HiCRC(112) = &H1 : HiCRC(113) = &HC0 : HiCRC(114) = &H80 : HiCRC(115) = &H41 : HiCRC(116) = &H0 : HiCRC(117) = &HC1 : HiCRC(118) = &H81 : HiCRC(119) = &H40 : HiCRC(120) = &H0 : HiCRC(121) = &HC1 : HiCRC(122) = &H81 : HiCRC(123) = &H40 : HiCRC(124) = &H1 : HiCRC(125) = &HC0 : HiCRC(126) = &H80 : HiCRC(127) = &H41 : HiCRC(128) = &H1 : HiCRC(129) = &HC0 : HiCRC(130) = &H80 : HiCRC(131) = &H41 : HiCRC(132) = &H0 : HiCRC(133) = &HC1 : HiCRC(134) = &H81 : HiCRC(135) = &H40 : HiCRC(136) = &H0 : HiCRC(137) = &HC1 : HiCRC(138) = &H81 : HiCRC(139) = &H40 : HiCRC(140) = &H1 : HiCRC(141) = &HC0 : HiCRC(142) = &H80 : HiCRC(143) = &H41 : HiCRC(144) = &H0 : HiCRC(145) = &HC1 : HiCRC(146) = &H81 : HiCRC(147) = &H40 : HiCRC(148) = &H1 : HiCRC(149) = &HC0 : HiCRC(150) = &H80 : HiCRC(151) = &H41 : HiCRC(152) = &H1 : HiCRC(153) = &HC0 : HiCRC(154) = &H80 : HiCRC(155) = &H41 : HiCRC(156) = &H0 : HiCRC(157) = &HC1 : HiCRC(158) = &H81 : HiCRC(159) = &H40 : HiCRC(160) = &H0 : HiCRC(161) = &HC1 : HiCRC(162) = &H81 : HiCRC(163) = &H40 : HiCRC(164) = &H1 : HiCRC(165) = &HC0 : HiCRC(166) = &H80 : HiCRC(167) = &H41 : HiCRC(168) = &H1 : HiCRC(169) = &HC0 : HiCRC(170) = &H80 : HiCRC(171) = &H41 : HiCRC(172) = &H0 : HiCRC(173) = &HC1 : HiCRC(174) = &H81 : HiCRC(175) = &H40 : HiCRC(176) = &H1 : HiCRC(177) = &HC0 : HiCRC(178) = &H80 : HiCRC(179) = &H41 : HiCRC(180) = &H0 : HiCRC(181) = &HC1 : HiCRC(182) = &H81 : HiCRC(183) = &H40 : HiCRC(184) = &H0 : HiCRC(185) = &HC1 : HiCRC(186) = &H81 : HiCRC(187) = &H40 : HiCRC(188) = &H1 : HiCRC(189) = &HC0 : HiCRC(190) = &H80 : HiCRC(191) = &H41 : HiCRC(192) = &H0 : HiCRC(193) = &HC1 : HiCRC(194) = &H81 : HiCRC(195) = &H40 : HiCRC(196) = &H1 : HiCRC(197) = &HC0 : HiCRC(198) = &H80 : HiCRC(199) = &H41 : HiCRC(200) = &H1 : HiCRC(201) = &HC0 : HiCRC(202) = &H80 : HiCRC(203) = &H41 : HiCRC(204) = &H0 : HiCRC(205) = &HC1 : HiCRC(206) = &H81 : HiCRC(207) = &H40 : HiCRC(208) = &H1 : HiCRC(209) = &HC0 : HiCRC(210) = &H80 : HiCRC(211) = &H41 : HiCRC(212) = &H0 : HiCRC(213) = &HC1 : HiCRC(214) = &H81 : HiCRC(215) = &H40 : HiCRC(216) = &H0 : HiCRC(217) = &HC1 : HiCRC(218) = &H81 : HiCRC(219) = &H40 : HiCRC(220) = &H1 : HiCRC(221) = &HC0 : HiCRC(222) = &H80 : HiCRC(223) = &H41 : HiCRC(224) = &H1 : HiCRC(225) = &HC0 : HiCRC(226) = &H80 : HiCRC(227) = &H41 : HiCRC(228) = &H0 : HiCRC(229) = &HC1 : HiCRC(230) = &H81 : HiCRC(231) = &H40 : HiCRC(232) = &H0 : HiCRC(233) = &HC1 : HiCRC(234) = &H81 : HiCRC(235) = &H40 : HiCRC(236) = &H1 : HiCRC(237) = &HC0 : HiCRC(238) = &H80 : HiCRC(239) = &H41 : HiCRC(240) = &H0 : HiCRC(241) = &HC1 : HiCRC(242) = &H81 : HiCRC(243) = &H40 : HiCRC(244) = &H1 : HiCRC(245) = &HC0 : HiCRC(246) = &H80 : HiCRC(247) = &H41 : HiCRC(248) = &H1 : HiCRC(249) = &HC0 : HiCRC(250) = &H80 : HiCRC(251) = &H41 : HiCRC(252) = &H0 : HiCRC(253) = &HC1 : HiCRC(254) = &H81 : HiCRC(255) = &H40

        ' Define the LoCRC values by setting them one by one
        LoCRC(0) = &H0 : LoCRC(1) = &HC0 : LoCRC(2) = &HC1 : LoCRC(3) = &H1 : LoCRC(4) = &HC3 : LoCRC(5) = &H3 : LoCRC(6) = &H2 : LoCRC(7) = &HC2 : LoCRC(8) = &HC6 : LoCRC(9) = &H6 : LoCRC(10) = &H7 : LoCRC(11) = &HC7 : LoCRC(12) = &H5 : LoCRC(13) = &HC5 : LoCRC(14) = &HC4 : LoCRC(15) = &H4 : LoCRC(16) = &HCC : LoCRC(17) = &HC : LoCRC(18) = &HD : LoCRC(19) = &HCD : LoCRC(20) = &HF : LoCRC(21) = &HCF : LoCRC(22) = &HCE : LoCRC(23) = &HE : LoCRC(24) = &HA : LoCRC(25) = &HCA : LoCRC(26) = &HCB : LoCRC(27) = &HB : LoCRC(28) = &HC9 : LoCRC(29) = &H9 : LoCRC(30) = &H8 : LoCRC(31) = &HC8 : LoCRC(32) = &HD8 : LoCRC(33) = &H18 : LoCRC(34) = &H19 : LoCRC(35) = &HD9 : LoCRC(36) = &H1B : LoCRC(37) = &HDB : LoCRC(38) = &HDA : LoCRC(39) = &H1A : LoCRC(40) = &H1E : LoCRC(41) = &HDE : LoCRC(42) = &HDF : LoCRC(43) = &H1F : LoCRC(44) = &HDD : LoCRC(45) = &H1D : LoCRC(46) = &H1C : LoCRC(47) = &HDC : LoCRC(48) = &H14 : LoCRC(49) = &HD4 : LoCRC(50) = &HD5 : LoCRC(51) = &H15 : LoCRC(52) = &HD7 : LoCRC(53) = &H17 : LoCRC(54) = &H16 : LoCRC(55) = &HD6 : LoCRC(56) = &HD2 : LoCRC(57) = &H12 : LoCRC(58) = &H13 : LoCRC(59) = &HD3 : LoCRC(60) = &H11 : LoCRC(61) = &HD1 : LoCRC(62) = &HD0 : LoCRC(63) = &H10 : LoCRC(64) = &HF0 : LoCRC(65) = &H30 : LoCRC(66) = &H31 : LoCRC(67) = &HF1 : LoCRC(68) = &H33 : LoCRC(69) = &HF3 : LoCRC(70) = &HF2 : LoCRC(71) = &H32 : LoCRC(72) = &H36 : LoCRC(73) = &HF6 : LoCRC(74) = &HF7 : LoCRC(75) = &H37 : LoCRC(76) = &HF5 : LoCRC(77) = &H35 : LoCRC(78) = &H34 : LoCRC(79) = &HF4 : LoCRC(80) = &H3C : LoCRC(81) = &HFC : LoCRC(82) = &HFD : LoCRC(83) = &H3D : LoCRC(84) = &HFF : LoCRC(85) = &H3F : LoCRC(86) = &H3E : LoCRC(87) = &HFE : LoCRC(88) = &HFA : LoCRC(89) = &H3A : LoCRC(90) = &H3B : LoCRC(91) = &HFB : LoCRC(92) = &H39 : LoCRC(93) = &HF9 : LoCRC(94) = &HF8 : LoCRC(95) = &H38 : LoCRC(96) = &H28 : LoCRC(97) = &HE8 : LoCRC(98) = &HE9 : LoCRC(99) = &H29 : LoCRC(100) = &HEB : LoCRC(101) = &H2B : LoCRC(102) = &H2A : LoCRC(103) = &HEA : LoCRC(104) = &HEE : LoCRC(105) = &H2E : LoCRC(106) = &H2F : LoCRC(107) = &HEF : LoCRC(108) = &H2D : LoCRC(109) = &HED : LoCRC(110) = &HEC : LoCRC(111) = &H2C : LoCRC(112) = &HE4 : LoCRC(113) = &H24 : LoCRC(114) = &H25 : LoCRC(115) = &HE5 : LoCRC(116) = &H27 : LoCRC(117) = &HE7 : LoCRC(118) = &HE6 : LoCRC(119) = &H26 : LoCRC(120) = &H22 : LoCRC(121) = &HE2 : LoCRC(122) = &HE3 : LoCRC(123) = &H23 : LoCRC(124) = &HE1 : LoCRC(125) = &H21 : LoCRC(126) = &H20 : LoCRC(127) = &HE0 : LoCRC(128) = &HA0 : LoCRC(129) = &H60 : LoCRC(130) = &H61 : LoCRC(131) = &HA1 : LoCRC(132) = &H63 : LoCRC(133) = &HA3 : LoCRC(134) = &HA2 : LoCRC(135) = &H62 : LoCRC(136) = &H66 : LoCRC(137) = &HA6 : LoCRC(138) = &HA7 : LoCRC(139) = &H67 : LoCRC(140) = &HA5 : LoCRC(141) = &H65 : LoCRC(142) = &H64 : LoCRC(143) = &HA4 : LoCRC(144) = &H6C : LoCRC(145) = &HAC : LoCRC(146) = &HAD : LoCRC(147) = &H6D : LoCRC(148) = &HAF : LoCRC(149) = &H6F : LoCRC(150) = &H6E : LoCRC(151) = &HAE : LoCRC(152) = &HAA : LoCRC(153) = &H6A : LoCRC(154) = &H6B : LoCRC(155) = &HAB : LoCRC(156) = &H69 : LoCRC(157) = &HA9 : LoCRC(158) = &HA8 : LoCRC(159) = &H68 : LoCRC(160) = &H78 : LoCRC(161) = &HB8 : LoCRC(162) = &HB9 : LoCRC(163) = &H79 : LoCRC(164) = &HBB : LoCRC(165) = &H7B : LoCRC(166) = &H7A : LoCRC(167) = &HBA : LoCRC(168) = &HBE : LoCRC(169) = &H7E : LoCRC(170) = &H7F : LoCRC(171) = &HBF : LoCRC(172) = &H7D : LoCRC(173) = &HBD : LoCRC(174) = &HBC : LoCRC(175) = &H7C : LoCRC(176) = &HB4 : LoCRC(177) = &H74 : LoCRC(178) = &H75 : LoCRC(179) = &HB5 : LoCRC(180) = &H77 : LoCRC(181) = &HB7 : LoCRC(182) = &HB6 : LoCRC(183) = &H76 : LoCRC(184) = &H72 : LoCRC(185) = &HB2 : LoCRC(186) = &HB3 : LoCRC(187) = &H73 : LoCRC(188) = &HB1 : LoCRC(189) = &H71 : LoCRC(190) = &H70 : LoCRC(191) = &HB0 : LoCRC(192) = &H50 : LoCRC(193) = &H90 : LoCRC(194) = &H91 : LoCRC(195) = &H51 : LoCRC(196) = &H93 : LoCRC(197) = &H53 : LoCRC(198) = &H52 : LoCRC(199) = &H92 : LoCRC(200) = &H96 : LoCRC(201) = &H56 : LoCRC(202) = &H57 : LoCRC(203) = &H97 : LoCRC(204) = &H55 : LoCRC(205) = &H95 : LoCRC(206) = &H94 : LoCRC(207) = &H54 : LoCRC(208) = &H9C : LoCRC(209) = &H5C : LoCRC(210) = &H5D : LoCRC(211) = &H9D : LoCRC(212) = &H5F : LoCRC(213) = &H9F : LoCRC(214) = &H9E : LoCRC(215) = &H5E : LoCRC(216) = &H5A : LoCRC(217) = &H9A : LoCRC(218) = &H9B : LoCRC(219) = &H5B : LoCRC(220) = &H99 : LoCRC(221) = &H59 : LoCRC(222) = &H58 : LoCRC(223) = &H98 : LoCRC(224) = &H88 : LoCRC(225) = &H48 : LoCRC(226) = &H49 : LoCRC(227) = &H89 : LoCRC(228) = &H4B : LoCRC(229) = &H8B : LoCRC(230) = &H8A : LoCRC(231) = &H4A : LoCRC(232) = &H4E : LoCRC(233) = &H8E : LoCRC(234) = &H8F : LoCRC(235) = &H4F : LoCRC(236) = &H8D : LoCRC(237) = &H4D : LoCRC(238) = &H4C : LoCRC(239) = &H8C : LoCRC(240) = &H44 : LoCRC(241) = &H84 : LoCRC(242) = &H85 : LoCRC(243) = &H45 : LoCRC(244) = &H87 : LoCRC(245) = &H47 : LoCRC(246) = &H46 : LoCRC(247) = &H86 : LoCRC(248) = &H82 : LoCRC(249) = &H42 : LoCRC(250) = &H43 : LoCRC(251) = &H83 : LoCRC(252) = &H41 : LoCRC(253) = &H81 : LoCRC(254) = &H80 : LoCRC(255) = &H40

    End Sub
#End Region

#Region " Instantiation and Disposal "

    Public Sub New(ByVal Ctrlr As clsB310Controller)
        MyBase.New()
        ' Keeps the controller reference and builds the CRC tables, so ProcessMessage can be
        ' called right after construction.
        moController = Ctrlr
        InitializeCRCTables()
    End Sub

    ''' <summary>
    ''' Drops the controller link through Dispose(True) and suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If

        ' Runs whatever the disposing value is; the controller reference is the only thing
        ' released. Subclasses can override to release more.
        moController = Nothing
    End Sub
#End Region

#Region " Modbus Slave Processing "

    ''' <summary>
    ''' Returns the response frame for one request. It returns Nothing when the frame is for another
    ''' address, is too short, fails its CRC, asks for too many registers, or throws. Rejections are
    ''' logged at DEBUG level only when a logger exists. Msg must start at the address byte and end
    ''' its checked part with the request CRC, low byte first. Any bytes after that CRC are ignored.
    ''' </summary>
    Public Function ProcessMessage(ByVal Msg() As Byte) As Byte()

        Dim bResult() As Byte = Nothing
        Dim bCRC(1) As Byte, CRCL As Integer
        Dim Func, RegAddr, RegData As Integer
        Dim I As Integer
        Dim RegVal As UInt16

        Try
            ' Checked before anything else, so frames for other slaves on a shared line are
            ' dropped with only a log entry. No address is treated as a broadcast here.
            If Msg(0) <> miSlaveAddress Then
                If ActivityLog.Logger Is Nothing = False Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - Other Address.")
                End If
                Return Nothing
            End If

            Func = Msg(1)
            ' CRCL is the number of bytes the CRC covers. For read, single-write and unsupported
            ' codes that is the address, the function and four header bytes. For function 16 it
            ' adds the byte-count byte and the data bytes. Example: writing 2 registers gives
            ' Msg(6) = 4 and CRCL = 11, so the frame needs 13 bytes.
            If Func = 3 Or Func = 6 Then
                CRCL = 6
            ElseIf Func = 16 Then
                CRCL = 7 + Msg(6)
            Else
                CRCL = 6
            End If

            ' The two extra bytes are the received CRC. A frame longer than CRCL + 2 still passes,
            ' and its extra bytes are never read.
            If Msg.Length < CRCL + 2 Then
                If ActivityLog.Logger Is Nothing = False Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - short message.")
                End If
                Return Nothing
            End If

            CalcCRC16(Msg, CRCL, bCRC)

            ' The received CRC is compared low byte first, matching the order CalcCRC16 returns.
            If Msg(CRCL) <> bCRC(0) Or Msg(CRCL + 1) <> bCRC(1) Then
                If ActivityLog.Logger Is Nothing = False Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - bad CRC.")
                End If
                Return Nothing
            End If

            ' The start address is big-endian, with the high byte at Msg(2). Example: Msg(2) =
            ' &H00 and Msg(3) = &H40 give 64, the first set-point register.
            RegAddr = Msg(2) * 256 + Msg(3)

            Select Case Func
                Case Is = 3

                    Dim RegCount As Integer
                    RegCount = Msg(4) * 256 + Msg(5)

                    ' 125 is the largest read count allowed. It keeps the byte count, RegCount * 2
                    ' = 250 at most, within the single byte at bResult(2).
                    If RegCount > 125 Then
                        If ActivityLog.Logger Is Nothing = False Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - bad register count.")
                        End If
                        Return Nothing
                    End If

                    ' CRCL is reused here as the data byte count. The frame is address, function,
                    ' byte count, the data and two CRC bytes, so its upper bound is CRCL + 4.
                    ' Example: RegCount 2 gives a 9-byte frame with the CRC over the first 7.
                    CRCL = RegCount * 2
                    ReDim bResult(CRCL + 4)
                    bResult(0) = miSlaveAddress
                    bResult(1) = 3
                    bResult(2) = CRCL
                    For I = 0 To RegCount - 1
                        ' ReadRegister returns a sign-extended Short for float halves. The mask
                        ' turns it into 0 to 65535, so the \ 256 and Mod 256 split yields two
                        ' bytes, high first. Example: -16512 masks to 49024, giving &HBF and then
                        ' &H80.
                        RegData = ReadRegister(RegAddr + I) And &HFFFF&
                        bResult(I * 2 + 3) = RegData \ 256
                        bResult(I * 2 + 4) = RegData Mod 256
                    Next
                    ' The CRC covers address, function, byte count and data (CRCL + 3 bytes) and
                    ' is appended low byte first.
                    CalcCRC16(bResult, CRCL + 3, bCRC)
                    bResult(CRCL + 3) = bCRC(0)
                    bResult(CRCL + 4) = bCRC(1)

                Case Is = 6

                    If ActivityLog.Logger Is Nothing = False Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Hex Cmd: " & ByteArrToHex(Msg))
                    End If

                    ' The register value is big-endian in bytes 4 and 5. The product is at most
                    ' 65535, so the UInt16 conversion cannot overflow.
                    RegVal = Convert.ToUInt16(Msg(4) * 256 + Msg(5))
                    Call WriteRegister(RegAddr, RegVal)

                    ' A single-register write is answered by echoing the request. ReDim Preserve
                    ' copies the first 8 bytes, including the already verified request CRC, into a
                    ' new array and leaves Msg unchanged. The echo is sent even when WriteRegister
                    ' ignores the address.
                    bResult = Msg
                    ReDim Preserve bResult(7)

                Case Is = 16
                    If ActivityLog.Logger Is Nothing = False Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Hex Cmd: " & ByteArrToHex(Msg))
                    End If

                    Dim Count As Integer
                    Count = Msg(4) * 256 + Msg(5)
                    ' 123 is the largest multi-write count allowed. The byte count in Msg(6) must
                    ' be exactly twice the register count, which ties the CRC length computed
                    ' above to the data actually parsed.
                    If Count > 123 Or Msg(6) <> Count * 2 Then
                        If ActivityLog.Logger Is Nothing = False Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - bad register count.")
                        End If
                        Return Nothing
                    End If
                    ' Data starts at byte 7, two big-endian bytes per register, and goes to
                    ' consecutive addresses from RegAddr. Writing a float set point in one frame
                    ' needs an even start address and a count of 2, so WriteRegister sees the high
                    ' word first.
                    For I = 0 To Count - 1
                        RegVal = Convert.ToUInt16(Msg(I * 2 + 7) * 256 + Msg(I * 2 + 8))
                        WriteRegister(RegAddr + I, RegVal)
                    Next

                    ' The reply repeats the start address and register count from the request and
                    ' carries its own CRC over those 6 bytes.
                    ReDim bResult(7)
                    bResult(0) = miSlaveAddress
                    bResult(1) = 16
                    bResult(2) = Msg(2)
                    bResult(3) = Msg(3)
                    bResult(4) = Msg(4)
                    bResult(5) = Msg(5)
                    CalcCRC16(bResult, 6, bCRC)
                    bResult(6) = bCRC(0)
                    bResult(7) = bCRC(1)

                Case Else
                    ' Exception reply, 5 bytes in all: the function code with its top bit set,
                    ' exception code 1 (illegal function), then a CRC over the first 3 bytes.
                    ' Example: function 5 is answered with &H85 and code 1.
                    ReDim bResult(4)

                    If ActivityLog.Logger Is Nothing = False Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - Unsupported Function.")
                    End If

                    bResult(0) = miSlaveAddress
                    bResult(1) = Func + 128
                    bResult(2) = 1
                    CalcCRC16(bResult, 3, bCRC)
                    bResult(3) = bCRC(0)
                    bResult(4) = bCRC(1)
            End Select

            Return bResult

        Catch ex As Exception
            ' Any exception is logged at ERR level, and the function then falls through, so the
            ' caller gets Nothing.
            If ActivityLog.Logger Is Nothing = False Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Maps one register address to a 16-bit value from the controller. Floats take two registers
    ''' per loop, strings take one character per register, and other items take one register per
    ''' loop, with 32 loops per block. Unmapped addresses, including gaps such as 256 to 383, return
    ''' 0. Any exception is logged and also yields 0, the default Integer result.
    ''' </summary>
    Private Function ReadRegister(ByVal Addr As Integer) As Integer

        Try
            ' Two Shorts receive the 4 bytes of a Single. On a little-endian host, Val(0) holds
            ' the low 16 bits and Val(1) the high 16 bits.
            Dim Val() As Short = New Short(1) {}
            Dim SngVal As Single
            Dim InsPt, Ind, Status As Integer
            Dim StrVal, Str1 As String

            ' Addresses 0 to 63 hold the current value of loops 0 to 31, two registers each, and
            ' Addr \ 2 picks the loop.
            If Addr < 64 Then
                ' Actual Values -- for PID and Instructions
                Status = Addr \ 2
                SngVal = moController.Loops(Status).CurrValue
                Call CpySngToInt(Val(0), SngVal, 4)
                ' An even address returns the high half and an odd address the low half, so a
                ' master reading a pair from an even address gets the high word first. Example:
                ' loop 3's current value is at 6 and 7, and 1.0 (&H3F800000) gives &H3F80 at 6 and
                ' 0 at 7.
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= &HA00 And Addr < 2624 Then
                ' Addresses &HA00 to 2623 repeat the current-value block at a second base. Because
                ' &HA00 is even, the parity test lines up the same way.
                Status = (Addr - &HA00) \ 2
                SngVal = moController.Loops(Status).CurrValue
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 64 And Addr < 128 Then
                ' SetPoint
                Status = (Addr - 64) \ 2
                ' Same pair layout for set points. WriteRegister accepts writes to this block as
                ' well.
                SngVal = moController.Loops(Status).SetPoint
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 128 And Addr < 192 Then
                'Out%
                Status = (Addr - 128) \ 2
                ' Each of the following float blocks uses the same layout: 64 addresses, two per
                ' loop, from its own base.
                SngVal = moController.Loops(Status).OutPercent
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 192 And Addr < 256 Then
                ' Integral
                Status = (Addr - 192) \ 2
                SngVal = moController.Loops(Status).Integral
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 384 And Addr < 448 Then
                ' CalSpan
                Status = (Addr - 384) \ 2
                SngVal = moController.Loops(Status).CalSpanGain
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 448 And Addr < 512 Then
                ' ZeroStd
                Status = (Addr - 448) \ 2
                SngVal = moController.Loops(Status).ZeroStandard
                Call CpySngToInt(Val(0), SngVal, 4)
                If Addr = ((Addr \ 2) * 2) Then
                    Return Val(1)
                Else
                    Return Val(0)
                End If

            ElseIf Addr >= 512 And Addr < 640 Then
                ' Unit Type
                Status = (Addr - 512) \ 4
                ' Four registers per loop, one character each. Example: Addr 517 gives loop 1 and
                ' character 2 of its Units text. Characters past the fourth can never be reached.
                InsPt = ((Addr - 512) Mod 4) + 1

                StrVal = moController.Loops(Status).Units
                ' A Units text shorter than 4 is padded with spaces, so Mid always finds a
                ' character.
                If Strings.Len(StrVal) < 4 Then
                    StrVal &= Strings.Space(4 - Strings.Len(StrVal))
                End If

                ' AscW returns the UTF-16 code unit, so each register carries one character code
                ' rather than packed bytes.
                Return AscW(Strings.Mid(StrVal, InsPt, 1))

            ElseIf Addr = 640 Then
                ' Address 640 reports the lock flag as 1 or 0, and WriteRegister accepts writes
                ' here too.
                If moController.OITLocked Then
                    Return 1
                Else
                    Return 0
                End If

            ElseIf Addr >= &H282 And Addr < 674 Then
                ' RawInput
                Status = (Addr - &H282)
                ' These single-register blocks return the property's value converted to Integer,
                ' and ProcessMessage keeps only its low 16 bits. Addresses 674 and 675 fall in no
                ' block.
                Return moController.Loops(Status).RawInput

            ElseIf Addr >= &H2A4 And Addr < 708 Then
                ' InputOffset
                Status = (Addr - &H2A4)
                Return moController.Loops(Status).InputOffset

            ElseIf Addr >= &H2C4 And Addr < 740 Then
                ' Loop Supervisory Shutdown
                Status = (Addr - &H2C4)
                ' Readable at 708 to 739, the same addresses WriteRegister uses to set it.
                Return moController.Loops(Status).SupvShutDown

            ElseIf Addr >= &H2E4 And Addr < 1252 Then
                ' Loop Name
                Status = (Addr - &H2E4) \ 16
                ' Sixteen registers per loop. Example: Addr 741 gives loop 0, character 2.
                InsPt = ((Addr - &H2E4) Mod 16) + 1

                If moController.Loops(Status).Active Then
                    StrVal = moController.Loops(Status).LpName
                    ' Text from the first "(" onward is dropped, unless "(" is the first
                    ' character. Example: "Temp (C)" becomes "Temp " before padding to 16.
                    Ind = InStr(StrVal, "(")
                    If Ind > 1 Then
                        StrVal = Strings.Left(StrVal, Ind - 1)
                    End If
                    If Strings.Len(StrVal) < 16 Then
                        StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                    End If
                Else
                    ' An inactive loop reports "NoLp" followed by its loop index instead of its
                    ' name.
                    StrVal = "NoLp" & CType(Status, String)
                    StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                End If
                Return AscW(Strings.Mid(StrVal, InsPt, 1))

            ElseIf Addr >= &H4F4 And Addr < &H5F4 Then
                ' ControlMode
                Status = (Addr - &H4F4) \ 8
                InsPt = ((Addr - &H4F4) Mod 8) + 1
                ' Eight registers per loop: (Addr - &H4F4) \ 8 selects the loop and the remainder
                ' selects the character.
                Dim CMode As clsB310Loop.ContMode = moController.Loops(Status).ControlMode
                Dim LpType As Integer = moController.Loops(Status).LoopType
                Dim OutputDevice As Integer = moController.Loops(Status).OutputADevice

                ' The order of these tests matters. A supervisory shutdown outranks every mode,
                ' and Off outranks a cascade. A cascade source from 1 to 31 reports that source
                ' loop's name instead of the mode, and only its first 8 characters can be read.
                If moController.Loops(Status).SupvShutDown Then
                    StrVal = "ShutDn"
                ElseIf CMode = clsB310Loop.ContMode.CM_OFF Then
                    StrVal = "Off"
                ElseIf moController.Loops(Status).CascadeFrom > 0 And moController.Loops(Status).CascadeFrom < 32 Then
                    StrVal = moController.Loops(moController.Loops(Status).CascadeFrom).LpName
                ElseIf CMode = clsB310Loop.ContMode.CM_AUTO Then
                    StrVal = "Auto"
                ElseIf CMode = clsB310Loop.ContMode.CM_FOAM Then
                    StrVal = "Foam"
                ElseIf CMode = clsB310Loop.ContMode.CM_MANUAL Then
                    StrVal = "Manual"
                ElseIf CMode = clsB310Loop.ContMode.CM_WET_ON Then
                    StrVal = "WetOn"
                ElseIf CMode = clsB310Loop.ContMode.CM_WET_OFF Then
                    StrVal = "WetOff"
                ElseIf CMode = clsB310Loop.ContMode.CM_4GAS Then
                    StrVal = "4Gas"
                ElseIf CMode = clsB310Loop.ContMode.CM_O2_ENRH Then
                    StrVal = "O2Enrh"
                ElseIf CMode = clsB310Loop.ContMode.CM_SPARGE Then
                    StrVal = "Demand"
                ElseIf CMode = clsB310Loop.ContMode.CM_MIX Then
                    StrVal = "Mix"
                ElseIf CMode = clsB310Loop.ContMode.CM_COA Then
                    ' For these gas modes the text depends on LoopType and OutputADevice: a gas
                    ' loop on the listed output device reports Off.
                    If LpType = clsB310Loop.LpType.LT_GAS And OutputDevice = 1 Then
                        StrVal = "Off"
                    Else
                        StrVal = "3Gas"
                    End If
                ElseIf CMode = clsB310Loop.ContMode.CM_NH3OA Then
                    If LpType = clsB310Loop.LpType.LT_GAS And OutputDevice = 1 Then
                        StrVal = "Off"
                    Else
                        StrVal = "3Gas"
                    End If
                ElseIf CMode = clsB310Loop.ContMode.CM_NOA Then
                    If LpType = clsB310Loop.LpType.LT_GAS And OutputDevice = 0 Then
                        StrVal = "Off"
                    Else
                        StrVal = "3Gas"
                    End If
                ElseIf CMode = clsB310Loop.ContMode.CM_O2N2 Then
                    If LpType = clsB310Loop.LpType.LT_GAS And (OutputDevice = 0 Or OutputDevice = 3) Then
                        StrVal = "Off"
                    Else
                        StrVal = "2Gas"
                    End If
                ElseIf CMode = clsB310Loop.ContMode.CM_LVL2_DRY Then
                    StrVal = "Lv2Dry"
                ElseIf CMode = clsB310Loop.ContMode.CM_LVL3_WET Then
                    StrVal = "Lv3Wet"
                ElseIf CMode = clsB310Loop.ContMode.CM_ON Then
                    StrVal = "Auto"
                Else
                    ' Any mode not listed reads as eight spaces.
                    StrVal = Strings.Space(8)
                End If

                If Strings.Len(StrVal) < 8 Then
                    StrVal &= Strings.Space(8 - Strings.Len(StrVal))
                End If

                Return AscW(Strings.Mid(StrVal, InsPt, 1))

            ElseIf Addr >= &HA40 And Addr < &HA90 Then
                ' UnitName, UnitType, Versions
                InsPt = (Addr - &HA40) + 1

                ' The text area is 80 characters: unit name, unit type label, main version and
                ' control bus version, each cut or padded to 16, then 16 spaces. Addr &HA40 + k
                ' returns character k + 1. Example: &HA50 returns the first character of the type
                ' label.
                StrVal = moController.UnitName
                ' Longer values are cut to 16 so that each field starts at a fixed offset.
                If Strings.Len(StrVal) >= 16 Then
                    StrVal = Strings.Left(StrVal, 16)
                Else
                    StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                End If
                Str1 = StrVal

                ' UnitType values 0, 1 and 2 map to fixed labels, and any other value reads as
                ' "Unknown".
                If moController.UnitType = 0 Then
                    StrVal = "BF310"
                ElseIf moController.UnitType = 1 Then
                    StrVal = "BF415"
                ElseIf moController.UnitType = 2 Then
                    StrVal = "BF510"
                Else
                    StrVal = "Unknown"
                End If
                If Strings.Len(StrVal) >= 16 Then
                    StrVal = Strings.Left(StrVal, 16)
                Else
                    StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                End If
                Str1 &= StrVal

                StrVal = moController.MainVersion
                If Strings.Len(StrVal) >= 16 Then
                    StrVal = Strings.Left(StrVal, 16)
                Else
                    StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                End If
                Str1 &= StrVal

                StrVal = moController.ControlBus.Version
                If Strings.Len(StrVal) >= 16 Then
                    StrVal = Strings.Left(StrVal, 16)
                Else
                    StrVal &= Strings.Space(16 - Strings.Len(StrVal))
                End If
                ' The trailing 16 spaces pad the area to 80 characters, so addresses &HA80 to
                ' &HA8F read as spaces.
                Str1 &= StrVal & Strings.Space(16)

                Return AscW(Strings.Mid(Str1, InsPt, 1))

            Else
                ' Invalid Modbus Address
                Return 0
            End If
        Catch ex As Exception
            If ActivityLog.Logger Is Nothing = False Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Applies one written register. Only address 640, the set-point block 64 to 127 and the
    ''' shutdown block 708 to 739 change anything; writes to any other address are ignored without
    ''' error. Exceptions are logged and swallowed, so ProcessMessage still builds its normal reply.
    ''' </summary>
    Private Sub WriteRegister(ByVal Addr As Integer, ByVal Data As UInt16)
        Try
            Dim WrData(1) As UInt16
            Dim SngVal As Single
            Dim Status As Integer

            If Addr = 640 Then
                ' Zero clears the lock, and any other value sets it.
                If Integer.Parse(Data.ToString) = 0 Then
                    moController.OITLocked = False
                Else
                    moController.OITLocked = True
                End If
            ElseIf Addr >= 64 And Addr < 128 Then
                ' SetPoint
                Status = (Addr - 64) \ 2
                ' An even address only stores the high word and remembers its address; nothing is
                ' applied yet.
                If Addr = ((Addr \ 2) * 2) Then
                    WrRegData = Data
                    WrRegAddr = Addr
                Else
                    ' The low word completes the float only when the preceding write was its even
                    ' partner. Example: writing &H4120 to 66 and then 0 to 67 sets loop 1's set
                    ' point to 10.0, while writing 67 alone does nothing.
                    If (Addr - 1) = WrRegAddr Then ' Have both parts of register
                        WrData(0) = Data
                        WrData(1) = WrRegData
                        ' WrData(0) holds the low word and WrData(1) the high word, so on a
                        ' little-endian host the 4-byte copy rebuilds the original Single.
                        Call CpyIntToSng(SngVal, WrData(0), 4)
                        moController.Loops(Status).SetPoint = SngVal
                        If ActivityLog.Logger Is Nothing = False Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus change setpoint loop " & CType(Status, String) & " Setpoint " & CType(SngVal, String))
                        End If
                    End If
                    ' Recording the odd address means a repeated low-word write cannot reapply the
                    ' old high word; a fresh even-address write is needed first.
                    WrRegAddr = Addr
                End If

            ElseIf Addr >= 708 And Addr < 740 Then ' SupvShutDown
                ' One register per loop. The value is parsed to Integer and handed to
                ' SupvShutDown.
                Status = (Addr - 708)
                moController.Loops(Status).SupvShutDown = Integer.Parse(Data.ToString)

            End If
        Catch ex As Exception
            If ActivityLog.Logger Is Nothing = False Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a debug string of the frame: each byte in uppercase hex without a leading zero,
    ''' followed by a space. Example: bytes 1, 6 and 10 give "1 6 A ". An empty array gives "".
    ''' </summary>
    Private Function ByteArrToHex(ByVal bArr() As Byte) As String
        Dim I As Integer
        Dim Tstr As String

        Tstr = ""
        For I = 0 To UBound(bArr)
            Tstr = Tstr & Hex(bArr(I)) & " "
        Next
        Return Tstr
    End Function

#End Region

End Class
