Imports B310CTRL.clsB310Loop

''' <summary>
''' Answers Modbus requests sent to one slave number by mapping holding-register addresses onto
''' fields of the controller's loops (indices 0 to 31) and a few controller-wide values.
''' ProcessMessage checks the slave byte and the CRC. It then calls ReadRegister once per register
''' for function 3, and WriteRegister for functions 6 and 16. WriteRegister persists most changes
''' through ScadaPort. Floating-point values take two consecutive registers, the even address
''' holding the high word, and float writes are assembled across calls through the
''' WrRegData/WrRegAddr pair.
''' </summary>
Friend Class clsB310ModbusSlv
    Implements IDisposable

    ''' <summary>
    ''' Controller that every register maps onto; set by the constructor and cleared by Dispose.
    ''' After that, register accesses that touch it throw, and the catching methods log the
    ''' exception.
    ''' </summary>
    Private moController As clsB310Controller

    ''' <summary>
    ''' Slave number this instance answers to. ProcessMessage compares it with the first request
    ''' byte, so only values 0 to 255 can ever match, and it becomes the first byte of every reply.
    ''' </summary>
    Private miSlaveAddress As Integer

    Private Declare Sub CpySngToInt Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Short, ByRef Source As Single, ByVal Length As Long)
    Private Declare Sub CpyIntToSng Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As UShort, ByVal Length As Long)

    Public Property SlaveAddress() As Integer
        Get
            Return miSlaveAddress
        End Get
        Set(ByVal Value As Integer)
            miSlaveAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' High word of a pending two-register float write. It is stored by the even-address write and
    ''' consumed by the next odd-address write. The setpoint range and the 2816-4095 range share it.
    ''' </summary>
    Private WrRegData As Integer
    ''' <summary>
    ''' Address of the last float-range register written. An odd-address write completes a float
    ''' only when this equals Addr - 1. It is then set to the odd address, so a repeated odd write
    ''' cannot reuse the same high word.
    ''' </summary>
    Private WrRegAddr As Integer

    ''' <summary>
    ''' Table-driven checksum over the first Len bytes of bArray, one byte per step. The running
    ''' high byte XORed with the data byte picks a table index. The new high byte is the old low
    ''' byte XORed with HiCRC at that index, and the new low byte is LoCRC at that index. Both
    ''' running bytes start at &amp;HFF, so Len = 0 yields FF FF. Bytes past Len are ignored, which
    ''' lets callers checksum the front of a larger array.
    ''' </summary>
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)
        Dim bHi As Byte
        Dim bIndex As Integer
        Dim bLo As Byte
        Dim B As Integer

        bHi = &HFFS
        bLo = &HFFS

        For B = 0 To Len - 1
            ' Byte Xor Byte stays a Byte, so the index is always 0..255 and inside both 256-entry
            ' tables.
            bIndex = bHi Xor bArray(B)
            bHi = bLo Xor HiCRC(bIndex)
            bLo = LoCRC(bIndex)
        Next
        ' bResult is ByRef, so this replaces whatever array the caller passed. The caller then
        ' sees a fresh two-byte array, high byte first, the order in which ProcessMessage compares
        ' and appends it.
        ReDim bResult(1)

        bResult(0) = bHi
        bResult(1) = bLo
    End Sub

    ''' <summary>
    ''' Lookup tables read by CalcCRC16 at the same index on every step. Only InitializeCRCTables
    ''' fills them, and it runs from the constructor, so each instance holds its own copy.
    ''' </summary>
    Private HiCRC(255) As Byte
    Private LoCRC(255) As Byte
    ''' <summary>
    ''' Fills all 256 entries of both tables. CalcCRC16 pairs HiCRC and LoCRC entries by index, so
    ''' an entry edited in one table without its partner changes every checksum this class produces
    ''' and accepts.
    ''' </summary>
    Private Sub InitializeCRCTables()
        HiCRC(0) = 0
        HiCRC(1) = &HC1S
        HiCRC(2) = &H81S
        HiCRC(3) = &H40S
        HiCRC(4) = &H1S
        HiCRC(5) = &HC0S
        HiCRC(6) = &H80S
        HiCRC(7) = &H41S
        HiCRC(8) = &H1S
        HiCRC(9) = &HC0S
        HiCRC(10) = &H80S
        HiCRC(11) = &H41S
        HiCRC(12) = 0
        HiCRC(13) = &HC1S
        HiCRC(14) = &H81S
        HiCRC(15) = &H40S
        HiCRC(16) = &H1S
        HiCRC(17) = &HC0S
        HiCRC(18) = &H80S
        HiCRC(19) = &H41S
        HiCRC(20) = 0
        HiCRC(21) = &HC1S
        HiCRC(22) = &H81S
        HiCRC(23) = &H40S
        HiCRC(24) = 0
        HiCRC(25) = &HC1S
        HiCRC(26) = &H81S
        HiCRC(27) = &H40S
        HiCRC(28) = &H1S
        HiCRC(29) = &HC0S
        HiCRC(30) = &H80S
        HiCRC(31) = &H41S
        HiCRC(32) = &H1S
        HiCRC(33) = &HC0S
        HiCRC(34) = &H80S
        HiCRC(35) = &H41S
        HiCRC(36) = 0
        HiCRC(37) = &HC1S
        HiCRC(38) = &H81S
        HiCRC(39) = &H40S
        HiCRC(40) = 0
        HiCRC(41) = &HC1S
        HiCRC(42) = &H81S
        HiCRC(43) = &H40S
        HiCRC(44) = &H1S
        HiCRC(45) = &HC0S
        HiCRC(46) = &H80S
        HiCRC(47) = &H41S
        HiCRC(48) = 0
        HiCRC(49) = &HC1S
        HiCRC(50) = &H81S
        HiCRC(51) = &H40S
        HiCRC(52) = &H1S
        HiCRC(53) = &HC0S
        HiCRC(54) = &H80S
        HiCRC(55) = &H41S
        HiCRC(56) = &H1S
        HiCRC(57) = &HC0S
        HiCRC(58) = &H80S
        HiCRC(59) = &H41S
        HiCRC(60) = 0
        HiCRC(61) = &HC1S
        HiCRC(62) = &H81S
        HiCRC(63) = &H40S
        HiCRC(64) = &H1S
        HiCRC(65) = &HC0S
        HiCRC(66) = &H80S
        HiCRC(67) = &H41S
        HiCRC(68) = 0
        HiCRC(69) = &HC1S
        HiCRC(70) = &H81S
        HiCRC(71) = &H40S
        HiCRC(72) = 0
        HiCRC(73) = &HC1S
        HiCRC(74) = &H81S
        HiCRC(75) = &H40S
        HiCRC(76) = &H1S
        HiCRC(77) = &HC0S
        HiCRC(78) = &H80S
        HiCRC(79) = &H41S
        HiCRC(80) = 0
        HiCRC(81) = &HC1S
        HiCRC(82) = &H81S
        HiCRC(83) = &H40S
        HiCRC(84) = &H1S
        HiCRC(85) = &HC0S
        HiCRC(86) = &H80S
        HiCRC(87) = &H41S
        HiCRC(88) = &H1S
        HiCRC(89) = &HC0S
        HiCRC(90) = &H80S
        HiCRC(91) = &H41S
        HiCRC(92) = 0
        HiCRC(93) = &HC1S
        HiCRC(94) = &H81S
        HiCRC(95) = &H40S
        HiCRC(96) = 0
        HiCRC(97) = &HC1S
        HiCRC(98) = &H81S
        HiCRC(99) = &H40S
        HiCRC(100) = &H1S
        HiCRC(101) = &HC0S
        HiCRC(102) = &H80S
        HiCRC(103) = &H41S
        HiCRC(104) = &H1S
        HiCRC(105) = &HC0S
        HiCRC(106) = &H80S
        HiCRC(107) = &H41S
        HiCRC(108) = 0
        HiCRC(109) = &HC1S
        HiCRC(110) = &H81S
        HiCRC(111) = &H40S
        HiCRC(112) = &H1S
        HiCRC(113) = &HC0S
        HiCRC(114) = &H80S
        HiCRC(115) = &H41S
        HiCRC(116) = 0
        HiCRC(117) = &HC1S
        HiCRC(118) = &H81S
        HiCRC(119) = &H40S
        HiCRC(120) = 0
        HiCRC(121) = &HC1S
        HiCRC(122) = &H81S
        HiCRC(123) = &H40S
        HiCRC(124) = &H1S
        HiCRC(125) = &HC0S
        HiCRC(126) = &H80S
        HiCRC(127) = &H41S
        HiCRC(128) = &H1S
        HiCRC(129) = &HC0S
        HiCRC(130) = &H80S
        HiCRC(131) = &H41S
        HiCRC(132) = 0
        HiCRC(133) = &HC1S
        HiCRC(134) = &H81S
        HiCRC(135) = &H40S
        HiCRC(136) = 0
        HiCRC(137) = &HC1S
        HiCRC(138) = &H81S
        HiCRC(139) = &H40S
        HiCRC(140) = &H1S
        HiCRC(141) = &HC0S
        HiCRC(142) = &H80S
        HiCRC(143) = &H41S
        HiCRC(144) = 0
        HiCRC(145) = &HC1S
        HiCRC(146) = &H81S
        HiCRC(147) = &H40S
        HiCRC(148) = &H1S
        HiCRC(149) = &HC0S
        HiCRC(150) = &H80S
        HiCRC(151) = &H41S
        HiCRC(152) = &H1S
        HiCRC(153) = &HC0S
        HiCRC(154) = &H80S
        HiCRC(155) = &H41S
        HiCRC(156) = 0
        HiCRC(157) = &HC1S
        HiCRC(158) = &H81S
        HiCRC(159) = &H40S
        HiCRC(160) = 0
        HiCRC(161) = &HC1S
        HiCRC(162) = &H81S
        HiCRC(163) = &H40S
        HiCRC(164) = &H1S
        HiCRC(165) = &HC0S
        HiCRC(166) = &H80S
        HiCRC(167) = &H41S
        HiCRC(168) = &H1S
        HiCRC(169) = &HC0S
        HiCRC(170) = &H80S
        HiCRC(171) = &H41S
        HiCRC(172) = 0
        HiCRC(173) = &HC1S
        HiCRC(174) = &H81S
        HiCRC(175) = &H40S
        HiCRC(176) = &H1S
        HiCRC(177) = &HC0S
        HiCRC(178) = &H80S
        HiCRC(179) = &H41S
        HiCRC(180) = 0
        HiCRC(181) = &HC1S
        HiCRC(182) = &H81S
        HiCRC(183) = &H40S
        HiCRC(184) = 0
        HiCRC(185) = &HC1S
        HiCRC(186) = &H81S
        HiCRC(187) = &H40S
        HiCRC(188) = &H1S
        HiCRC(189) = &HC0S
        HiCRC(190) = &H80S
        HiCRC(191) = &H41S
        HiCRC(192) = 0
        HiCRC(193) = &HC1S
        HiCRC(194) = &H81S
        HiCRC(195) = &H40S
        HiCRC(196) = &H1S
        HiCRC(197) = &HC0S
        HiCRC(198) = &H80S
        HiCRC(199) = &H41S
        HiCRC(200) = &H1S
        HiCRC(201) = &HC0S
        HiCRC(202) = &H80S
        HiCRC(203) = &H41S
        HiCRC(204) = 0
        HiCRC(205) = &HC1S
        HiCRC(206) = &H81S
        HiCRC(207) = &H40S
        HiCRC(208) = &H1S
        HiCRC(209) = &HC0S
        HiCRC(210) = &H80S
        HiCRC(211) = &H41S
        HiCRC(212) = 0
        HiCRC(213) = &HC1S
        HiCRC(214) = &H81S
        HiCRC(215) = &H40S
        HiCRC(216) = 0
        HiCRC(217) = &HC1S
        HiCRC(218) = &H81S
        HiCRC(219) = &H40S
        HiCRC(220) = &H1S
        HiCRC(221) = &HC0S
        HiCRC(222) = &H80S
        HiCRC(223) = &H41S
        HiCRC(224) = &H1S
        HiCRC(225) = &HC0S
        HiCRC(226) = &H80S
        HiCRC(227) = &H41S
        HiCRC(228) = 0
        HiCRC(229) = &HC1S
        HiCRC(230) = &H81S
        HiCRC(231) = &H40S
        HiCRC(232) = 0
        HiCRC(233) = &HC1S
        HiCRC(234) = &H81S
        HiCRC(235) = &H40S
        HiCRC(236) = &H1S
        HiCRC(237) = &HC0S
        HiCRC(238) = &H80S
        HiCRC(239) = &H41S
        HiCRC(240) = 0
        HiCRC(241) = &HC1S
        HiCRC(242) = &H81S
        HiCRC(243) = &H40S
        HiCRC(244) = &H1S
        HiCRC(245) = &HC0S
        HiCRC(246) = &H80S
        HiCRC(247) = &H41S
        HiCRC(248) = &H1S
        HiCRC(249) = &HC0S
        HiCRC(250) = &H80S
        HiCRC(251) = &H41S
        HiCRC(252) = 0
        HiCRC(253) = &HC1S
        HiCRC(254) = &H81S
        HiCRC(255) = &H40S
        LoCRC(0) = 0
        LoCRC(1) = &HC0S
        LoCRC(2) = &HC1S
        LoCRC(3) = &H1S
        LoCRC(4) = &HC3S
        LoCRC(5) = &H3S
        LoCRC(6) = &H2S
        LoCRC(7) = &HC2S
        LoCRC(8) = &HC6S
        LoCRC(9) = &H6S
        LoCRC(10) = &H7S
        LoCRC(11) = &HC7S
        LoCRC(12) = &H5S
        LoCRC(13) = &HC5S
        LoCRC(14) = &HC4S
        LoCRC(15) = &H4S
        LoCRC(16) = &HCCS
        LoCRC(17) = &HCS
        LoCRC(18) = &HDS
        LoCRC(19) = &HCDS
        LoCRC(20) = &HFS
        LoCRC(21) = &HCFS
        LoCRC(22) = &HCES
        LoCRC(23) = &HES
        LoCRC(24) = &HAS
        LoCRC(25) = &HCAS
        LoCRC(26) = &HCBS
        LoCRC(27) = &HBS
        LoCRC(28) = &HC9S
        LoCRC(29) = &H9S
        LoCRC(30) = &H8S
        LoCRC(31) = &HC8S
        LoCRC(32) = &HD8S
        LoCRC(33) = &H18S
        LoCRC(34) = &H19S
        LoCRC(35) = &HD9S
        LoCRC(36) = &H1BS
        LoCRC(37) = &HDBS
        LoCRC(38) = &HDAS
        LoCRC(39) = &H1AS
        LoCRC(40) = &H1ES
        LoCRC(41) = &HDES
        LoCRC(42) = &HDFS
        LoCRC(43) = &H1FS
        LoCRC(44) = &HDDS
        LoCRC(45) = &H1DS
        LoCRC(46) = &H1CS
        LoCRC(47) = &HDCS
        LoCRC(48) = &H14S
        LoCRC(49) = &HD4S
        LoCRC(50) = &HD5S
        LoCRC(51) = &H15S
        LoCRC(52) = &HD7S
        LoCRC(53) = &H17S
        LoCRC(54) = &H16S
        LoCRC(55) = &HD6S
        LoCRC(56) = &HD2S
        LoCRC(57) = &H12S
        LoCRC(58) = &H13S
        LoCRC(59) = &HD3S
        LoCRC(60) = &H11S
        LoCRC(61) = &HD1S
        LoCRC(62) = &HD0S
        LoCRC(63) = &H10S
        LoCRC(64) = &HF0S
        LoCRC(65) = &H30S
        LoCRC(66) = &H31S
        LoCRC(67) = &HF1S
        LoCRC(68) = &H33S
        LoCRC(69) = &HF3S
        LoCRC(70) = &HF2S
        LoCRC(71) = &H32S
        LoCRC(72) = &H36S
        LoCRC(73) = &HF6S
        LoCRC(74) = &HF7S
        LoCRC(75) = &H37S
        LoCRC(76) = &HF5S
        LoCRC(77) = &H35S
        LoCRC(78) = &H34S
        LoCRC(79) = &HF4S
        LoCRC(80) = &H3CS
        LoCRC(81) = &HFCS
        LoCRC(82) = &HFDS
        LoCRC(83) = &H3DS
        LoCRC(84) = &HFFS
        LoCRC(85) = &H3FS
        LoCRC(86) = &H3ES
        LoCRC(87) = &HFES
        LoCRC(88) = &HFAS
        LoCRC(89) = &H3AS
        LoCRC(90) = &H3BS
        LoCRC(91) = &HFBS
        LoCRC(92) = &H39S
        LoCRC(93) = &HF9S
        LoCRC(94) = &HF8S
        LoCRC(95) = &H38S
        LoCRC(96) = &H28S
        LoCRC(97) = &HE8S
        LoCRC(98) = &HE9S
        LoCRC(99) = &H29S
        LoCRC(100) = &HEBS
        LoCRC(101) = &H2BS
        LoCRC(102) = &H2AS
        LoCRC(103) = &HEAS
        LoCRC(104) = &HEES
        LoCRC(105) = &H2ES
        LoCRC(106) = &H2FS
        LoCRC(107) = &HEFS
        LoCRC(108) = &H2DS
        LoCRC(109) = &HEDS
        LoCRC(110) = &HECS
        LoCRC(111) = &H2CS
        LoCRC(112) = &HE4S
        LoCRC(113) = &H24S
        LoCRC(114) = &H25S
        LoCRC(115) = &HE5S
        LoCRC(116) = &H27S
        LoCRC(117) = &HE7S
        LoCRC(118) = &HE6S
        LoCRC(119) = &H26S
        LoCRC(120) = &H22S
        LoCRC(121) = &HE2S
        LoCRC(122) = &HE3S
        LoCRC(123) = &H23S
        LoCRC(124) = &HE1S
        LoCRC(125) = &H21S
        LoCRC(126) = &H20S
        LoCRC(127) = &HE0S
        LoCRC(128) = &HA0S
        LoCRC(129) = &H60S
        LoCRC(130) = &H61S
        LoCRC(131) = &HA1S
        LoCRC(132) = &H63S
        LoCRC(133) = &HA3S
        LoCRC(134) = &HA2S
        LoCRC(135) = &H62S
        LoCRC(136) = &H66S
        LoCRC(137) = &HA6S
        LoCRC(138) = &HA7S
        LoCRC(139) = &H67S
        LoCRC(140) = &HA5S
        LoCRC(141) = &H65S
        LoCRC(142) = &H64S
        LoCRC(143) = &HA4S
        LoCRC(144) = &H6CS
        LoCRC(145) = &HACS
        LoCRC(146) = &HADS
        LoCRC(147) = &H6DS
        LoCRC(148) = &HAFS
        LoCRC(149) = &H6FS
        LoCRC(150) = &H6ES
        LoCRC(151) = &HAES
        LoCRC(152) = &HAAS
        LoCRC(153) = &H6AS
        LoCRC(154) = &H6BS
        LoCRC(155) = &HABS
        LoCRC(156) = &H69S
        LoCRC(157) = &HA9S
        LoCRC(158) = &HA8S
        LoCRC(159) = &H68S
        LoCRC(160) = &H78S
        LoCRC(161) = &HB8S
        LoCRC(162) = &HB9S
        LoCRC(163) = &H79S
        LoCRC(164) = &HBBS
        LoCRC(165) = &H7BS
        LoCRC(166) = &H7AS
        LoCRC(167) = &HBAS
        LoCRC(168) = &HBES
        LoCRC(169) = &H7ES
        LoCRC(170) = &H7FS
        LoCRC(171) = &HBFS
        LoCRC(172) = &H7DS
        LoCRC(173) = &HBDS
        LoCRC(174) = &HBCS
        LoCRC(175) = &H7CS
        LoCRC(176) = &HB4S
        LoCRC(177) = &H74S
        LoCRC(178) = &H75S
        LoCRC(179) = &HB5S
        LoCRC(180) = &H77S
        LoCRC(181) = &HB7S
        LoCRC(182) = &HB6S
        LoCRC(183) = &H76S
        LoCRC(184) = &H72S
        LoCRC(185) = &HB2S
        LoCRC(186) = &HB3S
        LoCRC(187) = &H73S
        LoCRC(188) = &HB1S
        LoCRC(189) = &H71S
        LoCRC(190) = &H70S
        LoCRC(191) = &HB0S
        LoCRC(192) = &H50S
        LoCRC(193) = &H90S
        LoCRC(194) = &H91S
        LoCRC(195) = &H51S
        LoCRC(196) = &H93S
        LoCRC(197) = &H53S
        LoCRC(198) = &H52S
        LoCRC(199) = &H92S
        LoCRC(200) = &H96S
        LoCRC(201) = &H56S
        LoCRC(202) = &H57S
        LoCRC(203) = &H97S
        LoCRC(204) = &H55S
        LoCRC(205) = &H95S
        LoCRC(206) = &H94S
        LoCRC(207) = &H54S
        LoCRC(208) = &H9CS
        LoCRC(209) = &H5CS
        LoCRC(210) = &H5DS
        LoCRC(211) = &H9DS
        LoCRC(212) = &H5FS
        LoCRC(213) = &H9FS
        LoCRC(214) = &H9ES
        LoCRC(215) = &H5ES
        LoCRC(216) = &H5AS
        LoCRC(217) = &H9AS
        LoCRC(218) = &H9BS
        LoCRC(219) = &H5BS
        LoCRC(220) = &H99S
        LoCRC(221) = &H59S
        LoCRC(222) = &H58S
        LoCRC(223) = &H98S
        LoCRC(224) = &H88S
        LoCRC(225) = &H48S
        LoCRC(226) = &H49S
        LoCRC(227) = &H89S
        LoCRC(228) = &H4BS
        LoCRC(229) = &H8BS
        LoCRC(230) = &H8AS
        LoCRC(231) = &H4AS
        LoCRC(232) = &H4ES
        LoCRC(233) = &H8ES
        LoCRC(234) = &H8FS
        LoCRC(235) = &H4FS
        LoCRC(236) = &H8DS
        LoCRC(237) = &H4DS
        LoCRC(238) = &H4CS
        LoCRC(239) = &H8CS
        LoCRC(240) = &H44S
        LoCRC(241) = &H84S
        LoCRC(242) = &H85S
        LoCRC(243) = &H45S
        LoCRC(244) = &H87S
        LoCRC(245) = &H47S
        LoCRC(246) = &H46S
        LoCRC(247) = &H86S
        LoCRC(248) = &H82S
        LoCRC(249) = &H42S
        LoCRC(250) = &H43S
        LoCRC(251) = &H83S
        LoCRC(252) = &H41S
        LoCRC(253) = &H81S
        LoCRC(254) = &H80S
        LoCRC(255) = &H40S
    End Sub

    ''' <summary>
    ''' Stores the controller and fills the lookup tables before ProcessMessage can be called,
    ''' because both checking requests and building replies depend on the tables.
    ''' </summary>
    Public Sub New(ByVal Ctrlr As clsB310Controller)
        moController = Ctrlr
        Call InitializeCRCTables()
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Drops only this object's reference, whatever the value of disposing. The controller
        ' itself is not disposed here, so whoever passed it in keeps ownership.
        moController = Nothing
    End Sub

    ''' <summary>
    ''' Handles one received frame and returns the reply bytes, or Nothing when no reply should go
    ''' out. That happens for another slave number, a CRC mismatch, a function 16 byte count that
    ''' disagrees with its register count, or any exception. A frame too short for the indices read
    ''' below is one such exception. Functions 3, 6 and 16 are served, and any other function code
    ''' that passes the CRC check gets a five-byte exception reply.
    ''' </summary>
    Public Function ProcessMessage(ByVal Msg() As Byte) As Byte()
        Dim bResp() As Byte
        Dim bCRC() As Byte
        ' Each CalcCRC16 call replaces this array, so after a call it always holds the checksum of
        ' the most recent computation.
        ReDim bCRC(1)
        Try
            Dim Addr As Integer
            Dim Num As Integer
            Dim Data As Integer
            Dim Func As Integer
            Dim MsgLen As Integer
            ' An empty Msg throws on this index and ends in the Catch, giving Nothing.
            If Msg(0) <> miSlaveAddress Then
                If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - Other Address.")
                Return Nothing
            Else
                Func = Msg(1)
                ' Number of bytes the request CRC covers. Functions 3 and 6 use 6: slave,
                ' function, two-byte register and two-byte count or value. Function 16 uses 7 plus
                ' the byte count in Msg(6). For example, a function 16 write of 2 registers has
                ' byte count 4, so MsgLen = 11 and the CRC sits in Msg(11) and Msg(12).
                If Func = 3 Or Func = 6 Then
                    MsgLen = 6  'Func 3 returns header only
                ElseIf Func = 16 Then
                    MsgLen = 7 + Msg(6)
                Else
                    ' Unsupported functions are checked as if 6 bytes preceded the CRC, so they
                    ' only reach the exception reply below when that check passes.
                    MsgLen = 6
                End If
                ' Computed over the request itself, so the comparison below only passes if the
                ' sender used the same tables and byte order.
                Call CalcCRC16(Msg, MsgLen, bCRC)
                ' Msg must hold at least MsgLen + 2 bytes; a shorter frame throws here and ends in
                ' the Catch. The received high byte must sit at MsgLen and the low byte right
                ' after it.
                If Msg(MsgLen) <> bCRC(0) Or Msg(MsgLen + 1) <> bCRC(1) Then
                    If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - bad CRC.")
                    Return Nothing
                Else
                    ' Starting register, big-endian. Msg(2) = 1 and Msg(3) = 4 give 260.
                    Addr = Msg(2) * 256 + Msg(3)

                    If Func = 3 Then
                        ' Register count, big-endian. The reply holds slave, function, byte count,
                        ' two bytes per register and two CRC bytes, hence an upper bound of MsgLen
                        ' + 4, that is MsgLen + 5 elements.
                        Num = Msg(4) * 256 + Msg(5)
                        MsgLen = Num * 2
                        ReDim bResp(MsgLen + 4)
                        bResp(0) = CByte(miSlaveAddress)
                        bResp(1) = 3
                        ' CByte overflows when more than 127 registers are requested (byte count
                        ' above 255). The exception then yields Nothing instead of a reply.
                        bResp(2) = CByte(MsgLen)
                        For I As Integer = 0 To Num - 1
                            ' Masking keeps the low 16 bits, so a field holding -1, such as a
                            ' cleared CascadeFrom, is sent as FF FF. A read that fails inside
                            ' ReadRegister arrives as 0, so the reply still goes out.
                            Data = ReadRegister(Addr + I) And &HFFFF
                            ' High byte first: Data 515 is sent as 02 03.
                            bResp(I * 2 + 3) = CByte(Data \ 256)
                            bResp(I * 2 + 4) = CByte(Data Mod 256)
                        Next
                        ' The checksum covers header and data, MsgLen + 3 bytes, and is appended
                        ' high then low, the same order checked on receipt.
                        Call CalcCRC16(bResp, MsgLen + 3, bCRC)
                        bResp(MsgLen + 3) = bCRC(0)
                        bResp(MsgLen + 4) = bCRC(1)
                    ElseIf Func = 6 Then
                        If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Hex Cmd: " & ByteArrToHex(Msg))
                        ' One register per request, so a float needs two function 6 requests, even
                        ' address first, to be paired by WriteRegister.
                        Data = Msg(4) * 256 + Msg(5)
                        Call WriteRegister(Addr, Data)
                        ' bResp first refers to the same array as Msg. ReDim Preserve then
                        ' allocates a new 8-byte array, so the reply is the first 8 request bytes,
                        ' including the request's own verified CRC. Msg itself is left unchanged.
                        bResp = Msg 'Echos the incoming message
                        ReDim Preserve bResp(7)
                    ElseIf Func = 16 Then 'Func 16...Multiple Word Write
                        If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Hex Cmd: " & ByteArrToHex(Msg))
                        Num = Msg(4) * 256 + Msg(5)
                        ' This check runs after the CRC check, which already used Msg(6) to place
                        ' the CRC. Num 2 with byte count 4 passes; Num 2 with byte count 6 is
                        ' rejected before any register is written.
                        If Msg(6) <> Num * 2 Then
                            If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - bad byte count.")
                            Return Nothing
                        End If
                        ' Registers are written in ascending order, so an even/odd float pair
                        ' inside one request reaches WriteRegister high word first and is
                        ' completed. An odd starting register can only pair with a high word still
                        ' pending from earlier. WriteRegister catches its own exceptions, so a
                        ' failing register neither stops the rest nor changes the success reply.
                        For I As Integer = 0 To Num - 1
                            ' Payload words start at Msg(7), big-endian, two bytes per register.
                            Data = Msg(I * 2 + 7) * 256 + Msg(I * 2 + 8)
                            Call WriteRegister(Addr + I, Data)
                        Next
                        ' The reply echoes slave, function, start register and quantity (6 bytes)
                        ' plus their CRC.
                        ReDim bResp(7)
                        bResp(0) = CByte(miSlaveAddress)
                        bResp(1) = 16
                        bResp(2) = Msg(2)
                        bResp(3) = Msg(3)
                        bResp(4) = Msg(4)
                        bResp(5) = Msg(5)
                        Call CalcCRC16(bResp, 6, bCRC)
                        bResp(6) = bCRC(0)
                        bResp(7) = bCRC(1)
                    Else ' Unknown function, so return error
                        ' Exception reply: slave, function code with 128 added, code 1, then the
                        ' CRC. Function 4, for example, is answered with &H84. Function codes of
                        ' 128 or more make CByte overflow, so those frames end in the Catch and
                        ' get no reply.
                        ReDim bResp(4)
                        If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - Unsupported Function.")
                        bResp(0) = CByte(miSlaveAddress)
                        bResp(1) = CByte(Func + 128)  '*** To indicate an error
                        bResp(2) = 1
                        Call CalcCRC16(bResp, 3, bCRC)
                        bResp(3) = bCRC(0)
                        bResp(4) = bCRC(1)
                    End If
                    Return bResp
                End If
            End If

        Catch ex As Exception
            ' Every failure while parsing, reading or building the reply lands here. It is logged,
            ' and the method falls through to return Nothing, so no response is sent.
            If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Maps one register address to a value by the range tests below, taken in order. Addresses in
    ''' no range, and unlisted offsets inside a table, read as 0. Floats span two registers per
    ''' item. On a little-endian host GetBytes gives the low byte first; the even register returns
    ''' bytes 2 and 3 and the odd register bytes 0 and 1. For example, 1.0 is 00 00 80 3F, so the
    ''' even register reads &amp;H3F80 and the odd one 0. Strings go out one character code per
    ''' register.
    ''' </summary>
    Private Function ReadRegister(ByVal Addr As Integer) As Integer
        Try

            Dim B As Integer
            Dim J As Integer
            Dim byt4x(3) As Byte
            Dim retstring As String
            Dim LpIdx As Integer, L As Integer

            If Addr < 64 Then
                'Read Current Value  for Loop 0 thru 31
                LpIdx = Addr \ 2
                ' Two registers per loop: addresses 6 and 7 both map to loop 3, and 6 carries the
                ' high word.
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CurrValue)
                ' True only for even addresses. Every float branch uses this test, and it works
                ' because each float table starts on an even address.
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 2560 And Addr < 2624 Then
                'Read Current Value  for Loop 0 thru 31
                LpIdx = (Addr - 2560) \ 2
                ' A second window onto the same current values with the same pairing, since 2560
                ' is even; 2563 reads loop 1's low word.
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CurrValue)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 64 And Addr < 128 Then
                'Read SetPointfrom Loops 0 thru 31
                LpIdx = (Addr - 64) \ 2
                ' Same two-register layout. WriteRegister accepts this range too, so a master can
                ' read back a setpoint it wrote, high word at the even address.
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).SetPoint)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 128 And Addr < 192 Then
                'Read Output from Loops 0 thru 31
                LpIdx = (Addr - 128) \ 2
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).OutPercent)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 192 And Addr < 256 Then
                'Rrad Integral Value from Loops 0 thru 31
                LpIdx = (Addr - 192) \ 2
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).Integral)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 384 And Addr < 448 Then
                'Rrad Span Cal Gain from Loops 0 thru 31
                LpIdx = (Addr - 384) \ 2
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CalSpanGain)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 448 And Addr < 512 Then
                'Rrad Zero Standard from Loops 0 thru 31
                LpIdx = (Addr - 448) \ 2
                byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).ZeroStandard)
                If Addr = (Addr \ 2) * 2 Then
                    Return byt4x(2) + (256 * byt4x(3))
                Else
                    Return byt4x(0) + (256 * byt4x(1))
                End If
            ElseIf Addr >= 512 And Addr < 640 Then
                'Rrad Units from Loops 0 thru 31 in 4 reg per loop
                LpIdx = (Addr - 512) \ 4
                ' Four character registers per loop: address 517 is loop 1, character 2. B never
                ' exceeds 4, so longer units only expose their first four characters.
                B = ((Addr - 512) Mod 4) + 1
                retstring = moController.Loops(LpIdx).Units
                ' Mid beyond the end returns an empty string, and Asc of an empty string throws.
                ' Every string in this method is therefore padded to at least its highest
                ' character position before Mid.
                If Len(retstring) < 4 Then
                    retstring = retstring + Space(4 - Len(retstring))
                End If
                Return Asc(Mid(retstring, B, 1))
            ElseIf Addr = 640 Then
                'Read the OIT Lock/Unlocked State
                'Bit 0 Lloop
                If moController.OITLocked Then
                    ' Reads 1 when the controller reports locked and 0 otherwise. Register 641
                    ' lies in no range and reads 0.
                    Return 1
                Else
                    Return 0
                End If
            ElseIf Addr >= 642 And Addr < 674 Then
                'Rrad RawInput from Loops 0 thru 31
                LpIdx = (Addr - 642)
                ' One register per loop in this table and the next two; the loop index is the
                ' address minus the base. Negative integers go out masked to 16 bits by
                ' ProcessMessage.
                Return moController.Loops(LpIdx).RawInput
            ElseIf Addr >= 676 And Addr < 708 Then
                'Rrad Input Offset Percent from Loops 0 thru 31
                LpIdx = (Addr - 676)
                Return moController.Loops(LpIdx).InputOffset
            ElseIf Addr >= 708 And Addr < 740 Then
                'Rrad ShutDown from Loops 0 thru 31
                LpIdx = (Addr - 708)
                ' WriteRegister writes the same field at the same addresses, and a nonzero value
                ' also makes the control-mode text read "ShutDn".
                Return moController.Loops(LpIdx).SupvShutDown
            ElseIf Addr >= 740 And Addr < 1252 Then
                'Rrad Loop Name from Loops To thru 31 in 16 reg per loop
                LpIdx = (Addr - 740) \ 16
                ' Sixteen registers per loop: address 760 is loop 1, character 5.
                B = ((Addr - 740) Mod 16) + 1
                If moController.Loops(LpIdx).Active Then
                    retstring = moController.Loops(LpIdx).LpName
                    ' A name is cut before its first "(" only when that is not the first
                    ' character. "Pump (A)" becomes "Pump " and then is padded to 16; names longer
                    ' than 16 only expose their first 16 characters.
                    L = InStr(retstring, "(")
                    If L > 1 Then
                        retstring = Left(retstring, L - 1)
                    End If
                    If Len(retstring) < 16 Then
                        retstring = retstring + Space(16 - Len(retstring))
                    End If
                Else 'Send generic name for unconfigured/nonactive loops
                    ' Inactive loop 5 reads as "NoLp5" followed by 11 spaces.
                    retstring = "NoLp" & CStr(LpIdx)
                    retstring = retstring + Space(16 - Len(retstring))
                End If
                Return Asc(Mid(retstring, B, 1))

            ElseIf Addr >= 1268 And Addr < 1524 Then
                'Rrad Control Mode from Loops To thru 31 in 8 reg per loop

                Dim theMode As clsB310Loop.ContMode
                Dim iLoopType As Integer
                Dim OutputDevice As Integer

                LpIdx = (Addr - 1268) \ 8
                ' Eight registers per loop: address 1285 is loop 2, character 2. Addresses
                ' 1252-1267 fall in no range and read 0.
                B = ((Addr - 1268) Mod 8) + 1

                ' The mode, loop type and output device are read once here, while the cascade test
                ' below reads the loop again.
                theMode = moController.Loops(LpIdx).ControlMode
                iLoopType = moController.Loops(LpIdx).LoopType
                OutputDevice = moController.Loops(LpIdx).OutputADevice

                ' Order matters. A nonzero SupvShutDown shows "ShutDn" whatever the mode, CM_OFF
                ' comes next, and a loop cascaded from loop 1 to 31 then shows its source loop's
                ' name. Only after those is the mode turned into text. A cascade source of 0, a
                ' negative value or 32 falls through to the mode text.
                If moController.Loops(LpIdx).SupvShutDown <> 0 Then
                    retstring = "ShutDn"
                ElseIf theMode = ContMode.CM_OFF Then
                    retstring = "Off"
                ElseIf (moController.Loops(LpIdx).CascadeFrom > 0) And (moController.Loops(LpIdx).CascadeFrom < 32) Then
                    ' The source loop's full name is used, not the form cut at "(" in the name
                    ' table. Only its first 8 characters are reachable.
                    retstring = moController.Loops(moController.Loops(LpIdx).CascadeFrom).LpName
                ElseIf theMode = ContMode.CM_AUTO Then
                    retstring = "Auto"
                ElseIf theMode = ContMode.CM_FOAM Then
                    retstring = "Foam"
                ElseIf theMode = ContMode.CM_MANUAL Then
                    retstring = "Manual"
                ElseIf theMode = ContMode.CM_WET_ON Then
                    retstring = "WetOn"
                ElseIf theMode = ContMode.CM_WET_OFF Then
                    retstring = "WetOff"
                ElseIf theMode = ContMode.CM_4GAS Then
                    retstring = "4Gas"
                ElseIf theMode = ContMode.CM_O2_ENRH Then
                    retstring = "O2Enrh"
                ElseIf theMode = ContMode.CM_SPARGE Then
                    retstring = "Demand"
                ElseIf theMode = ContMode.CM_MIX Then
                    retstring = "Mix"
                ElseIf theMode = ContMode.CM_COA Then
                    ' In these gas-mixing modes a gas loop reads "Off" when its output device
                    ' matches the number tested (1 here and for NH3OA, 0 for NOA, 0 or 3 for
                    ' O2N2). Every other loop shows the mode label.
                    If (iLoopType = LpType.LT_GAS) And (OutputDevice = 1) Then
                        retstring = "Off"
                    Else
                        retstring = "3Gas"
                    End If
                ElseIf theMode = ContMode.CM_NH3OA Then
                    If (iLoopType = LpType.LT_GAS) And (OutputDevice = 1) Then
                        retstring = "Off"
                    Else
                        retstring = "3Gas"
                    End If
                ElseIf theMode = ContMode.CM_NOA Then
                    If (iLoopType = LpType.LT_GAS) And (OutputDevice = 0) Then
                        retstring = "Off"
                    Else
                        retstring = "3Gas"
                    End If
                ElseIf theMode = ContMode.CM_O2N2 Then
                    If (iLoopType = LpType.LT_GAS) And ((OutputDevice = 0) Or (OutputDevice = 3)) Then
                        retstring = "Off"
                    Else
                        retstring = "2Gas"
                    End If
                ElseIf theMode = ContMode.CM_LVL2_DRY Then
                    retstring = "Lv2Dry"
                ElseIf theMode = ContMode.CM_LVL3_WET Then
                    retstring = "Lv3Wet"
                ElseIf theMode = ContMode.CM_ON Then
                    ' CM_ON is reported with the same text as CM_AUTO, so the text alone cannot
                    ' tell them apart.
                    retstring = "Auto"
                Else
                    ' A mode with no text reads as eight spaces.
                    retstring = Space(8)
                End If
                If Len(retstring) < 8 Then
                    retstring = retstring + Space(8 - Len(retstring))
                End If
                Return Asc(Mid(retstring, B, 1))
            ElseIf Addr >= 2624 And Addr < 2704 Then
                'ReadUnit ID, Version to PLC
                B = Addr - 2624 + 1
                ' Eighty registers, one character each: unit name, unit type label, main version
                ' and control bus version, each cut or padded to 16, then 16 spaces. Address 2640
                ' gives B = 17, the first character of the type label.
                retstring = moController.UnitName
                If Len(retstring) >= 16 Then
                    retstring = Left(retstring, 16)
                Else
                    retstring = retstring & Space(16 - Len(retstring))
                End If
                Dim idstring As String = retstring
                ' Unit type numbers other than 0 to 3 read "Unknown", which fits within the
                ' 16-character field.
                If moController.UnitType = 0 Then
                    retstring = "BF310"
                ElseIf moController.UnitType = 1 Then
                    retstring = "BF415"
                ElseIf moController.UnitType = 2 Then
                    retstring = "BF510"
                ElseIf moController.UnitType = 3 Then
                    retstring = "CGBLU"
                Else
                    retstring = "Unknown"
                End If
                If Len(retstring) >= 16 Then
                    retstring = Left(retstring, 16)
                Else
                    retstring = retstring & Space(16 - Len(retstring))
                End If
                idstring = idstring & retstring
                retstring = moController.MainVersion
                If Len(retstring) >= 16 Then
                    retstring = Left(retstring, 16)
                Else
                    retstring = retstring & Space(16 - Len(retstring))
                End If
                idstring = idstring & retstring
                retstring = moController.ControlBus.Version
                If Len(retstring) >= 16 Then
                    retstring = Left(retstring, 16)
                Else
                    retstring = retstring & Space(16 - Len(retstring))
                End If
                ' The trailing 16 spaces make the string exactly 80 characters, matching the 80
                ' registers, so B never points past the end.
                retstring = idstring & retstring & Space(16)

                Return Asc(Mid(retstring, B, 1))

            ElseIf Addr >= 1536 And Addr < 2560 Then
                'Read 32 integer values from Loop registers
                LpIdx = (Addr - 1536) \ 32
                ' Thirty-two registers per loop. Address 1605 is 69 past the base: loop 2 (69 \
                ' 32) at offset 5, the control mode.
                J = (Addr - 1536) Mod 32
                ' Device and module pairs are packed as device + 256 * module, so device 3 on
                ' module 2 reads 515. Offsets not listed below read 0.
                If J = 0 Then
                    'Read Loop Type
                    Return moController.Loops(LpIdx).LoopType
                ElseIf J = 2 Then
                    'Read Input Device offset 26
                    Return moController.Loops(LpIdx).InputDevice + (moController.Loops(LpIdx).InputModule * 256)
                ElseIf J = 3 Then
                    'Read Input Type offset 27
                    Return moController.Loops(LpIdx).InputType
                ElseIf J = 5 Then
                    'Read Control Mode from offset 29
                    Return CInt(moController.Loops(LpIdx).ControlMode)
                ElseIf J = 6 Then
                    'Read Output Device offset 30
                    Return moController.Loops(LpIdx).OutputADevice + (moController.Loops(LpIdx).OutputModuleA * 256)
                ElseIf J = 7 Then
                    'Read AltOut Device offset 31
                    Return moController.Loops(LpIdx).OutputBDevice + (moController.Loops(LpIdx).OutputModuleB * 256)
                ElseIf J = 8 Then
                    'Read Output Type from offset 32
                    Return moController.Loops(LpIdx).OutputTypeA
                ElseIf J = 9 Then
                    'Read Output Action from offset 33
                    Return moController.Loops(LpIdx).OutputAction
                ElseIf J = 10 Then
                    'Read State of Cascade Enable
                    If moController.Loops(LpIdx).CascadeEnable Then
                        ' Booleans go out as 1 or 0. WriteRegister treats any nonzero value at
                        ' this offset as True.
                        Return 1
                    Else
                        Return 0
                    End If
                ElseIf J = 11 Then
                    'Read ...Cascade From offset 43
                    Return moController.Loops(LpIdx).CascadeFrom
                ElseIf J = 15 Then
                    'Read Duty Cycle Period from offset 47
                    Return moController.Loops(LpIdx).PWMPeriod
                ElseIf J = 16 Then
                    'Read Aux Output Device offset 48
                    Return moController.Loops(LpIdx).AuxOutputDevice + (moController.Loops(LpIdx).AuxOutputModule * 256)
                ElseIf J = 18 Then
                    'Read Aux Output Type from offset 50
                    Return moController.Loops(LpIdx).AuxOutType
                ElseIf J = 21 Then
                    'Read Pump Mode from offset 53
                    Return moController.Loops(LpIdx).PumpMode
                ElseIf J = 22 Then
                    'Read Pump Assignof offset 54
                    Return moController.Loops(LpIdx).PumpAssign
                ElseIf J = 23 Then
                    'Read State of Cascade Linear
                    If moController.Loops(LpIdx).CascLinear Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            ElseIf Addr >= 2816 And Addr < 4096 Then
                'Read 32 integer values from Loop registers of Floats
                LpIdx = (Addr - 2816) \ 40
                ' Forty registers per loop, 20 float slots, J being the slot. Address 2946 is 130
                ' past the base: loop 3 (130 \ 40), slot 10 \ 2 = 5, proportional gain. Being
                ' even, it returns the high word. Slot 19 has no field and reads 0.
                J = ((Addr - 2816) Mod 40) \ 2
                If J = 0 Then
                    'Read Filter Gain into registers 0-39
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).FilterGain)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 1 Then
                    'Read Filter Band from loops  into registers 40-79
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).FilterBand)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 2 Then
                    'Read Deadband from loops  into registers 80-119
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).DeadBand)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 3 Then
                    'Read Setpoint Low Limit from loops  into registers 120-159
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).SPLowLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 4 Then
                    'Read Setpoint High Limit from loops  into registers 160-199
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).SPHighLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 5 Then
                    'Read Proportional Gain from loops into registers 200-239
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).PGain)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 6 Then
                    'Read Integral Gain from loops into registers 240-279
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).IGain)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 7 Then
                    'Read Differential Gain from loops into registers 280-319
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).DGain)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 8 Then
                    'Read Cascade Gain from loops into registers 320-359
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CascadeGain)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If

                ElseIf J = 9 Then
                    'Read Cascade Offset from loops into registers 360-399
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CascadeOffset)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 10 Then
                    ' Read Abs Low Limit into registers 400-439
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).ABSLowLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 11 Then
                    'Read Abs High Limit from loops into registers 440-479
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).ABSHighLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 12 Then
                    'Read Normalizing Constant from COA loops into registers 480-519
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).NormConst)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 13 Then
                    'Read Cascade Linearity from loops into registers 520-559
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CascadeLinearity)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 14 Then
                    'Read Cascade LO Lim from loops into registers 560-599
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CascadeLoLim)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 15 Then
                    'Read Cascade HI Lim from loops into registers 600-639
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).CascadeHiLim)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 16 Then
                    'Read Cal Flow Rate from loops into registers 640-679
                    byt4x = System.BitConverter.GetBytes(CSng(moController.Loops(LpIdx).PumpCalFlowRate))
                    ' CSng makes GetBytes return the four-byte Single image the two-register split
                    ' expects, the same size as every other slot.
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 17 Then
                    'Read Total Flow Rate from loops into Registers 680-719
                    byt4x = System.BitConverter.GetBytes(CSng(moController.Loops(LpIdx).PumpTotalFlowRate))
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                ElseIf J = 18 Then
                    'Read Output Multiplier from loops into Registers 720-759
                    byt4x = System.BitConverter.GetBytes(moController.Loops(LpIdx).OutputMult)
                    If Addr = (Addr \ 2) * 2 Then
                        Return byt4x(2) + (256 * byt4x(3))
                    Else
                        Return byt4x(0) + (256 * byt4x(1))
                    End If
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
        ' Reached only after a caught exception; Nothing as an Integer is 0, so a failed read
        ' looks like a zero register.
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies one 16-bit value to the writable part of the register map: the lock flag at 640,
    ''' setpoints, shutdown values, some integer settings at 1536-2559 and the float table at
    ''' 2816-4095. Writes elsewhere are ignored. Most settings change only when the new value
    ''' differs from the current one, and are then persisted through ScadaPort.SaveDBValue. When one
    ''' write makes several SaveDBValue calls, only the last passes True. Exceptions are logged and
    ''' swallowed.
    ''' </summary>
    Private Sub WriteRegister(ByVal Addr As Integer, ByVal Data As Integer)
        Try

            Dim B As Integer
            Dim J As Integer
            Dim byt4ch(3) As Byte

            If Addr = 640 Then
                'Write the OIT Lock/Unlocked State
                If Data = 0 Then
                    ' Any nonzero value locks, and only 0 unlocks.
                    moController.OITLocked = False
                Else
                    moController.OITLocked = True
                End If
            ElseIf Addr >= 64 And Addr < 128 Then
                'Write SetPointfrom Loops To thru 31
                B = (Addr - 64) \ 2
                ' The even register of a setpoint pair only stores its word as the pending high
                ' word; the loop is not changed until the matching odd register arrives.
                If Addr = (Addr \ 2) * 2 Then
                    WrRegData = Data
                    WrRegAddr = Addr
                Else
                    ' Not (x <> y) means Addr - 1 = WrRegAddr: the last float register written was
                    ' this pair's even half.
                    If Not ((Addr - 1) <> WrRegAddr) Then
                        ' Bytes are rebuilt in the order ReadRegister splits them: the odd
                        ' register's word is the low half, the stored even word the high half.
                        ' Even &H3F80 followed by odd 0 gives 00 00 80 3F, which is 1.0. Request
                        ' data is 0..65535, so each CByte fits.
                        byt4ch(0) = CByte(Data Mod 256)
                        byt4ch(1) = CByte(Data \ 256)
                        byt4ch(2) = CByte(WrRegData Mod 256)
                        byt4ch(3) = CByte(WrRegData \ 256)
                        Dim sp As Single = System.BitConverter.ToSingle(byt4ch, 0)
                        ' The setpoint is set on the loop and logged; this branch makes no
                        ' ScadaPort call.
                        moController.Loops(B).SetPoint = sp
                        If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus change setpoint loop " & CStr(B) & " Setpoint " & CStr(sp))
                    End If
                    ' Set after every odd write, paired or not, so a second odd write without a
                    ' new even write is ignored.
                    WrRegAddr = Addr
                End If
            ElseIf Addr >= 708 And Addr < 740 Then
                'Write ShutDownfor Loops To thru 31
                B = (Addr - 708)
                ' Stored as received, 0..65535; ReadRegister returns it unchanged from the same
                ' address.
                moController.Loops(B).SupvShutDown = Data
            ElseIf Addr >= 1536 And Addr < 2560 Then
                ' Same 32-registers-per-loop layout as ReadRegister. Only offsets 5, 9, 10, 11,
                ' 15, 21, 22 and 23 are handled; writes to other offsets change nothing.
                B = (Addr - 1536) \ 32
                J = (Addr - 1536) Mod 32
                If J = 5 Then
                    'Save Control Mode
                    If CInt(moController.Loops(B).ControlMode) <> Data Then
                        ' For a gas loop every other gas loop in 0..31 takes the same mode and is
                        ' saved with False. Loop B is set and saved with True last.
                        If moController.Loops(B).LoopType = clsB310Loop.LpType.LT_GAS Then
                            'If it is gas loop then change the mode for all other
                            'gas loops in the system as all gases have the same mode.
                            For GasIdx As Integer = 0 To 31
                                If (moController.Loops(GasIdx).LoopType = clsB310Loop.LpType.LT_GAS) And (GasIdx <> B) Then
                                    moController.Loops(GasIdx).ControlMode = CType(Data, ContMode)
                                    Call ScadaPort.SaveDBValue(moController, GasIdx, "ControlMode", Data, False)
                                End If
                            Next
                            moController.Loops(B).ControlMode = CType(Data, ContMode)
                            Call ScadaPort.SaveDBValue(moController, B, "ControlMode", Data, True)
                        ElseIf moController.Loops(B).GetMixLoopGas(B) >= 0 Then
                            'Change the mode for all other Mixloops that is assigned to the 
                            'same gas as this Mix loop is assigned to.
                            For GasIdx As Integer = 0 To 31
                                ' Each loop is asked for its gas with its own index, and every
                                ' loop reporting the same gas as loop B follows it. The branch is
                                ' taken only when loop B's own value is 0 or more.
                                If (moController.Loops(GasIdx).GetMixLoopGas(GasIdx) = moController.Loops(B).GetMixLoopGas(B)) And (GasIdx <> B) Then
                                    moController.Loops(GasIdx).ControlMode = CType(Data, ContMode)
                                    Call ScadaPort.SaveDBValue(moController, GasIdx, "ControlMode", Data, False)
                                End If
                            Next
                            moController.Loops(B).ControlMode = CType(Data, ContMode)
                            Call ScadaPort.SaveDBValue(moController, B, "ControlMode", Data, True)
                        ElseIf moController.Loops(B).LoopType = clsB310Loop.LpType.LT_FS_PUMP Or moController.Loops(B).LoopType = clsB310Loop.LpType.LT_VSPUMP Then
                            Select Case Data
                                Case clsB310Loop.ContMode.CM_OFF
                                    moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_OFF
                                Case clsB310Loop.ContMode.CM_MANUAL
                                    'Depending on Pump Assign, set the mode
                                    Select Case moController.Loops(B).PumpAssign
                                        ' MANUAL follows the current pump assignment: 0 to 2 give
                                        ' plain manual, 6 gives VOLADD, 7 gives VOLHRV. Any other
                                        ' assignment leaves the mode unchanged.
                                        Case 0, 1, 2
                                            moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_MANUAL
                                        Case 6
                                            moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_VOLADD
                                        Case 7
                                            moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_VOLHRV
                                    End Select
                                Case clsB310Loop.ContMode.CM_VOLADD
                                    'Change to Vol Assign and Set Pump Assign
                                    moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_VOLADD
                                    ' Picking volume add or return also sets the pump assignment
                                    ' to 6 or 7, the same pairing the MANUAL case reads back.
                                    moController.Loops(B).PumpAssign = 6
                                    Call ScadaPort.SaveDBValue(moController, B, "PumpAsgn", "6", False)
                                Case clsB310Loop.ContMode.CM_VOLHRV
                                    'Change to Vol Return and Set Pump Assign
                                    moController.Loops(B).ControlMode = clsB310Loop.ContMode.CM_VOLHRV
                                    moController.Loops(B).PumpAssign = 7
                                    Call ScadaPort.SaveDBValue(moController, B, "PumpAsgn", "7", False)
                            End Select
                            ' Saved as the resulting mode number in text form, after any PumpAsgn
                            ' save above.
                            Call ScadaPort.SaveDBValue(moController, B, "ControlMode", CStr(CInt(moController.Loops(B).ControlMode)), True)
                        Else
                            moController.Loops(B).ControlMode = CType(Data, ContMode)
                            Call ScadaPort.SaveDBValue(moController, B, "ControlMode", Data, True)
                        End If
                    End If
                ElseIf J = 9 Then
                    'Save Output Action
                    If CInt(moController.Loops(B).OutputAction) <> Data Then
                        ' Only the listed Action values are assigned to the loop; the save below
                        ' records Data as received.
                        Select Case Data
                            Case clsB310Loop.Action.AC_DIRECT
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_DIRECT
                            Case clsB310Loop.Action.AC_DIRECT_W_EN
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_DIRECT_W_EN
                            Case clsB310Loop.Action.AC_REVERSE
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_REVERSE
                            Case clsB310Loop.Action.AC_CENTER_OFF
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_CENTER_OFF
                            Case clsB310Loop.Action.AC_2CH_DIRECT
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_2CH_DIRECT
                            Case clsB310Loop.Action.AC_2CH_COMP
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_2CH_COMP
                            Case clsB310Loop.Action.AC_2CH_OVERLP
                                moController.Loops(B).OutputAction = clsB310Loop.Action.AC_2CH_OVERLP
                        End Select
                        Call ScadaPort.SaveDBValue(moController, B, "OutputAction", Data, True)
                    End If
                ElseIf J = 10 Then
                    'Write Cascade Enable
                    If Data <> 0 And moController.Loops(B).CascadeEnable = False Then
                        ' Acts only on a change of state. Any nonzero value enables, 0 disables,
                        ' and Data is what gets saved.
                        moController.Loops(B).CascadeEnable = True
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeEnable", Data, True)
                    ElseIf Data = 0 And moController.Loops(B).CascadeEnable = True Then
                        moController.Loops(B).CascadeEnable = False
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeEnable", Data, True)
                    End If
                ElseIf J = 11 Then
                    'Write Cascade From
                    If moController.Loops(B).CascadeFrom <> Data Then
                        ' Stored as received. ReadRegister's mode text shows a source loop's name
                        ' only for values 1 to 31.
                        moController.Loops(B).CascadeFrom = Data
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeFrom", Data, True)
                    End If
                ElseIf J = 15 Then
                    'Write Duty Cycle Period
                    If moController.Loops(B).PWMPeriod <> Data Then
                        moController.Loops(B).PWMPeriod = Data
                        Call ScadaPort.SaveDBValue(moController, B, "PWMPeriod", Data, True)
                    End If
                ElseIf J = 21 Then
                    'Write Pump Mode
                    If moController.Loops(B).PumpMode <> Data Then
                        ' Also copies the number into ControlMode, and only ControlMode is saved.
                        moController.Loops(B).PumpMode = Data
                        moController.Loops(B).ControlMode = CType(Data, ContMode)
                        Call ScadaPort.SaveDBValue(moController, B, "ControlMode", Data, True)
                    End If
                ElseIf J = 22 Then
                    'Write Pump Assignof
                    If moController.Loops(B).PumpAssign <> Data Then
                        ' On a new assignment the loop is first detached from its cascade source
                        ' and input device, then the defaults for the assignment are applied.
                        ' Whatever happens in here, the assignment and all cascade-related
                        ' settings are saved afterwards.
                        Try
                            Dim NewAssign As Integer = Data
                            'first we should turn off other assign..but we will leave it to user.
                            moController.Loops(B).CascadeFrom = -1
                            ' With CascadeFrom at -1 and cascading off, any assignment below that
                            ' finds no source leaves the loop detached.
                            moController.Loops(B).CascadeEnable = False
                            moController.Loops(B).ReleaseInputDevice()
                            moController.Loops(B).PumpAssign = NewAssign

                            'Based on this loop assignment, we must set up the recommended default loop features
                            Select Case NewAssign
                                Case 0
                                    'No Assignment
                                    moController.Loops(B).OutputMult = 100
                                ' Assignments 1 and 2 cascade from the lowest-index pH loop
                                ' flagged Primary, linear over 0-100 with zero offset. They differ
                                ' only in gain, -1 for 1 and +1 for 2. With no such loop, the
                                ' reset values above remain.
                                Case 1
                                    Dim Cnt As Integer
                                    For Cnt = 0 To 31
                                        If moController.Loops(Cnt).LoopType = clsB310Loop.LpType.LT_PH Then
                                            If moController.Loops(Cnt).Primary = True Then
                                                moController.Loops(B).CascadeFrom = Cnt
                                                moController.Loops(B).CascadeLoLim = 0.0
                                                moController.Loops(B).CascadeHiLim = 100
                                                moController.Loops(B).CascadeOffset = 0.0
                                                moController.Loops(B).CascadeGain = -1
                                                moController.Loops(B).CascadeEnable = True
                                                moController.Loops(B).CascLinear = True
                                                Exit For
                                            End If
                                        End If
                                    Next

                                Case 2
                                    Dim Cnt As Integer
                                    For Cnt = 0 To 31
                                        If moController.Loops(Cnt).LoopType = clsB310Loop.LpType.LT_PH Then
                                            If moController.Loops(Cnt).Primary = True Then
                                                moController.Loops(B).CascadeFrom = Cnt
                                                moController.Loops(B).CascadeLoLim = 0.0
                                                moController.Loops(B).CascadeHiLim = 100
                                                moController.Loops(B).CascadeOffset = 0.0
                                                moController.Loops(B).CascadeGain = 1
                                                moController.Loops(B).CascadeEnable = True
                                                moController.Loops(B).CascLinear = True
                                                Exit For
                                            End If
                                        End If
                                    Next

                                ' Assignments 3 to 5 use source 32, outside loop indices 0-31.
                                ' Unless the loop is OFF, they force the matching mode: FOAM,
                                ' WET_ON or LVL2_DRY.
                                Case 3
                                    moController.Loops(B).OutputMult = 100
                                    moController.Loops(B).CascadeFrom = 32
                                    moController.Loops(B).CascadeEnable = True
                                    moController.Loops(B).CascLinear = True
                                    If moController.Loops(B).ControlMode <> ContMode.CM_OFF Then
                                        'Why are we doing this???
                                        moController.Loops(B).ControlMode = ContMode.CM_FOAM
                                    End If

                                Case 4
                                    moController.Loops(B).OutputMult = 100
                                    moController.Loops(B).CascadeFrom = 32
                                    moController.Loops(B).CascadeEnable = True
                                    moController.Loops(B).CascLinear = True
                                    If moController.Loops(B).ControlMode <> ContMode.CM_OFF Then
                                        'Why are we doing this???
                                        moController.Loops(B).ControlMode = ContMode.CM_WET_ON
                                    End If

                                Case 5
                                    moController.Loops(B).OutputMult = 100
                                    moController.Loops(B).CascadeFrom = 32
                                    moController.Loops(B).CascadeEnable = True
                                    moController.Loops(B).CascLinear = True
                                    If moController.Loops(B).ControlMode <> ContMode.CM_OFF Then
                                        'Why are we doing this???
                                        moController.Loops(B).ControlMode = ContMode.CM_LVL2_DRY
                                    End If

                                ' Other values keep only the reset done before this Select.
                                Case Else
                                    ' Unknown option so leave it as it is but you should not be here

                            End Select

                        Catch ex As Exception
                            ' A failure while applying defaults is logged and does not stop the
                            ' assignment and the saves below.
                            If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
                        End Try


                        ' Assigned again so the new value holds even if an exception hit before
                        ' the first assignment.
                        moController.Loops(B).PumpAssign = Data
                        'With the changes above, we must write all settings to DB
                        Call ScadaPort.SaveDBValue(moController, B, "OutputMult", CStr(moController.Loops(B).OutputMult), False)
                        ' Every cascade-related setting is saved whether or not this assignment
                        ' changed it. Each save passes False except the final PumpAsgn save.
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeOffset", CStr(moController.Loops(B).CascadeOffset), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeGain", CStr(moController.Loops(B).CascadeGain), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeHighLimit", CStr(moController.Loops(B).CascadeHiLim), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeLowLimit", CStr(moController.Loops(B).CascadeLoLim), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeEnable", CStr(moController.Loops(B).CascadeEnable), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeLinear", CStr(moController.Loops(B).CascLinear), False)
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeFrom", CStr(moController.Loops(B).CascadeFrom), False)
                        Call ScadaPort.SaveDBValue(moController, B, "ControlMode", CStr(CInt(moController.Loops(B).ControlMode)), False)
                        Call ScadaPort.SaveDBValue(moController, B, "PumpAsgn", CStr(Data), True)
                    End If
                ElseIf J = 23 Then
                    'Write Cascade Linear
                    If Data <> 0 And moController.Loops(B).CascLinear = False Then
                        ' Same transition rule as Cascade Enable: nonzero sets the flag, 0 clears
                        ' it, and only a change is saved.
                        moController.Loops(B).CascLinear = True
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeLinear", Data, True)
                    ElseIf Data = 0 And moController.Loops(B).CascLinear = True Then
                        moController.Loops(B).CascLinear = False
                        Call ScadaPort.SaveDBValue(moController, B, "CascadeLinear", Data, True)
                    End If
                End If
            ElseIf Addr >= 2816 And Addr < 4096 Then
                'Write 32 integer values from Loops To thru 31
                B = (Addr - 2816) \ 40
                ' Same 40-register, 20-slot layout as ReadRegister. Values are reassembled from
                ' two registers through WrRegData/WrRegAddr exactly like setpoints. Each slot is
                ' stored and saved only when the rebuilt value differs from the current one.
                J = ((Addr - 2816) Mod 40) \ 2
                ' The even register only records the high word and its address.
                If Addr = (Addr \ 2) * 2 Then
                    WrRegData = Data
                    WrRegAddr = Addr
                Else
                    ' The low word completes a float only when its even partner was the last float
                    ' register written, including one written in the setpoint range.
                    If Not ((Addr - 1) <> WrRegAddr) Then
                        byt4ch(0) = CByte(Data Mod 256)
                        byt4ch(1) = CByte(Data \ 256)
                        byt4ch(2) = CByte(WrRegData Mod 256)
                        byt4ch(3) = CByte(WrRegData \ 256)
                        Dim sp As Single = System.BitConverter.ToSingle(byt4ch, 0)
                        ' Writing 1.0 as loop 3's proportional gain takes &H3F80 at address 2946,
                        ' then 0 at 2947.
                        If J = 0 Then
                            'Write Filter Gain from registers 0-39
                            If moController.Loops(B).FilterGain <> sp Then
                                moController.Loops(B).FilterGain = sp
                                Call ScadaPort.SaveDBValue(moController, B, "FilterGain", sp, True)
                            End If
                        ElseIf J = 1 Then
                            'Write Filter Band from loops  into registers 40-79
                            If moController.Loops(B).FilterBand <> sp Then
                                moController.Loops(B).FilterBand = sp
                                Call ScadaPort.SaveDBValue(moController, B, "FilterBand", sp, True)
                            End If

                        ElseIf J = 2 Then
                            'Write Deadband from loops  into registers 80-119
                            If moController.Loops(B).DeadBand <> sp Then
                                moController.Loops(B).DeadBand = sp
                                Call ScadaPort.SaveDBValue(moController, B, "Deadband", sp, True)
                            End If
                        ElseIf J = 3 Then
                            'Write Setpoint Low Limit from loops  into registers 120-159
                            If moController.Loops(B).SPLowLimit <> sp Then
                                moController.Loops(B).SPLowLimit = sp
                                Call ScadaPort.SaveDBValue(moController, B, "SetpointLowLimit", sp, True)
                            End If

                        ElseIf J = 4 Then
                            'Write Setpoint High Limit from loops  into registers 160-199
                            If moController.Loops(B).SPHighLimit <> sp Then
                                moController.Loops(B).SPHighLimit = sp
                                Call ScadaPort.SaveDBValue(moController, B, "SetpointHighLimit", sp, True)
                            End If

                        ElseIf J = 5 Then
                            'Write Proportional Gain from loops into registers 200-239
                            If moController.Loops(B).PGain <> sp Then
                                moController.Loops(B).PGain = sp
                                Call ScadaPort.SaveDBValue(moController, B, "PGain", sp, True)
                            End If

                        ElseIf J = 6 Then
                            'Write Integral Gain from loops into registers 240-279
                            If moController.Loops(B).IGain <> sp Then
                                moController.Loops(B).IGain = sp
                                Call ScadaPort.SaveDBValue(moController, B, "IGain", sp, True)
                            End If

                        ElseIf J = 7 Then
                            'Write Differential Gain from loops into registers 280-319
                            If moController.Loops(B).DGain <> sp Then
                                moController.Loops(B).DGain = sp
                                Call ScadaPort.SaveDBValue(moController, B, "DGain", sp, True)
                            End If
                        ElseIf J = 8 Then
                            'Write Cascade Gain from loops into registers 320-359
                            If moController.Loops(B).CascadeGain <> sp Then
                                moController.Loops(B).CascadeGain = sp
                                Call ScadaPort.SaveDBValue(moController, B, "CascadeGain", sp, True)
                            End If
                        ElseIf J = 9 Then
                            'Write Cascade Offset from loops into registers 360-399
                            If moController.Loops(B).CascadeOffset <> sp Then
                                moController.Loops(B).CascadeOffset = sp
                                Call ScadaPort.SaveDBValue(moController, B, "CascadeOffset", sp, True)
                            End If
                        ElseIf J = 10 Then
                            ' Write Abs Low Limit into registers 400-439
                            If moController.Loops(B).ABSLowLimit <> sp Then
                                moController.Loops(B).ABSLowLimit = sp
                                Call ScadaPort.SaveDBValue(moController, B, "ABSLow", sp, True)
                            End If
                        ElseIf J = 11 Then
                            'Write Abs High Limit from loops into registers 440-479
                            If moController.Loops(B).ABSHighLimit <> sp Then
                                moController.Loops(B).ABSHighLimit = sp
                                Call ScadaPort.SaveDBValue(moController, B, "ABSHigh", sp, True)
                            End If
                        ElseIf J = 12 Then
                            'Write Normalizing Constant from COA loops into registers 480-519
                            If moController.Loops(B).NormConst <> sp Then
                                moController.Loops(B).NormConst = sp
                                Call ScadaPort.SaveDBValue(moController, B, "NormConst", sp, True)
                            End If
                        ElseIf J = 13 Then
                            'Write Cascade Linearity from loops into registers 520-559
                            If moController.Loops(B).CascadeLinearity <> sp Then
                                moController.Loops(B).CascadeLinearity = sp
                                ' Any linearity other than exactly 1.0 clears the cascade-linear
                                ' flag, while 1.0 leaves it as it was. This slot makes no
                                ' SaveDBValue call; only agitation loops persist it, through the
                                ' control ini and calibration calls below.
                                If sp <> 1.0 Then
                                    'Reset the cascade linearity enable 
                                    moController.Loops(B).CascLinear = False
                                End If
                                'Changing linearity should change DO_AGIT_CASCADE_LINEARITY to Control section of board.ini value.
                                If moController.Loops(B).LoopType = clsB310Loop.LpType.LT_AGIT Then
                                    Call ScadaPort.SaveControlIniValue(moController, "DOAgitCascLinearity", CStr(sp))
                                    Call ScadaPort.SaveCalibrationValue(moController, "CONTROLLER", "DOAgitCascLinearity", CStr(sp))
                                End If
                            End If

                        ElseIf J = 14 Then
                            'Write Cascade LO Lim from loops into registers 560-599
                            If moController.Loops(B).CascadeLoLim <> sp Then
                                moController.Loops(B).CascadeLoLim = sp
                                Call ScadaPort.SaveDBValue(moController, B, "CascadeLowLimit", sp, True)
                            End If

                        ElseIf J = 15 Then
                            'Write Cascade HI Lim from loops into registers 600-639
                            If moController.Loops(B).CascadeHiLim <> sp Then
                                moController.Loops(B).CascadeHiLim = sp
                                Call ScadaPort.SaveDBValue(moController, B, "CascadeHighLimit", sp, True)
                            End If

                        ElseIf J = 16 Then
                            'Write Cal Flow Rate from loops into registers 640-679
                            If moController.Loops(B).PumpCalFlowRate <> sp Then
                                moController.Loops(B).PumpCalFlowRate = sp
                                Call ScadaPort.SaveDBValue(moController, B, "CalFlowRate", sp, True)
                                ' Also stored as a calibration value under the loop's current
                                ' name, after the database save.
                                Call ScadaPort.SaveCalibrationValue(moController, moController.Loops(B).LpName, "CalFlowRate", sp)
                            End If

                        ElseIf J = 17 Then
                            'Write Total Flow Rate from loops into Registers 680-719
                            If moController.Loops(B).PumpTotalFlowRate <> sp Then
                                moController.Loops(B).PumpTotalFlowRate = sp
                                Call ScadaPort.SaveDBValue(moController, B, "TotalFlowRate", sp, True)
                            End If

                        ElseIf J = 18 Then
                            'Write Output Multiplier from loops into Registers 720-759
                            If moController.Loops(B).OutputMult <> sp Then
                                moController.Loops(B).OutputMult = sp
                                Call ScadaPort.SaveDBValue(moController, B, "OutputMult", sp, True)
                            End If
                        End If
                    End If
                    ' Runs after every odd write in this range, matched or not, for the same
                    ' reason as in the setpoint branch.
                    WrRegAddr = Addr
                End If
            End If
        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Formats bytes for the debug log as hex values, each followed by a space, without zero
    ''' padding. {1, 6, 0, 10} gives "1 6 0 A ".
    ''' </summary>
    Private Function ByteArrToHex(ByVal bArr() As Byte) As String
        Dim I As Integer
        Dim RetStr As String = ""
        ' For an empty array UBound is -1, the loop does not run, and the result is an empty
        ' string.
        For I = 0 To UBound(bArr)
            RetStr = RetStr & Hex(bArr(I)) & " "
        Next
        Return RetStr
    End Function


End Class
