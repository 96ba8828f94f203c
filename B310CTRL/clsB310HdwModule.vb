' Represents one plug-in I/O module as two byte buffers, one for inputs and one for outputs, plus
' tables that record which loop owns each input and output channel. The constructor picks the
' module kind from its slot index and sizes the buffers and channel tables to fit. SetInputs,
' SetOutputs and SetInfo then replace the buffers or the info string. The typed properties decode
' 16-bit little-endian words, or a byte-swapped Single, from the input buffer, and the Set methods
' write clamped values into the output buffer. One unnamed Mutex guards the buffers and the info
' string across threads. Loops claim channels with the Assign methods and give them back with the
' Free methods, and OverrideSPWM pins a channel so that SetSPWM leaves it alone until ReleaseSPWM.
Option Strict Off
Option Explicit On
Public Class clsB310HdwModule
    Implements System.IDisposable

    ''' <summary>
    ''' Only module type 0 uses this value: DigitalOutputCfg writes it as a byte into output byte 2.
    ''' Zero is also what the freshly zeroed buffer holds, so the constructor's GasMix8 default
    ''' already matches the buffer.
    ''' </summary>
    Public Enum DOUT_CFG
        DOUT_GasMix8 = 0
        DOUT_GasMix4 = 1
        DOUT_32Out = 2
    End Enum

    ''' <summary>
    ''' One input channel slot. DevType is fixed by the constructor. LpAssgn is -1 while the slot is
    ''' free and holds the claiming loop number otherwise. LpDevice keeps the string given at claim
    ''' time and is reset to "" when the slot is freed.
    ''' </summary>
    Public Structure InpDev
        Public DevType As clsB310Loop.InType
        Public LpAssgn As Integer
        Public LpDevice As String
    End Structure

    ''' <summary>
    ''' Output counterpart of InpDev, with the same rules. DevType also selects how FreeOutputDevice
    ''' resets the channel.
    ''' </summary>
    Public Structure OutDev
        Public DevType As clsB310Loop.OutType
        Public LpAssgn As Integer
        Public LpDevice As String
    End Structure

    ''' <summary>
    ''' The same kernel routine is declared twice with different ByRef types. This lets a Single and
    ''' the first element of a Byte array both be passed by address. With Length 4 it copies the raw
    ''' bytes with no numeric conversion.
    ''' </summary>
    Private Declare Sub CpySngToByte Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Byte, ByRef Source As Single, ByVal Length As IntPtr)
    Private Declare Sub CpyByteToSng Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As Byte, ByVal Length As IntPtr)

    Private mbActive As Boolean
    Private mbHasInputs As Boolean
    Private mbHasOutputs As Boolean
    ''' <summary>
    ''' Error, retry and good counters are plain fields written by both the public properties and
    ''' the Friend Set methods. They are not protected by mMutex.
    ''' </summary>
    Private miErrorCount As Integer
    Private miRetryCount As Integer
    Private miGoodCount As Integer
    ''' <summary>
    ''' Every decode and encode member switches on this code. Several slot indexes share a code: 1
    ''' and 6 give 1, 5 and 7 give 5, 8 to 11 give 8, and slot 4 gives 6.
    ''' </summary>
    Private miModType As Integer
    ''' <summary>
    ''' Marks the second of two modules that share a type code. Inside this class its only effect is
    ''' the +4 added in ModID.
    ''' </summary>
    Private mbAuxModule As Boolean

    ''' <summary>
    ''' Raw input and output images. The constructor sets their sizes per type, SetInputs and
    ''' SetOutputs swap in whole new arrays, and the Set methods write bytes in place. Every access
    ''' except TMFCByte and the UBound checks goes through mMutex.
    ''' </summary>
    Private mabInput() As Byte
    Private mabOutput() As Byte

    Private msName As String
    Private msModInfo As String

    Private mtInAssignments() As InpDev
    Private mtOutAssignments() As OutDev
    ''' <summary>
    ''' One flag per channel number, indexed the same way as SetSPWM. Module type 0 uses entries 2
    ''' to 9 of its ten, and type 3 has eight entries from the start.
    ''' </summary>
    Private mbOutOverrides() As Boolean

    ''' <summary>
    ''' Holds the last three percentages written through ProbeSensitivity, clamped to 0..100. The
    ''' getter returns these cached values and never reads them from the input buffer.
    ''' </summary>
    Private mfProbeSens(2) As Single

    ''' <summary>
    ''' Guards mabInput, mabOutput and msModInfo. A Mutex is owned by the thread that takes it and
    ''' can be re-entered by that thread.
    ''' </summary>
    Private mMutex As System.Threading.Mutex
    ''' <summary>
    ''' Only SetInfo sets this, and only for module type 3. For every other module it stays 0.
    ''' </summary>
    Private mfFWRev As Single

    Private meOutputCfg As DOUT_CFG

    Private moController As clsB310Controller

    Public ReadOnly Property ModuleName() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Active() As Boolean
        Get
            Return mbActive
        End Get
    End Property

    ''' <summary>
    ''' Returns a value only for type 5 modules, and only while the input array has exactly 17
    ''' bytes. A shorter array passed to SetInputs makes this return 0. It reads byte 16, which
    ''' AnalogIn never touches.
    ''' </summary>
    Public ReadOnly Property TMFCByte() As Byte
        Get
            If ModType = 5 Then
                If UBound(mabInput) = 16 Then
                    Return mabInput(16)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property HasInputs() As Boolean
        Get
            Return mbHasInputs
        End Get
    End Property

    Public ReadOnly Property HasOutputs() As Boolean
        Get
            Return mbHasOutputs
        End Get
    End Property

    Public ReadOnly Property ModType() As Integer
        Get
            Return miModType
        End Get
    End Property

    ''' <summary>
    ''' Puts the type code in the high nibble and adds 4 for the aux module. For example, type 5
    ''' main gives 80, type 5 aux gives 84, type 1 aux gives 20 and type 6 gives 96. Type 8 returns
    ''' 8 directly instead of 8*16.
    ''' </summary>
    Public ReadOnly Property ModID() As Byte
        Get
            Dim bVal As Byte

            If miModType = 8 Then
                Return 8
            End If

            bVal = CByte(miModType * 16)

            If mbAuxModule Then bVal = bVal + 4

            Return bVal
        End Get
    End Property

    Public ReadOnly Property FWRev() As Single
        Get
            Return mfFWRev
        End Get
    End Property

    ''' <summary>
    ''' Takes the lock because SetInfo replaces msModInfo while holding the same mutex.
    ''' </summary>
    Public ReadOnly Property ModInfo() As String
        Get

            mMutex.WaitOne()
            ModInfo = msModInfo
            mMutex.ReleaseMutex()

        End Get
    End Property

    ''' <summary>
    ''' The setter stores the setting for any module, but only type 0 mirrors it into output byte 2.
    ''' That byte sits between FPWM channel 0 (bytes 0-1) and the first SPWM channel (bytes 4-7).
    ''' The write is not locked.
    ''' </summary>
    Public Property DigitalOutputCfg() As DOUT_CFG
        Get
            Return meOutputCfg
        End Get
        Set(ByVal Value As DOUT_CFG)
            meOutputCfg = Value
            If miModType = 0 Then mabOutput(2) = CByte(meOutputCfg)
        End Set
    End Property

    Public ReadOnly Property RetryCount() As Integer
        Get
            Return miRetryCount
        End Get
    End Property

    ''' <summary>
    ''' Publicly writable, so a caller can reset the counter. SetErrors writes the same field.
    ''' </summary>
    Public Property ErrorCount() As Integer
        Get
            Return miErrorCount
        End Get
        Set(ByVal Value As Integer)
            miErrorCount = Value
        End Set
    End Property

    Public Property GoodCount() As Integer
        Get
            Return miGoodCount
        End Get
        Set(ByVal Value As Integer)
            miGoodCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the buffer array itself, not a copy; the lock covers only reading the reference. A
    ''' later SetInputs swaps in a new array, so a caller holding the old one keeps a stale
    ''' snapshot. Outputs, by contrast, is changed in place by the Set methods, so holders see later
    ''' writes.
    ''' </summary>
    Public ReadOnly Property Inputs() As Byte()
        Get
            mMutex.WaitOne()
            Inputs = mabInput
            mMutex.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property Outputs() As Byte()
        Get
            mMutex.WaitOne()
            Outputs = mabOutput
            mMutex.ReleaseMutex()
        End Get
    End Property


    ''' <summary>
    ''' Applies to type 0 only and reads bytes 0 (low) and 1 (high). For example, byte 0 = 10 and
    ''' byte 1 = 2 give 2*256+10 = 522. CalCount and TachFreq use bytes 2-3 and 4-5 of the same
    ''' 6-byte buffer.
    ''' </summary>
    Public ReadOnly Property RTDCount() As Integer
        Get
            If miModType <> 0 Then Return 0

            mMutex.WaitOne()

            RTDCount = (CInt(mabInput(1)) * 256) + CInt(mabInput(0))

            mMutex.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property CalCount() As Integer
        Get
            If miModType <> 0 Then Return 0

            mMutex.WaitOne()

            CalCount = (CInt(mabInput(3)) * 256) + CInt(mabInput(2))

            mMutex.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property TachFreq() As Integer
        Get
            If miModType <> 0 Then Return 0

            mMutex.WaitOne()
            TachFreq = (CInt(mabInput(5)) * 256) + CInt(mabInput(4))
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Applies to type 1 modules, both main and aux. It reads bytes 0-1 of the 4-byte buffer, and
    ''' DOFreq reads bytes 2-3.
    ''' </summary>
    Public ReadOnly Property pHFreq() As Integer
        Get
            If miModType <> 1 Then Return 0

            mMutex.WaitOne()

            pHFreq = (CInt(mabInput(1)) * 256) + CInt(mabInput(0))

            mMutex.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property DOFreq() As Integer
        Get
            If miModType <> 1 Then Return 0

            mMutex.WaitOne()

            DOFreq = (CInt(mabInput(3)) * 256) + CInt(mabInput(2))

            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Declared as the default property, so module(i) reads it. Type 2 accepts channels 0-2 and
    ''' type 6 accepts channels 0-7, and channel i is the word in bytes 2i (low) and 2i+1 (high).
    ''' For example, channel 3 on type 6 reads bytes 6 and 7. A bad index or another module type
    ''' returns 0.
    ''' </summary>
    Default Public ReadOnly Property DigitalIn(ByVal Index As Integer) As Integer
        Get

            If miModType = 2 Then
                If (Index < 0) Or (Index > 2) Then Return 0
                mMutex.WaitOne()
                DigitalIn = (CInt(mabInput((Index * 2) + 1)) * 256) + CInt(mabInput(Index * 2))
                mMutex.ReleaseMutex()
            ElseIf miModType = 6 Then
                If (Index < 0) Or (Index > 7) Then Return 0
                mMutex.WaitOne()
                DigitalIn = (CInt(mabInput((Index * 2) + 1)) * 256) + CInt(mabInput(Index * 2))
                mMutex.ReleaseMutex()
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' Applies to type 5 only. Channels 0-7 map to bytes 0-15 in the same low-then-high order, and
    ''' byte 16 is left for TMFCByte.
    ''' </summary>
    Public ReadOnly Property AnalogIn(ByVal Index As Integer) As Integer
        Get

            If (Index < 0) Or (Index > 7) Then Return 0

            If miModType = 5 Then
                mMutex.WaitOne()

                AnalogIn = (CInt(mabInput((Index * 2) + 1)) * 256) + CInt(mabInput(Index * 2))

                mMutex.ReleaseMutex()
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' Applies to type 8 only. It reverses the four input bytes before copying them into the
    ''' Single, so on a little-endian host input byte 0 becomes the most significant byte. It is the
    ''' inverse of SetDigTMFCOut. Other types return 0.0.
    ''' </summary>
    Public ReadOnly Property DigTMFCIn() As Single
        Get

            Dim bTemp() As Byte
            Dim sTemp As Single = 0.0
            ReDim bTemp(3)

            If miModType = 8 Then
                mMutex.WaitOne()

                bTemp(0) = mabInput(3)
                bTemp(1) = mabInput(2)
                bTemp(2) = mabInput(1)
                bTemp(3) = mabInput(0)

                CpyByteToSng(sTemp, bTemp(0), 4)

                mMutex.ReleaseMutex()
            End If

            DigTMFCIn = sTemp

        End Get
    End Property

    ''' <summary>
    ''' The getter returns 0 for an index outside 0..2. If an exception occurs, it is logged and the
    ''' property returns the Single default of 0.
    ''' </summary>
    Public Property ProbeSensitivity(ByVal Index As Integer) As Single
        Get
            Try
                If (Index < 0) Or (Index > 2) Then
                    Return 0
                End If

                Return mfProbeSens(Index)
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then _
                   ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Get
        Set(ByVal Value As Single)
            ' The setter clamps the value to 0..100, caches it, and then converts it to an FPWM
            ' duty value. An index outside 0..2 is ignored without changing anything.
            Try
                Dim iPWM As Integer

                If (Index >= 0) And (Index < 3) Then

                    If Value > 100 Then
                        mfProbeSens(Index) = 100
                    ElseIf Value < 0 Then
                        mfProbeSens(Index) = 0
                    Else
                        mfProbeSens(Index) = Value
                    End If

                    ' Calculate pwm value
                    iPWM = CInt((90 - (mfProbeSens(Index) * 0.7)) * 10.23)

                    ' The pwm just computed maps 0..100 linearly onto 921 down to 205. For
                    ' example, 100 gives (90-70)*10.23 = 204.6, which rounds to 205; 0 gives
                    ' 920.7, rounding to 921; and 50 gives 562.65, rounding to 563. SetFPWM takes
                    ' only index 0 on type 0 and indexes 0-2 on type 2, so any other combination
                    ' just stores the sensitivity.
                    SetFPWM(Index, iPWM)

                End If

            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then _
                   ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The slot index decides the name, type code, buffer sizes and channel tables. Every channel
    ''' starts unassigned (-1) and not overridden, and mbActive stays False until SetActive is
    ''' called. Any other index leaves the name, buffers and tables unset. Exceptions are logged and
    ''' not rethrown.
    ''' </summary>
    Friend Sub New(ByVal ModIndex As Integer, ByVal Ctrlr As clsB310Controller)
        Dim iIdx As Integer
        Try
            moController = Ctrlr

            mMutex = New System.Threading.Mutex

            mbActive = False
            msModInfo = "No info available"
            miRetryCount = 0
            miErrorCount = 0

            Select Case ModIndex

                ' Type 0 layout: three input words in 6 bytes, and 36 output bytes. Bytes 0-1 hold
                ' FPWM channel 0, byte 2 holds the output config, and bytes 4-35 hold SPWM
                ' channels 2-9 at 4 bytes each. Output slot 1 is OT_NONE so that table indexes
                ' line up with those SPWM channel numbers.
                Case 0
                    msName = "Base Power"
                    miModType = 0
                    meOutputCfg = DOUT_CFG.DOUT_GasMix8
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(5)
                    For iIdx = 0 To 5
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(35)
                    For iIdx = 0 To 35
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(1)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_RTD
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""

                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_TACH
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""

                    ReDim mtOutAssignments(9)
                    mtOutAssignments(0).DevType = clsB310Loop.OutType.OT_FPWM
                    mtOutAssignments(0).LpAssgn = -1
                    mtOutAssignments(0).LpDevice = ""

                    mtOutAssignments(1).DevType = clsB310Loop.OutType.OT_NONE
                    mtOutAssignments(1).LpAssgn = -1
                    mtOutAssignments(1).LpDevice = ""

                    For iIdx = 2 To 9
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(9)
                    For iIdx = 0 To 9
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                Case 1
                    msName = "Main pH/DO"
                    miModType = 1
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = False

                    ReDim mabInput(3)
                    For iIdx = 0 To 3
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(0)

                    ReDim mtInAssignments(1)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_PH
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""

                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_DO
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""

                ' Type 2 has three input words and three FPWM words in 6 bytes each. No output
                ' table is built, so the output Assign and Free methods find no table for this
                ' type.
                Case 2
                    msName = "Base Level"
                    miModType = 2
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(5)
                    For iIdx = 0 To 5
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(5)
                    For iIdx = 0 To 5
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(2)
                    For iIdx = 0 To 2
                        mtInAssignments(iIdx).DevType = clsB310Loop.InType.IT_COND
                        mtInAssignments(iIdx).LpAssgn = -1
                        mtInAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(2)
                    For iIdx = 0 To 2
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                ' Type 3 has no inputs, and its 16 output bytes hold four SPWM channels. The
                ' override array already has eight entries, so the four channels SetInfo may add
                ' later need no resize.
                Case 3
                    msName = "Base Gas Mix"
                    miModType = 3
                    mbAuxModule = False
                    mbHasInputs = False
                    mbHasOutputs = True

                    ReDim mabInput(0)
                    ReDim mabOutput(15)

                    For iIdx = 0 To 15
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtOutAssignments(3)
                    For iIdx = 0 To 3
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(7)
                    For iIdx = 0 To 7
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                ' Slot 4 creates type code 6, with eight input words in 16 bytes and sixteen SPWM
                ' channels in 64 output bytes.
                Case 4
                    msName = "Digital I/O"
                    miModType = 6
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(15)
                    For iIdx = 0 To 15
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(63)
                    For iIdx = 0 To 63
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(7)
                    For iIdx = 0 To 7
                        mtInAssignments(iIdx).DevType = clsB310Loop.InType.IT_DIGITAL
                        mtInAssignments(iIdx).LpAssgn = -1
                        mtInAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mtOutAssignments(15)
                    For iIdx = 0 To 15
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(15)
                    For iIdx = 0 To 15
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                ' Type 5 has 17 input bytes: eight AnalogIn words plus byte 16 for TMFCByte. Its
                ' 16 output bytes hold eight SetAnalogOut words, where table entries 0-3 are typed
                ' OT_ANALOG_I and 4-7 OT_ANALOG_V.
                Case 5
                    msName = "Main Analog I/O"
                    miModType = 5
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(16)
                    For iIdx = 0 To 16
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(15)
                    For iIdx = 0 To 15
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(7)
                    For iIdx = 0 To 7
                        mtInAssignments(iIdx).DevType = clsB310Loop.InType.IT_ANALOG
                        mtInAssignments(iIdx).LpAssgn = -1
                        mtInAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mtOutAssignments(7)
                    For iIdx = 0 To 3
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_ANALOG_I
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx
                    For iIdx = 4 To 7
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_ANALOG_V
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(7)
                    For iIdx = 0 To 7
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                ' Same layout as slot 1. Only the name and the aux flag differ, so ModID returns
                ' 20 instead of 16.
                Case 6
                    msName = "Aux pH/DO"
                    miModType = 1
                    mbAuxModule = True
                    mbHasInputs = True
                    mbHasOutputs = False

                    ReDim mabInput(3)
                    For iIdx = 0 To 3
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(0)

                    ReDim mtInAssignments(1)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_PH
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""

                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_DO
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""

                Case 7
                    msName = "Aux Analog I/O"
                    miModType = 5
                    mbAuxModule = True
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(16)
                    For iIdx = 0 To 16
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(15)
                    For iIdx = 0 To 15
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(7)
                    For iIdx = 0 To 7
                        mtInAssignments(iIdx).DevType = clsB310Loop.InType.IT_ANALOG
                        mtInAssignments(iIdx).LpAssgn = -1
                        mtInAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mtOutAssignments(7)
                    For iIdx = 0 To 3
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_ANALOG_I
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx
                    For iIdx = 4 To 7
                        mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_ANALOG_V
                        mtOutAssignments(iIdx).LpAssgn = -1
                        mtOutAssignments(iIdx).LpDevice = ""
                    Next iIdx

                    ReDim mbOutOverrides(7)
                    For iIdx = 0 To 7
                        mbOutOverrides(iIdx) = False
                    Next iIdx

                ' Slots 8 to 11 are named TMFC1 to TMFC4 (index minus 7). Each has 4 bytes in each
                ' direction, holding one byte-swapped Single.
                Case 8 To 11
                    msName = "TMFC" & CStr(ModIndex - 7)
                    miModType = 8
                    meOutputCfg = DOUT_CFG.DOUT_GasMix8
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True

                    ReDim mabInput(3)
                    For iIdx = 0 To 3
                        mabInput(iIdx) = 0
                    Next iIdx

                    ReDim mabOutput(3)
                    For iIdx = 0 To 3
                        mabOutput(iIdx) = 0
                    Next iIdx

                    ReDim mtInAssignments(0)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_DTMFC
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""

                    ReDim mtOutAssignments(0)
                    mtOutAssignments(0).DevType = clsB310Loop.OutType.OT_DTMFC
                    mtOutAssignments(0).LpAssgn = -1
                    mtOutAssignments(0).LpDevice = ""

                    ReDim mbOutOverrides(0)
                    mbOutOverrides(0) = False

            End Select

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the shared cleanup and then stops the finalizer queue from calling it again.
    ''' </summary>
    Friend Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Closes and clears the mutex whether or not disposing is True. After this, any member that
    ''' calls mMutex.WaitOne throws a NullReferenceException.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If Not ActivityLog.Logger Is Nothing Then _
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Disposing clsHdwModule")

        If disposing Then
            ' nothing to do 
        End If

        If mMutex IsNot Nothing Then
            mMutex.Close()
            mMutex = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Returns the internal array, not a copy, so element changes by the caller alter this module's
    ''' table. Module types built without an input table return Nothing.
    ''' </summary>
    Public Function GetInputDevices() As InpDev()
        Try
            Return mtInAssignments
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    Public Function GetOutputDevices() As OutDev()
        Try
            Return mtOutAssignments
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Claims input channel DevNum for loop LpNum and returns its device type so the caller learns
    ''' what it bound to. It returns IT_NONE for an out-of-range index or a slot that is already
    ''' owned. If the module has no input table, UBound throws; the exception is logged and the
    ''' enum's zero value is returned.
    ''' </summary>
    Friend Function AssignInputDevice(ByVal DevNum As Integer, ByVal LpNum As Integer, ByVal Dev As String) As clsB310Loop.InType
        Try
            If (UBound(mtInAssignments) < DevNum) Or (DevNum < 0) Then
                Return clsB310Loop.InType.IT_NONE
            End If

            If mtInAssignments(DevNum).LpAssgn <> -1 Then
                Return clsB310Loop.InType.IT_NONE
            End If

            mtInAssignments(DevNum).LpAssgn = LpNum
            mtInAssignments(DevNum).LpDevice = Dev

            Return mtInAssignments(DevNum).DevType

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function


    ''' <summary>
    ''' Claims an output channel. It follows the same rules and return values as AssignInputDevice,
    ''' using the output table and OT_NONE.
    ''' </summary>
    Friend Function AssignOutputDevice(ByVal DevNum As Integer, ByVal LpNum As Integer, ByVal Dev As String) As clsB310Loop.OutType
        Try
            If UBound(mtOutAssignments) < DevNum Or DevNum < 0 Then
                Return clsB310Loop.OutType.OT_NONE
            End If

            If mtOutAssignments(DevNum).LpAssgn <> -1 Then
                Return clsB310Loop.OutType.OT_NONE
            End If

            mtOutAssignments(DevNum).LpAssgn = LpNum
            mtOutAssignments(DevNum).LpDevice = Dev

            Return mtOutAssignments(DevNum).DevType

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Frees the slot without touching the input buffer. A missing table or a bad index is ignored.
    ''' </summary>
    Friend Sub FreeInputDevice(ByVal DevNum As Integer)

        Try
            If mtInAssignments Is Nothing Then Exit Sub

            If (UBound(mtInAssignments) < DevNum) Or (DevNum < 0) Then
                Exit Sub
            End If

            mtInAssignments(DevNum).LpAssgn = -1
            mtInAssignments(DevNum).LpDevice = ""

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Drives the output to its idle value before freeing the slot. FPWM goes to 0, SPWM and
    ''' ACPHASE go to period 1000 with width 0 (0%), and analog outputs go to 0. SetSPWM skips
    ''' overridden channels, so a freed channel that is overridden keeps its override value.
    ''' </summary>
    Friend Sub FreeOutputDevice(ByVal DevNum As Integer)

        Try
            If mtOutAssignments Is Nothing Then Exit Sub

            If (UBound(mtOutAssignments) < DevNum) Or (DevNum < 0) Then
                Exit Sub
            End If

            Select Case mtOutAssignments(DevNum).DevType
                Case clsB310Loop.OutType.OT_FPWM
                    SetFPWM(DevNum, 0)

                Case clsB310Loop.OutType.OT_SPWM
                    SetSPWM(DevNum, 1000, 0)

                Case clsB310Loop.OutType.OT_ANALOG_V
                    SetAnalogOut(DevNum, 0)

                Case clsB310Loop.OutType.OT_ANALOG_I
                    SetAnalogOut(DevNum, 0)

                Case clsB310Loop.OutType.OT_ACPHASE
                    SetSPWM(DevNum, 1000, 0)

            End Select

            mtOutAssignments(DevNum).LpAssgn = -1
            mtOutAssignments(DevNum).LpDevice = ""

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' SetActive and the next three Friend setters let the owning controller update state that
    ''' callers can only read.
    ''' </summary>
    Friend Sub SetActive(ByVal Active As Boolean)
        mbActive = Active
    End Sub

    Friend Sub SetErrors(ByVal Value As Integer)
        miErrorCount = Value
    End Sub

    Friend Sub SetGood(ByVal Value As Integer)
        miGoodCount = Value
    End Sub

    Friend Sub SetRetries(ByVal Value As Integer)
        miRetryCount = Value
    End Sub

    ''' <summary>
    ''' Adopts the caller's array as the new input buffer without copying it. For type 6, byte 0
    ''' plus twice byte 2 gives the unit type (for example, 1 and 1 give 3). That value is passed to
    ''' the controller while the mutex is still held, so SetUnitType runs inside the lock.
    ''' </summary>
    Friend Sub SetInputs(ByVal bArray() As Byte)
        Dim iUnitType As Integer

        Try

            mMutex.WaitOne()

            mabInput = bArray

            If miModType = 6 Then
                iUnitType = CInt(mabInput(0)) + (2 * CInt(mabInput(2)))
                moController.SetUnitType(iUnitType)
            End If

            mMutex.ReleaseMutex()

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole output buffer with the caller's array. Later Set calls then write into
    ''' that array, and their index checks assume it keeps the size the constructor chose.
    ''' </summary>
    Friend Sub SetOutputs(ByVal bArray() As Byte)
        Try
            mMutex.WaitOne()
            mabOutput = bArray
            mMutex.ReleaseMutex()
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a string of 16 characters from bytes 0-15 using Chr. A shorter array throws inside
    ''' the loop; the exception is logged and msModInfo is left unchanged.
    ''' </summary>
    Friend Sub SetInfo(ByVal bInfo() As Byte)
        Dim sInfo As String
        Dim iIdx As Integer

        Try
            mMutex.WaitOne()

            sInfo = ""
            For iIdx = 0 To 15
                sInfo = sInfo & Chr(bInfo(iIdx))
            Next iIdx

            ' For type 3, characters 7 to 9 (Mid is 1-based) are parsed as a number with invariant
            ' culture, so "." is always the decimal point. For example, "1.6" gives 1.6, which is
            ' above 1.5 and enables the extra channels. Text that does not parse throws and skips
            ' the info update.
            If miModType = 3 Then
                ' Save the FW revision of the GasMix module
                mfFWRev = Single.Parse(Mid(sInfo, 7, 3), Globalization.CultureInfo.InvariantCulture)

                If mfFWRev > 1.5 Then
                    ' Add 4 outputs
                    If UBound(mabOutput) = 15 Then
                        ' The UBound=15 test lets the growth happen only once, even if SetInfo is
                        ' called again. ReDim Preserve keeps the first 16 bytes and the first four
                        ' table entries, including any loop claims already made.
                        ReDim Preserve mabOutput(31)
                        For iIdx = 16 To 31
                            mabOutput(iIdx) = 0
                        Next iIdx
                        ReDim Preserve mtOutAssignments(7)
                        For iIdx = 4 To 7
                            mtOutAssignments(iIdx).DevType = clsB310Loop.OutType.OT_SPWM
                            mtOutAssignments(iIdx).LpAssgn = -1
                            mtOutAssignments(iIdx).LpDevice = ""
                        Next iIdx
                    End If
                Else
                    ' use only 4 outputs
                End If

            End If

            msModInfo = sInfo

            mMutex.ReleaseMutex()

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Clamps to 0..1023 and stores the value low byte first. For example, 700 becomes 188 and then
    ''' 2, since 2*256+188 = 700. Type 0 accepts only index 0 and type 2 accepts indexes 0-2;
    ''' everything else is ignored.
    ''' </summary>
    Public Sub SetFPWM(ByVal Index As Integer, ByVal PWM As Integer)

        Try
            Dim iPWM As Integer

            ' Written on one line, "Else If" is an Else whose body is a nested single-line If.
            ' This gives the three-way clamp.
            If PWM > 1023 Then iPWM = 1023 Else If PWM < 0 Then iPWM = 0 Else iPWM = PWM

            If miModType = 0 Then
                If (Index >= 0) And (Index < 1) Then
                    mMutex.WaitOne()
                    mabOutput(Index * 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 2) + 1) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            ElseIf miModType = 2 Then
                If (Index >= 0) And (Index < 3) Then
                    mMutex.WaitOne()
                    mabOutput(Index * 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 2) + 1) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            Else
                Exit Sub
            End If

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the period word and then the width word of the channel and returns width/period*100.
    ''' For example, period bytes 232,3 (1000) and width bytes 250,0 (250) give 25. A zero period
    ''' gives NaN or infinity from Single division, not an exception. On type 3, channels 4-7 read
    ''' only after SetInfo has grown the buffer.
    ''' </summary>
    Public Function GetSPWMOutPct(ByVal Index As Integer) As Single

        Dim sngPer As Single
        Dim sngPW As Single

        If miModType = 0 Then
            If Index >= 2 And Index < 10 Then
                mMutex.WaitOne()
                sngPer = mabOutput(((Index - 2) * 4) + 4) + (mabOutput(((Index - 2) * 4) + 5) * 256)
                sngPW = mabOutput(((Index - 2) * 4) + 6) + (mabOutput(((Index - 2) * 4) + 7) * 256)
                mMutex.ReleaseMutex()
                Return CSng(((sngPW / sngPer) * 100))
            Else
                Return 0
            End If
        ElseIf miModType = 3 Then
            If (Index >= 0) And (Index < 4) Then
                mMutex.WaitOne()
                sngPer = mabOutput((Index * 4)) + (mabOutput((Index * 4) + 1) * 256)
                sngPW = mabOutput((Index * 4) + 2) + (mabOutput((Index * 4) + 3) * 256)
                mMutex.ReleaseMutex()
                Return CSng(((sngPW / sngPer) * 100))
            ElseIf (Index >= 4) And (Index < 8) Then
                If (UBound(mabOutput) <> 31) Then
                    Return 0
                Else
                    mMutex.WaitOne()
                    sngPer = mabOutput((Index * 4)) + (mabOutput((Index * 4) + 1) * 256)
                    sngPW = mabOutput((Index * 4) + 2) + (mabOutput((Index * 4) + 3) * 256)
                    mMutex.ReleaseMutex()
                    Return CSng(((sngPW / sngPer) * 100))
                End If
            Else
                Return 0
            End If
        ElseIf miModType = 6 Then
            If (Index >= 0) And (Index < 16) Then
                mMutex.WaitOne()
                sngPer = mabOutput((Index * 4)) + (mabOutput((Index * 4) + 1) * 256)
                sngPW = mabOutput((Index * 4) + 2) + (mabOutput((Index * 4) + 3) * 256)
                mMutex.ReleaseMutex()
                Return CSng(((sngPW / sngPer) * 100))
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Clamps both values to 0..60000, so each high byte is at most 234, then writes them as period
    ''' low, period high, width low, width high. For example, period 1000 is written as 232, 3.
    ''' Channels flagged by OverrideSPWM are left unchanged.
    ''' </summary>
    Public Sub SetSPWM(ByVal Index As Integer, ByVal Period As Integer, ByVal PWM As Integer)

        Dim iPWM As Integer
        Dim iPer As Integer

        Try
            If PWM > 60000 Then
                iPWM = 60000
            ElseIf PWM < 0 Then
                iPWM = 0
            Else
                iPWM = PWM
            End If

            If Period > 60000 Then
                iPer = 60000
            ElseIf Period < 0 Then
                iPer = 0
            Else
                iPer = Period
            End If

            ' Type 0 channel numbers start at 2. Channel 2 lands in bytes 4-7 and channel 9 in
            ' bytes 32-35, the last four bytes of the 36-byte buffer.
            If miModType = 0 Then
                If (Index >= 2) And (Index < 10) And Not mbOutOverrides(Index) Then
                    mMutex.WaitOne()
                    mabOutput(((Index - 2) * 4) + 4) = CByte(iPer Mod 256)
                    mabOutput(((Index - 2) * 4) + 5) = CByte(iPer \ 256)
                    mabOutput(((Index - 2) * 4) + 6) = CByte(iPWM Mod 256)
                    mabOutput(((Index - 2) * 4) + 7) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            ElseIf miModType = 3 Then
                If (Index >= 0) And (Index < 4) And Not mbOutOverrides(Index) Then
                    mMutex.WaitOne()
                    mabOutput((Index * 4)) = CByte(iPer Mod 256)
                    mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                    mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                ElseIf (Index >= 4) And (Index < 8) And (UBound(mabOutput) = 31) And Not mbOutOverrides(Index) Then
                    mMutex.WaitOne()
                    mabOutput((Index * 4)) = CByte(iPer Mod 256)
                    mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                    mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            ElseIf miModType = 6 Then
                If (Index >= 0) And (Index < 16) And Not mbOutOverrides(Index) Then
                    mMutex.WaitOne()
                    mabOutput((Index * 4)) = CByte(iPer Mod 256)
                    mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                    mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same clamping and byte layout as SetSPWM. It writes whether or not the flag is set,
    ''' and it sets the override flag so later SetSPWM calls skip the channel.
    ''' </summary>
    Public Sub OverrideSPWM(ByVal Index As Integer, ByVal Period As Integer, ByVal PWM As Integer)

        Dim iPWM As Integer
        Dim iPer As Integer

        Try
            If PWM > 60000 Then
                iPWM = 60000
            ElseIf PWM < 0 Then
                iPWM = 0
            Else
                iPWM = PWM
            End If

            If Period > 60000 Then
                iPer = 60000
            ElseIf Period < 0 Then
                iPer = 0
            Else
                iPer = Period
            End If

            If miModType = 0 Then
                If (Index >= 2) And (Index < 10) Then
                    mbOutOverrides(Index) = True
                    mMutex.WaitOne()
                    mabOutput(((Index - 2) * 4) + 4) = CByte(iPer Mod 256)
                    mabOutput(((Index - 2) * 4) + 5) = CByte(iPer \ 256)
                    mabOutput(((Index - 2) * 4) + 6) = CByte(iPWM Mod 256)
                    mabOutput(((Index - 2) * 4) + 7) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            ElseIf miModType = 3 Then
                If (Index >= 0) And (Index < 4) Then
                    mbOutOverrides(Index) = True
                    mMutex.WaitOne()
                    mabOutput((Index * 4)) = CByte(iPer Mod 256)
                    mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                    mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                ElseIf (Index >= 4) And (Index < 8) Then
                    If (UBound(mabOutput) = 31) Then
                        mbOutOverrides(Index) = True
                        mMutex.WaitOne()
                        mabOutput((Index * 4)) = CByte(iPer Mod 256)
                        mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                        mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                        mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                        mMutex.ReleaseMutex()
                    End If
                End If
            ElseIf miModType = 6 Then
                If (Index >= 0) And (Index < 16) Then
                    mbOutOverrides(Index) = True
                    mMutex.WaitOne()
                    mabOutput((Index * 4)) = CByte(iPer Mod 256)
                    mabOutput((Index * 4) + 1) = CByte(iPer \ 256)
                    mabOutput((Index * 4) + 2) = CByte(iPWM Mod 256)
                    mabOutput((Index * 4) + 3) = CByte(iPWM \ 256)
                    mMutex.ReleaseMutex()
                End If
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Only clears the override flag. The output keeps its override value until the next SetSPWM
    ''' writes that channel. Index has no declared type, so under Option Strict Off it is an Object
    ''' and the comparisons are late-bound.
    ''' </summary>
    Public Sub ReleaseSPWM(ByVal Index)
        If miModType = 0 Then
            If (Index >= 2) And (Index < 10) Then
                mbOutOverrides(Index) = False
            End If
        ElseIf miModType = 3 Then
            If (Index >= 0) And (Index < 4) Then
                mbOutOverrides(Index) = False
            ElseIf (Index >= 4) And (Index < 8) Then
                If (UBound(mabOutput) = 31) Then
                    mbOutOverrides(Index) = False
                End If
            End If
        ElseIf miModType = 6 Then
            If (Index >= 0) And (Index < 16) Then
                mbOutOverrides(Index) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies to type 5 only and clamps to 0..4095. For example, 3000 is stored as byte 2i = 184
    ''' and byte 2i+1 = 11, since 11*256+184 = 3000. Channels outside 0-7 are ignored.
    ''' </summary>
    Public Sub SetAnalogOut(ByVal Index As Integer, ByVal Value As Integer)
        Dim iValue As Integer

        Try
            If (Value > 4095) Then
                iValue = 4095
            ElseIf Value < 0 Then
                iValue = 0
            Else
                iValue = Value
            End If

            If miModType = 5 Then
                If (Index >= 0) And (Index < 8) Then
                    mMutex.WaitOne()
                    mabOutput(Index * 2) = CByte(iValue Mod 256)
                    mabOutput((Index * 2) + 1) = CByte(iValue \ 256)
                    mMutex.ReleaseMutex()
                End If
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then _
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            mMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Copies the Single's bytes out and writes them reversed, so output byte 0 holds the most
    ''' significant byte, matching how DigTMFCIn reads input. It applies to type 8 only. There is no
    ''' Try, so a too-short output array throws to the caller.
    ''' </summary>
    Public Sub SetDigTMFCOut(ByVal Value As Single)
        Dim bTemp(3) As Byte
        Dim sTemp As Single

        If miModType = 8 Then

            sTemp = Value

            CpySngToByte(bTemp(0), sTemp, 4)

            mMutex.WaitOne()

            mabOutput(0) = bTemp(3)
            mabOutput(1) = bTemp(2)
            mabOutput(2) = bTemp(1)
            mabOutput(3) = bTemp(0)

            mMutex.ReleaseMutex()

        End If
    End Sub

End Class
