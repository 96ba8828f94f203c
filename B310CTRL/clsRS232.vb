' Wraps one Win32 serial port, opened with CreateFile for overlapped I/O, behind settable line
' properties and blocking read and write methods. Open turns the stored settings into a mode
' string and applies it with BuildCommDCB and SetCommState. It then sets the timeouts, creates one
' manual-reset event each for reads and writes, and allocates unmanaged copies of their OVERLAPPED
' blocks plus receive and transmit byte buffers; Close releases all of these, and Open calls Close
' first. Callers set TransmitData and then call a write method, or call a read method and then
' fetch ReceiveData. Outcomes are reported through the Comm*Flag properties, which the I/O methods
' set and which only Open, WriteUARTBuffer (for the transmit flag) or the caller reset.
Option Strict On
Option Explicit On 
Imports System.Threading
Imports System.Runtime.InteropServices
Public Class clsRS232
#Region " Class Specific Code "

    '-----------------------------------------------------------------------------------------------
    ' Serial Port Communincation Api's
    '
    '-----------------------------------------------------------------------------------------------



    Private Const PURGE_RXABORT As Int32 = &H2
    ''' <summary>
    ''' These are the Win32 PurgeComm flag bits, and the PurgeBuffers enum below repeats the same
    ''' values. Combined with Or, the ABORT bits end any overlapped read or write still pending on
    ''' the handle, and the CLEAR bits empty the driver's input or output queue.
    ''' </summary>
    Private Const PURGE_RXCLEAR As Int32 = &H8
    Private Const PURGE_TXABORT As Int32 = &H1
    Private Const PURGE_TXCLEAR As Int32 = &H4

    'Instantiate serial interface api's
    Private Declare Function BuildCommDCB Lib "kernel32.dll" _
           (ByVal lpDef As String, _
            ByRef lpDCB As DCB) As Int32

    ''' <summary>
    ''' Both output parameters are passed by value, so callers that pass 0, 0 hand the API null
    ''' pointers: the port's error state is reset without reading back the error bits or the queue
    ''' status.
    ''' </summary>
    Private Declare Function ClearCommError Lib "kernel32.dll" _
            (ByVal hFile As Int32, _
             ByVal lpErrors As Int32, _
             ByVal l As Int32) As Int32

    Private Declare Function CloseHandle Lib "kernel32.dll" _
           (ByVal hObject As Int32) As Int32

    ''' <summary>
    ''' The name is marshalled as an ANSI string; every call here passes vbNullString, so the events
    ''' are unnamed and private to this instance. A zero return means failure.
    ''' </summary>
    Private Declare Function CreateEvent Lib "kernel32.dll" _
           (ByVal lpEventAttributes As Int32, _
            ByVal bManualReset As Int32, _
            ByVal bInitialState As Int32, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpName As String) As Int32

    ''' <summary>
    ''' Handles are carried as Int32 throughout this class, so failure is detected by comparing with
    ''' INVALID_HANDLE_VALUE rather than with zero.
    ''' </summary>
    Private Declare Function CreateFile Lib "kernel32.dll" _
           (ByVal lpFileName As String, _
            ByVal dwDesiredAccess As Int32, _
            ByVal dwShareMode As Int32, _
            ByVal lpSecurityAttributes As Int32, _
            ByVal dwCreationDisposition As Int32, _
            ByVal dwFlagsAndAttributes As Int32, _
            ByVal hTemplateFile As Int32) As Int32

    ''' <summary>
    ''' ifunc takes the codes from the Lines enum; the Dtr and Rts setters are the callers, and
    ''' their Boolean result is ignored.
    ''' </summary>
    Private Declare Function EscapeCommFunction Lib "kernel32.dll" _
          (ByVal hFile As Int32, _
           ByVal ifunc As Int32) As Boolean

    Public Declare Function GetCommModemStatus Lib "kernel32.dll" _
            (ByVal hFile As Int32, _
             ByRef lpModemStatus As Int32) As Boolean

    Private Declare Function GetCommState Lib "kernel32.dll" _
           (ByVal hCommDev As Int32, _
            ByRef lpDCB As DCB) As Int32

    Private Declare Function GetCommTimeouts Lib "kernel32.dll" _
            (ByVal hFile As Int32, _
             ByRef lpCommTimeouts As COMMTIMEOUTS) As Int32

    Private Declare Function GetLastError Lib "kernel32.dll" _
            () As Int32

    ''' <summary>
    ''' The OVERLAPPED argument is the same unmanaged block given to ReadFile or WriteFile, so the
    ''' driver's completion data is read from there. bWait is always passed as 0 here, so callers
    ''' wait on the event first and this call only collects the byte count.
    ''' </summary>
    Private Declare Function GetOverlappedResult Lib "kernel32.dll" _
        (ByVal hFile As Int32, _
         ByVal lpOverlapped As IntPtr, _
         ByRef lpNumberOfBytesTransferred As Int32, _
         ByVal bWait As Int32) As Int32

    Private Declare Function PurgeComm Lib "kernel32.dll" _
         (ByVal hFile As Int32, _
          ByVal dwFlags As Int32) As Int32

    ''' <summary>
    ''' Buffer and lpOverlapped are raw pointers because an overlapped request keeps using them
    ''' after the call returns. Managed arrays could be moved by the garbage collector in that time,
    ''' so Open allocates both with AllocHGlobal instead.
    ''' </summary>
    Private Declare Function ReadFile Lib "kernel32.dll" _
        (ByVal hFile As Int32, _
         ByVal Buffer As IntPtr, _
         ByVal nNumberOfBytesToRead As Int32, _
         ByRef lpNumberOfBytesRead As Int32, _
         ByVal lpOverlapped As IntPtr) As Int32

    Private Declare Function SetCommTimeouts Lib "kernel32.dll" _
            (ByVal hFile As Int32, _
             ByRef lpCommTimeouts As COMMTIMEOUTS) As Int32

    Private Declare Function SetCommState Lib "kernel32.dll" _
            (ByVal hCommDev As Int32, _
             ByRef lpDCB As DCB) As Int32

    Private Declare Function SetupComm Lib "kernel32.dll" _
           (ByVal hFile As Int32, _
            ByVal dwInQueue As Int32, _
            ByVal dwOutQueue As Int32) As Int32

    Private Declare Function SetCommMask Lib "kernel32.dll" _
          (ByVal hFile As Int32, ByVal lpEvtMask As Int32) As Int32

    Private Declare Function WaitCommEvent Lib "kernel32.dll" _
          (ByVal hFile As Int32, _
           ByRef mask As EventMasks, _
           ByRef lpOverlap As OVERLAPPED) As Int32

    ''' <summary>
    ''' Returns WAIT_OBJECT_0 when the event is signalled and WAIT_TIMEOUT when dwMilliseconds
    ''' passes first; INFINITE (-1) waits with no limit.
    ''' </summary>
    Private Declare Function WaitForSingleObject Lib "kernel32.dll" _
             (ByVal hHandle As Int32, _
              ByVal dwMilliseconds As Int32) As Int32

    Private Declare Function WriteFile Lib "kernel32.dll" _
        (ByVal hFile As Int32, _
         ByVal Buffer As IntPtr, _
         ByVal nNumberOfBytesToWrite As Int32, _
         ByRef lpNumberOfBytesWritten As Int32, _
         ByVal lpOverlapped As IntPtr) As Int32

    'Single Char transmit
    Private Declare Function TransmitCommChar Lib "kernel32.dll" _
       (ByVal hFile As Int32, ByVal Val As Byte) As Boolean
    'Declare this for electrically isolated devices
    Private Declare Function QueryPerformanceFrequency Lib "kernel32.dll" _
        (ByRef lpFrequency As Long) As Int32
    Private Declare Function QueryPerformanceCounter Lib "kernel32.dll" _
        (ByRef lpCounter As Long) As Int32
    'Field, Property, Constructor, and Destructor declarations
    'DataField and Property declarations for DCB Structure fields
    '----------------------------------------------------------------------------------
    'DataField and Property declarations for the classes properties and fields.
    Property BaudRate() As Int32
        Get
            Return miBaudRate
        End Get
        Set(ByVal Value As Int32)
            miBaudRate = Value
        End Set
    End Property
    ''' <summary>
    ''' Open uses this value for SetupComm's input and output queue sizes and, raised to at least
    ''' 256, for the size of each unmanaged buffer. Read also uses it as the read length when
    ''' Bytes2Read is 0. Data sent or requested must fit in that buffer, since the copy loops write
    ''' each byte at its own offset.
    ''' </summary>
    Property BufferSize() As Int32
        Get
            Return miBufferSize
        End Get
        Set(ByVal Value As Int32)
            miBufferSize = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the read length. Read replaces 0 with BufferSize, but ReadUARTBuffer passes the
    ''' value unchanged, so 0 there reads nothing and sets the timeout flag.
    ''' </summary>
    Property Bytes2Read() As Int32
        Get
            Return miBytes2Read
        End Get
        Set(ByVal Value As Int32)
            miBytes2Read = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, every write method raises RTS and DTR before sending. No write method lowers them
    ''' again; only the next Open drops RTS.
    ''' </summary>
    Property SoftRTS() As Boolean
        Get
            Return mbSoftRTS
        End Get
        Set(ByVal Value As Boolean)
            mbSoftRTS = Value
        End Set
    End Property

    ''' <summary>
    ''' Like BaudRate, Parity and StopBit, this only stores the value. It takes effect when Open
    ''' writes it into the data= field of the mode string, so changes on an open port need another
    ''' Open.
    ''' </summary>
    Property DataBit() As Int32
        Get
            Return miDataBit
        End Get
        Set(ByVal Value As Int32)
            miDataBit = Value
        End Set
    End Property

    ''' <summary>
    ''' Drives DTR at once through EscapeCommFunction when the port is open. On a closed port the
    ''' value is dropped, because no field keeps it, and there is no getter to read the line back.
    ''' </summary>
    WriteOnly Property Dtr() As Boolean
        Set(ByVal Value As Boolean)
            Try
                If mHandleCom <> INVALID_HANDLE_VALUE Then
                    If Value Then
                        EscapeCommFunction(mHandleCom, Lines.SETDTR)
                    Else
                        EscapeCommFunction(mHandleCom, Lines.CLEARDTR)
                    End If
                End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns the array built by the last read, not a copy. It is Nothing before any read, after
    ''' ClearInputBuffer, and after a read that received no bytes, because each read clears it
    ''' before starting.
    ''' </summary>
    Overridable ReadOnly Property ReceiveData() As Byte()
        Get
            Return mabtRxBuf
        End Get
    End Property

    ''' <summary>
    ''' Only stores the array reference. Nothing is sent until Write, WriteNoPurge or
    ''' WriteUARTBuffer runs, and the reference stays set, so a second call sends the same bytes
    ''' again.
    ''' </summary>
    WriteOnly Property TransmitData() As Byte()
        Set(ByVal Value As Byte())
            mabtTmpTxBuf = Value
        End Set
    End Property
    ''' <summary>
    ''' The port counts as open exactly when the handle differs from INVALID_HANDLE_VALUE. Close
    ''' restores that value, and Open sets it only when CreateFile succeeds.
    ''' </summary>
    ReadOnly Property IsOpen() As Boolean
        Get
            Return (mHandleCom <> INVALID_HANDLE_VALUE)
        End Get
    End Property

    ''' <summary>
    ''' Open uses this value as an index into the string "NOEM", so PARITY_NONE, PARITY_ODD,
    ''' PARITY_EVEN and PARITY_MARK give the letters N, O, E and M in the mode string.
    ''' </summary>
    Property Parity() As DataParity
        Get
            Return meParity
        End Get
        Set(ByVal Value As DataParity)
            meParity = Value
        End Set
    End Property
    Property Port() As Int32
        Get
            Return miPort
        End Get
        Set(ByVal Value As Int32)
            miPort = Value
        End Set
    End Property
    ''' <summary>
    ''' Works like Dtr, for the RTS line. Open calls it with False just after applying the port
    ''' settings.
    ''' </summary>
    WriteOnly Property Rts() As Boolean
        Set(ByVal Value As Boolean)
            Try
                If mHandleCom <> INVALID_HANDLE_VALUE Then
                    If Value Then
                        EscapeCommFunction(mHandleCom, Lines.SETRTS)
                    Else
                        EscapeCommFunction(mHandleCom, Lines.CLEARRTS)
                    End If
                End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Open writes the numeric value of the enum into the stop= field, so STOPBIT_2 gives "stop=2".
    ''' </summary>
    Property StopBit() As DataStopBit
        Get
            Return meStopBit
        End Get
        Set(ByVal Value As DataStopBit)
            meStopBit = Value
        End Set
    End Property
    ''' <summary>
    ''' The value is clamped to 0 to 10000 ms: setting 25000 stores 10000, and setting -5 stores 0.
    ''' On an open port the setter applies it to the driver at once through pSetTimeout; on a closed
    ''' port it is only stored, and Open applies it later. OverlappedRead also uses it as the limit
    ''' for its event wait.
    ''' </summary>
    Overridable Property Timeout() As Int32
        Get
            Return miTimeout
        End Get
        Set(ByVal Value As Int32)
            If Value < 0 Then
                miTimeout = 0
            ElseIf Value > 10000 Then
                miTimeout = 10000
            Else
                miTimeout = Value
            End If
            Call pSetTimeout()
        End Set
    End Property
    ''' <summary>
    ''' Set True when a read ends without data, including a wait that times out. Only Open or the
    ''' caller clears it, so test it after clearing it yourself.
    ''' </summary>
    Property CommTimeoutFlag() As Boolean
        Get
            Return mbCommTimeout
        End Get
        Set(ByVal Value As Boolean)
            mbCommTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Set True after a successful Write, WriteNoPurge or WriteSingleChar, and after
    ''' WriteUARTBuffer's wait. WriteUARTBuffer clears it before sending; the other methods leave it
    ''' unchanged on failure.
    ''' </summary>
    Property CommTxDoneFlag() As Boolean
        Get
            Return mbCommTxDone
        End Get
        Set(ByVal Value As Boolean)
            mbCommTxDone = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by OverlappedRead when ReadFile, the wait or GetOverlappedResult fails, and by
    ''' OverlappedWrite when WriteFile fails with a code other than ERROR_IO_PENDING.
    ''' </summary>
    Property CommErrorFlag() As Boolean
        Get
            Return mbCommError
        End Get
        Set(ByVal Value As Boolean)
            mbCommError = Value
        End Set
    End Property
    ''' <summary>
    ''' Set only when a read stores at least one byte in ReceiveData. The WAIT_TIMEOUT branch of
    ''' OverlappedRead can store bytes without setting this flag.
    ''' </summary>
    Property CommRcvFlag() As Boolean
        Get
            Return mbCommRcvRdy
        End Get
        Set(ByVal Value As Boolean)
            mbCommRcvRdy = Value
        End Set
    End Property

    'Public Structure Declarations
    '----------------------------------------------------------------------------------
    ' DCB Structure data field definitions
    '-----------------------------------------------------------------------------------------------
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure DCB
        ''' <summary>
        ''' The fields follow the 28-byte Win32 DCB: three Int32s end at offset 12, three Int16s end
        ''' at 18, eight bytes end at 26, and the last Int16 ends at 28. Every field therefore sits
        ''' on its natural boundary, and Pack:=1 adds no gaps. Bits1 holds the packed flag bits,
        ''' such as the flow-control settings, which this class never sets directly.
        ''' </summary>
        Dim DCBlength As Int32
        Dim BaudRate As Int32
        Dim Bits1 As Int32
        Dim wReserved As Int16
        Dim XonLim As Int16
        Dim XoffLim As Int16
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved2 As Int16
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMCONFIG
        Dim dwSize As Int32
        Dim wVersion As Int16
        Dim wReserved As Int16
        Dim dcbx As DCB
        Dim dwProviderSubType As Int32
        Dim dwProviderOffset As Int32
        Dim dwProviderSize As Int32
        Dim wcProviderData As Byte
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMTIMEOUTS
        ''' <summary>
        ''' All values are in milliseconds. A ReadIntervalTimeout of -1 (MAXDWORD) with both total
        ''' read values at 0 makes ReadFile return at once with whatever is queued; a non-zero
        ''' ReadTotalTimeoutConstant alone bounds a read to that many milliseconds. When every field
        ''' is zero, no timeouts are used.
        ''' </summary>
        Dim ReadIntervalTimeout As Int32
        Dim ReadTotalTimeoutMultiplier As Int32
        Dim ReadTotalTimeoutConstant As Int32
        Dim WriteTotalTimeoutMultiplier As Int32
        Dim WriteTotalTimeoutConstant As Int32
    End Structure
    ''' <summary>
    ''' The numeric values are written straight into the mode string, so there is no member for 1.5
    ''' stop bits.
    ''' </summary>
    Public Enum DataStopBit
        STOPBIT_1 = 1
        STOPBIT_2 = 2
    End Enum


    ''' <summary>
    ''' A value outside 0 to 3 makes Substring in Open throw ArgumentOutOfRangeException. Open logs
    ''' that exception and leaves the port closed, so any new member needs its letter added to
    ''' "NOEM".
    ''' </summary>
    Public Enum DataParity
        PARITY_NONE = 0
        PARITY_ODD = 1
        PARITY_EVEN = 2
        PARITY_MARK = 3
    End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure OVERLAPPED
        ''' <summary>
        ''' Only hEvent is filled in here. Open copies each structure into its own unmanaged block,
        ''' and the driver reads and updates those copies, not these fields. The managed fields keep
        ''' the event handles for WaitForSingleObject and for Close.
        ''' </summary>
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    ' Communication Status Masks
    '-----------------------------------------------------------------------------------------------
    <Flags()> _
    Public Enum EventMasks
        ''' <summary>
        ''' These are the EV_ bit values used with SetCommMask and WaitCommEvent; Flags allows them
        ''' to be combined with Or.
        ''' </summary>
        RXCHAR = &H1  'Any Character received
        RXFLAG = &H2  'received certain character
        TXBUFFEREMPTY = &H4 'transmitt buffer is empty
        CLEARTOSEND = &H8   'CTS changed state
        DATASETREADY = &H10  'DSR changed state
        RECEIVELINE = &H20  'received line status
        BREAK = &H40    ' break received
        STATUSERROR = &H80  'Line status error occurred
        RING = &H100    'Ring signal detected
    End Enum

    ' File operation management masks
    '-----------------------------------------------------------------------------------------------
    Private Enum PurgeBuffers
        RXABORT = &H2
        RXCLEAR = &H8
        TXABORT = &H1
        TXCLEAR = &H4
    End Enum

    Private Enum Lines
        ''' <summary>
        ''' These are EscapeCommFunction codes. Only SETRTS, CLEARRTS, SETDTR and CLEARDTR are used,
        ''' by the Rts and Dtr setters.
        ''' </summary>
        SETRTS = 3
        CLEARRTS = 4
        SETDTR = 5
        CLEARDTR = 6
        RESETDEV = 7
        SETBREAK = 8
        CLEARBREAK = 9
    End Enum

    'Public Class declarations
    '----------------------------------------------------------------------------------
    Public Class CIOChannelException
        Inherits System.ApplicationException
        'Standard usage is to return actual Win32 error code in Inner Exception
        'this gives the best troubleshooting info.
        Public Sub New(ByVal Message As String)
            MyBase.new(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.new(Message, InnerException)
        End Sub
    End Class
    Public Class IOTimeoutException
        Inherits clsRS232.CIOChannelException
        Public Sub New(ByVal Message As String)
            MyBase.new(Message)
        End Sub
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.new(Message, InnerException)
        End Sub
    End Class
    'Constants,  DataFields, and other Class Level variables
    '----------------------------------------------------------------------------------
    Private mHandleCom As Int32 = INVALID_HANDLE_VALUE
    ''' <summary>
    ''' Without any property set first, Open uses COM1 at 38400 baud, 8 data bits, no parity, 1 stop
    ''' bit, a 50 ms timeout and 256-byte buffers.
    ''' </summary>
    Private miPort As Int32 = 1
    Private miTimeout As Int32 = 50
    Private miBaudRate As Int32 = 38400
    Private meParity As DataParity = DataParity.PARITY_NONE
    Private meStopBit As DataStopBit = DataStopBit.STOPBIT_1
    Private miDataBit As Int32 = 8
    Private miBufferSize As Int32 = 256   ' 256 is min required size of the serial port buffer   
    Private mabtRxBuf As Byte()
    ' Win32 API constants ( from the MIDL-generated Win32 header file )... 
    '-----------------------------------------------------------------------------------------------
    Private Const GENERIC_READ As Int32 = &H80000000     'Specifies read access to the COM device. File must be set up re OVERLAPPED access
    Private Const GENERIC_WRITE As Int32 = &H40000000    ' Specifies write access to the COM device. File must be set up re OVERLAPPED access to read 
    Private Const OPEN_EXISTING As Int32 = 3     ' opens existing file, fails if file does not exist
    ''' <summary>
    ''' In VB the literal &amp;HFFFFFFFF is the Int32 value -1, which matches what CreateFile
    ''' returns on failure when it is held as Int32. Every open check compares mHandleCom with this
    ''' value, so Close must set it back.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Int32 = &HFFFFFFFF    'Failure return value  from API calls returning a handle value
    Private Const IO_BUFFER_SIZE As Int32 = 1024  'Size for read and write buffers

    'ReadFile and WriteFile OVERLAPPED I/O Constants
    '-----------------------------------------------------------------------------------------------
    Private Const FILE_FLAG_OVERLAPPED As Int32 = &H40000000
    ''' <summary>
    ''' An overlapped ReadFile or WriteFile that returns 0 with this last error has been queued, not
    ''' failed. The read and write paths treat it as "wait on the event".
    ''' </summary>
    Private Const ERROR_IO_PENDING As Int32 = 997 ' I/O pending return code 
    ' WaitForSingleObject specific constants
    '-----------------------------------------------------------------------------------------------
    Private Const WAIT_OBJECT_0 As Int32 = 0
    Private Const ERROR_IO_INCOMPLETE As Int32 = 996
    Private Const WAIT_TIMEOUT As Int32 = 258
    ' WaitForSingleObject Timeout Parameter values
    '    defined for convenience and expressiveness
    '-----------------------------------------------------------------------------------------------
    Private Const INFINITE As Int32 = -1

    ' SetCommState (DCB) constants... 
    '-----------------------------------------------------------------------------------------------
    Private Const RTS_CONTROL_TOGGLE As Int32 = 3
    Private Const DTR_CONTROL_DISABLE As Int32 = 0

    Private mabtTmpTxBuf As Byte()
    Private moThreadTx As System.Threading.Thread
    Private moThreadRx As System.Threading.Thread
    Private moDlyThrd As System.Threading.Thread
    Private miBytes2Read As Int32
    Private meMask As EventMasks

    Private mbSoftRTS As Boolean
    Private mbCommTimeout As Boolean
    Private mbCommTxDone As Boolean
    Private mbCommError As Boolean
    Private mbCommRcvRdy As Boolean

    ''' <summary>
    ''' These point to unmanaged buffers of Max(BufferSize, 256) bytes allocated by Open. Zero means
    ''' not allocated, which Close and both write paths test before using them.
    ''' </summary>
    Private pRcvBuff As IntPtr = New IntPtr(0)
    Private pXmtBuff As IntPtr = New IntPtr(0)
    Private mbWaitOnRead As Boolean
    Private mbWaitOnWrite As Boolean
    Private mbWriteErr As Boolean

    ''' <summary>
    ''' These point to the unmanaged OVERLAPPED copies passed to ReadFile, WriteFile and
    ''' GetOverlappedResult, so the driver can update them while a request is pending. Close frees
    ''' each one together with its event.
    ''' </summary>
    Private pOvlRd As IntPtr
    Private pOvlWr As IntPtr
    Private muOverlapped As OVERLAPPED
    Private muOverlappedW As OVERLAPPED
    Private mbAsyncWFlag As Boolean

#End Region

#Region " Class Logic is Below "

    '''**************************************************************************
    '''<summary>   All public Methods </summary>
    '''<revisionlog>
    '''12-Oct-2006 Second Tier Release
    '''09-Aug-2007 IntPtr Mods
    '''</revisionlog>
    '''**************************************************************************
    '**************************************************************************
    Public Sub ClearInputBuffer()
        Dim rc As Long
        Try
            ' Discards the bytes queued in the driver's input queue and the last ReceiveData, then
            ' resets the port's error state. The transmit queue is left alone, and the method does
            ' nothing on a closed port.
            If Not mHandleCom = INVALID_HANDLE_VALUE Then
                PurgeComm(mHandleCom, PURGE_RXCLEAR)
                mabtRxBuf = Nothing
                rc = ClearCommError(mHandleCom, 0, 0)
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ' Resource Cleanup...
    '-----------------------------------------------------------------------------------------------
    Public Sub Close()

        Try
            ' Each release is guarded by its marker, and the marker is reset afterwards, so Close
            ' can run on a never-opened or already-closed instance; Open relies on this.
            ' close the port
            If mHandleCom <> INVALID_HANDLE_VALUE Then
                ' Purging with the abort flags ends any pending overlapped read or write and
                ' empties both queues before the handle is closed, and before the events,
                ' OVERLAPPED blocks and buffers that I/O uses are freed below.
                PurgeComm(mHandleCom, PURGE_RXABORT Or PURGE_RXCLEAR Or PURGE_TXABORT Or PURGE_TXCLEAR)
                CloseHandle(mHandleCom)
                mHandleCom = INVALID_HANDLE_VALUE
            End If

            ' Open creates both events before it allocates either OVERLAPPED block, so each event
            ' handle also marks whether its block needs freeing. Zeroing hEvent stops a second
            ' Close from freeing the block twice.
            If muOverlappedW.hEvent <> 0 Then
                CloseHandle(muOverlappedW.hEvent)
                Marshal.FreeHGlobal(pOvlWr)
                muOverlappedW.hEvent = 0
            End If

            If muOverlapped.hEvent <> 0 Then
                CloseHandle(muOverlapped.hEvent)
                Marshal.FreeHGlobal(pOvlRd)
                muOverlapped.hEvent = 0
            End If

            If pRcvBuff.ToInt32 <> 0 Then
                Marshal.FreeHGlobal(pRcvBuff)
                pRcvBuff = New IntPtr(0)
            End If

            If pXmtBuff.ToInt32 <> 0 Then
                Marshal.FreeHGlobal(pXmtBuff)
                pXmtBuff = New IntPtr(0)
            End If

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    ' Serial I/O initialization.  
    '    - Allocates IO buffers.
    '    - Creates IO buffers.
    '    - Creates event buffers for overlapped IO.
    '-----------------------------------------------------------------------------------------------
    Public Overloads Sub Open()

        Dim rc As Int32
        Dim FileAccessFlags As Int32
        Dim myDCB As DCB

        'Open the communications port and setup to use non-blocking I/O 
        '-----------------------------------------------------------------------------------------------
        Try
            ' FILE_FLAG_OVERLAPPED makes every ReadFile and WriteFile on this handle asynchronous,
            ' which is why each call passes an OVERLAPPED pointer and the event must be checked
            ' for completion.
            FileAccessFlags = FILE_FLAG_OVERLAPPED
            ' With Port 0 or below, the ApplicationException below goes to the outer Catch, which
            ' only logs it. Open then returns with the port still closed, so callers must check
            ' IsOpen.
            If miPort > 0 Then
                Try


                    ' Calling Close first releases the handle, events and buffers of an earlier
                    ' Open on this instance, so Open can be called again after the settings
                    ' change.
                    Close()     ' close any open communications or file handles on this port
                    Dim cPort As String = "COM" & miPort.ToString

                    ' Ports numbered 10 and up need the device-namespace prefix: Port 12 opens
                    ' "\\.\COM12", while Port 3 opens plain "COM3". Share mode 0 below asks for
                    ' exclusive access, so a port already held elsewhere fails here.
                    If miPort >= 10 Then
                        cPort = "\\.\" & cPort
                    End If
                    ' create file handle for opening device
                    mHandleCom = CreateFile(cPort, GENERIC_READ Or GENERIC_WRITE, _
                                            0, _
                                            0, _
                                            OPEN_EXISTING, _
                                            FileAccessFlags, 0)


                    GC.Collect()
                    If mHandleCom <> INVALID_HANDLE_VALUE Then 'We opened the file so setup further access
                        ' GetCommState first fills myDCB with the driver's current settings, so
                        ' any field the mode string does not set keeps its current value.
                        rc = GetCommState(mHandleCom, myDCB)
                        GC.Collect()
                        ' set up the serial configuration 
                        ' ----------------------------------------

                        Dim buildCommStr As String
                        Dim sParity As String = "NOEM"
                        sParity = sParity.Substring(CInt(meParity), 1)
                        ' For example, BaudRate 9600, PARITY_EVEN, DataBit 8 and STOPBIT_1 produce
                        ' "baud=9600 parity=E data=8 stop=1".
                        buildCommStr = String.Format("baud={0} parity={1} data={2} stop={3}", miBaudRate, sParity, miDataBit, CInt(meStopBit))

                        ' rc is reassigned after each call, so the rc = 0 test below sees only
                        ' SetCommState's result.
                        rc = BuildCommDCB(buildCommStr, myDCB)
                        GC.Collect()
                        rc = SetCommState(mHandleCom, myDCB)
                        GC.Collect()
                        'Initial handshaking lines output state
                        '---------------------------------------
                        Rts = False
                        ' These setters act on the handle that is already open, so both lines are
                        ' driven even when SetCommState refused the settings. They do not touch
                        ' rc.
                        Dtr = True


                        If rc = 0 Then
                            ' SetCommState refused the settings: the port is not left open on
                            ' the old ones.
                            Close()
                            Throw New CIOChannelException("Unable to set the configuration of COM" & miPort.ToString)
                        End If

                        'Set the UART buffer size
                        '-------------------------
                        rc = SetupComm(mHandleCom, miBufferSize, miBufferSize)
                        GC.Collect()
                        ' set the time-out parameter
                        '----------------------------------------
                        Call pSetTimeout()
                        GC.Collect()
                        ' create a manual reset, initial state false event
                        '--------------------------------------------------
                        muOverlapped.hEvent = CreateEvent(0, 1, 0, vbNullString)
                        GC.Collect()
                        ' A zero handle means CreateEvent failed. Both events are manual-reset and
                        ' start unsignalled. ReadFile and WriteFile reset the event when they
                        ' start a request, and the driver signals it on completion, which the
                        ' waits rely on.
                        If muOverlapped.hEvent = 0 Then
                            Throw New System.ApplicationException("Error creating event for overlapped read.")
                        End If
                        ' create a manual reset, initial state false event
                        '--------------------------------------------------
                        muOverlappedW.hEvent = CreateEvent(0, 1, 0, vbNullString)
                        GC.Collect()
                        If muOverlappedW.hEvent = 0 Then
                            Throw New System.ApplicationException("Error creating event for overlapped write.")
                        End If

                        'Allocate global buffers 
                        pOvlRd = Marshal.AllocHGlobal(Marshal.SizeOf(muOverlapped))
                        pOvlWr = Marshal.AllocHGlobal(Marshal.SizeOf(muOverlappedW))
                        ' StructureToPtr copies each structure, hEvent included, into its
                        ' unmanaged block. From here on the driver updates only these copies
                        ' during I/O.
                        Marshal.StructureToPtr(muOverlapped, pOvlRd, True)
                        Marshal.StructureToPtr(muOverlappedW, pOvlWr, True)

                        ' Each buffer gets at least 256 bytes. For example, BufferSize 64 gives
                        ' 256-byte buffers, while SetupComm above was given 64.
                        pRcvBuff = Marshal.AllocHGlobal(Math.Max(miBufferSize, 256))
                        pXmtBuff = Marshal.AllocHGlobal(Math.Max(miBufferSize, 256))

                        'We should be up and in communication 
                        '--------------------------------------

                        rc = PurgeComm(mHandleCom, PURGE_TXCLEAR Or PURGE_RXCLEAR)
                        GC.Collect()
                        rc = ClearCommError(mHandleCom, 0, 0)
                        GC.Collect()
                        ' The queues were just purged and the error state cleared, so the first
                        ' read sees only bytes that arrive after Open. All status flags start
                        ' False.
                        mbCommTimeout = False
                        mbCommRcvRdy = False
                        mbCommTxDone = False
                        mbCommError = False
                        mbAsyncWFlag = False
                    Else 'We failed to open the file
                        Throw New CIOChannelException("Unable to open COM" & miPort.ToString)
                    End If
                Catch ex As Exception
                    If ActivityLog.Logger IsNot Nothing Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                    End If
                    ' Every failure in this block, including the CIOChannelExceptions thrown
                    ' above, is logged here, wrapped, and then logged again and swallowed by the
                    ' outer Catch. Open does not pass these failures to its caller.
                    Throw New CIOChannelException(ex.Message, ex)
                End Try
            Else 'The COM port was not set so we throw an exception
                Throw New System.ApplicationException("COM Port not defined, use Port property to set it before invoking InitPort")
            End If

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            Return
        End Try

    End Sub

    '**************************************************************************
    '''<summary> 
    ''' Overloaded open procedure which allows you to set and open the port
    ''' with one method call
    ''' PARAMETERS:
    ''' Port         integer passed by value
    ''' BaudRate     integer passed by value
    ''' DataBit      integer passed by value
    ''' Parity       DataParity Enumeration  ByVal
    ''' StopBit      DataStopBit Enumeration  ByVal
    ''' BufferSize   integer passed byVal
    ''' </summary>
    '''<remarks>  
    ''' If a Property Set Procedure fails it throws its own error so we simple set their 
    ''' associated property value here and allow the system to handle the error reporting.
    ''' </remarks>
    '''<revisionlog>
    '''13-Oct-2006 Second Tier Release
    '''</revisionlog>
    '''**************************************************************************
    Public Overloads Sub Open(ByVal Port As Int32, ByVal BaudRate As Int32, ByVal DataBit As Int32, ByVal Parity As DataParity, ByVal StopBit As DataStopBit, ByVal BufferSize As Int32)
        ' Stores each setting through its property, then calls Open. Timeout and SoftRTS are not
        ' parameters and keep their current values. Because Open only logs its failures, check
        ' IsOpen afterwards.
        Try
            Me.Port = Port
            Me.BaudRate = BaudRate
            Me.DataBit = DataBit
            Me.Parity = Parity
            Me.StopBit = StopBit
            Me.BufferSize = BufferSize
            Call Open()
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    'synchronous read of serial port 
    '-----------------------------------------------------------------------------------------------
    Public Sub ReadUARTBuffer()

        Dim i As Int32
        Dim bytesChar As Int32
        Dim bytesRead As Int32
        Dim rc As Int32
        Dim temp As Int32

        ' On a closed port this returns silently, without logging.
        If mHandleCom = INVALID_HANDLE_VALUE Then
            Exit Sub
        End If

        Dim myTOS As COMMTIMEOUTS
        ' A ReadIntervalTimeout of -1 with zero total read timeouts makes the read return at once
        ' with whatever the driver already holds, up to Bytes2Read bytes. These timeouts stay in
        ' force after this method returns, so a later Read also returns at once, until pSetTimeout
        ' runs again from the Timeout setter or from Open.
        myTOS.ReadIntervalTimeout = -1
        myTOS.ReadTotalTimeoutMultiplier = 0
        myTOS.ReadTotalTimeoutConstant = 0
        myTOS.WriteTotalTimeoutMultiplier = 0
        myTOS.WriteTotalTimeoutConstant = miTimeout

        SetCommTimeouts(mHandleCom, myTOS)

        ' clear the receive Buffer
        mabtRxBuf = Nothing

        ' read COMM port ( serial port )
        ' --------------------------------
        bytesRead = 0
        ' Bytes2Read is passed unchanged. With 0, nothing is read and CommTimeoutFlag is set, and
        ' any value must fit in the Max(BufferSize, 256)-byte receive buffer.
        rc = ReadFile(mHandleCom, pRcvBuff, Bytes2Read, bytesRead, pOvlRd)

        ' Any positive count is copied byte by byte into a new array of exactly that length; for
        ' example, 5 bytes give ReceiveData indexes 0 to 4.
        If bytesRead > 0 Then

            mbCommRcvRdy = True
            ReDim mabtRxBuf((bytesRead - 1))
            For i = 0 To bytesRead - 1
                mabtRxBuf(i) = Marshal.ReadByte(pRcvBuff, i)
            Next
        Else
            mbCommTimeout = True
        End If

    End Sub


    ''' <summary>
    ''' Issues one overlapped ReadFile for up to Bytes2Read bytes and settles it before returning.
    ''' The request either completes at once, goes pending and is waited for on the read event for
    ''' up to Timeout ms, or fails and sets CommErrorFlag. The parameter hides the Bytes2Read
    ''' property inside this method; Read passes the already resolved length. Exceptions are logged
    ''' and not thrown.
    ''' </summary>
    Private Sub OverlappedRead(ByVal Bytes2Read As Int32)
        'The receive record routine retrieves serial input from the communication port
        Dim i As Int32
        Dim readError As Int32
        Dim readStatus As Int32
        Dim bytesRead As Int32
        Dim rc As Int32

        Try


            ' clear the receive Buffer
            mabtRxBuf = Nothing

            ' This records whether the request went pending, and below it decides whether to wait
            ' on the event at all.
            mbWaitOnRead = False

            GC.Collect()
            readStatus = ReadFile(mHandleCom, pRcvBuff, Bytes2Read, bytesRead, pOvlRd)
            GC.Collect()

            If readStatus = 0 Then ' problem with the communications port?
                readError = GetLastError()
                GC.Collect()

                ' ERROR_IO_PENDING means the request is queued. Any other code is a real failure
                ' and leaves ReceiveData as Nothing.
                If readError <> ERROR_IO_PENDING Then
                    ' Mark Comm Error flag
                    mbCommError = True

                Else 'Read did not return any data and we are waiting for some
                    mbWaitOnRead = True
                End If

            Else ' read completed immediately

                If bytesRead > 0 Then

                    mbCommRcvRdy = True
                    ReDim mabtRxBuf(bytesRead - 1)
                    For i = 0 To bytesRead - 1
                        mabtRxBuf(i) = Marshal.ReadByte(pRcvBuff, i)
                    Next
                Else
                    mbCommTimeout = True
                End If
            End If


            If mbWaitOnRead = True Then
                ' We have to wait for read to complete


                ' Wait for it for 10 milliseconds
                GC.Collect()
                ' The fixed sleep comes before the wait, so a pending read can take 10 ms plus up
                ' to Timeout ms; with the default 50 ms timeout, the call can block about 60 ms.
                System.Threading.Thread.Sleep(10)

                ' Waiting for data from other end to come in serial port
                rc = WaitForSingleObject(muOverlapped.hEvent, miTimeout)

                GC.Collect()
                ' WAIT_OBJECT_0 means the driver finished the request and signalled the event, so
                ' GetOverlappedResult with bWait 0 only reads the byte count from the unmanaged
                ' OVERLAPPED block.
                If rc = WAIT_OBJECT_0 Then ' something happened

                    GC.Collect()
                    If GetOverlappedResult(mHandleCom, pOvlRd, bytesRead, 0) = 0 Then
                        ' err
                        GC.Collect()
                        readError = GetLastError()
                        GC.Collect()
                        mbCommError = True
                    Else

                        GC.Collect()
                        ' A completed read with zero bytes happens when the driver's read timeout
                        ' ends the request before any byte arrives, so it is reported as a
                        ' timeout.
                        If bytesRead > 0 Then

                            mbCommRcvRdy = True
                            ReDim mabtRxBuf(bytesRead - 1)

                            For i = 0 To bytesRead - 1
                                mabtRxBuf(i) = Marshal.ReadByte(pRcvBuff, i)
                            Next
                        Else
                            'Timed out on Read
                            mbCommTimeout = True
                        End If
                        mbWaitOnRead = False

                    End If

                ElseIf rc = WAIT_TIMEOUT Then ' nothing came in before the timeout

                    ' The timeout flag is set first. Any bytes counted in bytesRead are still
                    ' copied into ReceiveData, but CommRcvFlag is not set in this branch.
                    mbCommTimeout = True
                    mbWaitOnRead = False

                    If bytesRead > 0 Then
                        ReDim mabtRxBuf(bytesRead - 1)
                        For i = 0 To bytesRead - 1
                            mabtRxBuf(i) = Marshal.ReadByte(pRcvBuff, i)
                        Next
                    End If

                Else
                    'Error readError
                    mbCommError = True

                End If

            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Copies Buffer into the unmanaged transmit buffer and sends it with one overlapped WriteFile,
    ''' blocking until the request completes. The result is inverted: True means failure or nothing
    ''' sent, and False means the write completed. A pending write is waited for with no time limit,
    ''' so completion depends on the driver finishing the request. Write and WriteNoPurge turn a
    ''' True result into an exception.
    ''' </summary>
    Private Function OverlappedWrite(ByVal Buffer() As Byte) As Boolean
        'Writes given data to the communications port
        Dim rc As Int32
        Dim n As Int32
        Dim writeError As Int32
        Dim result As Boolean
        Dim zErrs As Int32
        Dim i As Int32
        Dim dwBytes As Int32

        Try
            'Verify records are valid
            '-------------------------
            If pXmtBuff.ToInt64 = 0 Then
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "OverlappedWrite: Tranmit pointer is zero")
                End If
                Return True
            ElseIf Buffer Is Nothing Then
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "OverlappedWrite: Buffer is empty")
                End If
                Return True
            End If

            'Preparing data for write
            '------------------------------
            For i = 0 To UBound(Buffer)
                ' Buffer must fit in the Max(BufferSize, 256)-byte transmit buffer. A zero-length
                ' array has UBound -1, so the loop does not run and dwBytes becomes 0.
                Marshal.WriteByte(pXmtBuff, i, Buffer(i))
            Next
            ' This is the element count: 3 for an array whose UBound is 2.
            dwBytes = UBound(Buffer) + 1

            'Submit data for async write
            '-----------------------------
            GC.Collect()
            rc = WriteFile(mHandleCom, pXmtBuff, dwBytes, n, pOvlWr)
            GC.Collect()

            If rc = 0 Then 'Problem with COM port

                writeError = GetLastError()
                GC.Collect()
                If (writeError <> ERROR_IO_PENDING) Then    'Changed from a check for zero to check for IO Pending
                    'WriteFile failed, Mark Flag
                    mbCommError = True
                    result = True

                Else 'Async Write is pending
                    'write is pending
                    GC.Collect()
                    ' INFINITE means only the event can end this wait. The event is signalled when
                    ' the driver completes the request, and with pSetTimeout's settings the write
                    ' total timeout of Timeout ms bounds that.
                    writeError = WaitForSingleObject(muOverlappedW.hEvent, INFINITE)
                    GC.Collect()

                    If writeError = WAIT_OBJECT_0 Then

                        GC.Collect()
                        If GetOverlappedResult(mHandleCom, pOvlWr, n, 0) = 0 Then
                            result = True 'Return error writeError "GetOverlappedResult failed"
                        Else
                            result = False 'Return success
                        End If
                        GC.Collect()

                    Else
                        'Return writeError "WaitForSingleObject failed on write."
                        result = True
                    End If
                End If

            Else 'Write succeeded

                'Return success
                result = False
            End If
            Return result

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            Exit Function
        End Try
    End Function
    ' Set the serial port timeout...
    '-----------------------------------------------------------------------------------------------
    Private Sub pSetTimeout()

        ' Sets a total read limit of Timeout ms with no interval limit: a read returns when the
        ' requested count arrives or Timeout ms after it starts, with whatever has come in. Writes
        ' get the same constant. With Timeout 0 every field is zero, so no timeouts apply and
        ' reads wait for the full count. It runs from the Timeout setter and from Open;
        ' ReadUARTBuffer replaces these values until the next call.
        Try
            If mHandleCom = INVALID_HANDLE_VALUE Then Exit Sub
            Dim myTOS As COMMTIMEOUTS
            myTOS.ReadIntervalTimeout = 0
            myTOS.ReadTotalTimeoutMultiplier = 0
            myTOS.ReadTotalTimeoutConstant = miTimeout
            myTOS.WriteTotalTimeoutMultiplier = 0
            myTOS.WriteTotalTimeoutConstant = miTimeout

            SetCommTimeouts(mHandleCom, myTOS)

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    'Perform an asynchronous read of up to 'Bytes2Read'
    '-----------------------------------------------------------------
    Public Sub Read()
        Try
            moThreadRx = Nothing

            ' A Bytes2Read of 0 reads up to BufferSize, the size of the receive buffer of this
            ' open; with the default 256 the read asks for up to 256 bytes.
            Dim liBytes2Read As Int32 = miBytes2Read
            If liBytes2Read = 0 Then
                liBytes2Read = miBufferSize
            End If

            ' A closed port and any failure from OverlappedRead end in the outer Catch, which only
            ' logs. Read does not throw, so results come only through ReceiveData and the flags.
            If mHandleCom = INVALID_HANDLE_VALUE Then
                Throw New ApplicationException("Please initialize and open port before using this method")
            End If

            Try
                Call OverlappedRead(liBytes2Read)

            Catch ex As Exception
                Throw New ApplicationException("Read Error: " + ex.Message, ex)
            End Try
            
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ' synchrous port write....
    '-----------------------------------------------------------------------------------------------
    Public Sub WriteUARTBuffer(ByVal WaitTime As Int32)

        Dim bytesWritten As Int32
        Dim bytesToWrite As Int32
        Dim lngRet As Long
        Dim cntr As Int32

        ' Unlike Write, this method throws to its caller, both for a closed port and for any
        ' exception in the copy-and-send block, which is logged and then rethrown.
        If mHandleCom = INVALID_HANDLE_VALUE Then
            Throw New System.ApplicationException("Please initialize and open port before using this method")
        End If
        If mbSoftRTS Then
            Rts = True
            Dtr = True
        End If

        mbWaitOnWrite = True

        ' clear the communication buffers
        '-----------------------------------------------------------------------------------------------
        PurgeComm(mHandleCom, PURGE_TXCLEAR Or PURGE_RXCLEAR)

        ' The purge above also drops unread input still in the driver queue; ReceiveData itself is
        ' not touched.
        mbCommTxDone = False

        'Write temporary buffer to transmit buffer
        '------------------------------------------------------------------
        Try
            bytesWritten = 0

            If Not pXmtBuff.ToInt64 = 0 Then
                If Not mabtTmpTxBuf Is Nothing Then
                    For cntr = 0 To UBound(mabtTmpTxBuf)
                        Marshal.WriteByte(pXmtBuff, cntr, mabtTmpTxBuf(cntr))
                    Next
                    bytesToWrite = UBound(mabtTmpTxBuf) + 1
                    ' The handle is overlapped, so WriteFile can return while the write is still
                    ' pending, and nothing here waits on the write event. The Sleep below stands
                    ' in for completion. For example, 10 bytes at 9600 baud with 8 data bits, no
                    ' parity and 1 stop bit (10 bits per byte) take about 10 ms, so WaitTime
                    ' should be at least that.
                    lngRet = WriteFile(mHandleCom, pXmtBuff, bytesToWrite, bytesWritten, pOvlWr)
                Else
                    If ActivityLog.Logger IsNot Nothing Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "OverlappedWrite: Buffer is empty")
                    End If
                End If
            Else
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "OverlappedWrite: Tranmit pointer is zero")
                End If
            End If

            System.Threading.Thread.Sleep(WaitTime)
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            Throw
        End Try

        mbWaitOnWrite = True
        ' This flag is set after the wait whatever WriteFile returned, including when nothing was
        ' sent because TransmitData was Nothing.
        mbCommTxDone = True
    End Sub

    ''' <summary>
    ''' Sends TransmitData through OverlappedWrite and blocks until the driver completes it. Both
    ''' queues are purged first, so unread input is discarded. A failed write is logged by the inner
    ''' and outer Catch, is not thrown, and leaves CommTxDoneFlag unchanged; success sets it True.
    ''' </summary>
    Public Sub Write()

        Try
            If mHandleCom = INVALID_HANDLE_VALUE Then
                Throw New System.ApplicationException("Please initialize and open port before using this method")
            End If

            PurgeComm(mHandleCom, PURGE_TXCLEAR Or PURGE_RXCLEAR)

            If mbSoftRTS Then
                Rts = True
                Dtr = True
            End If
            mbWaitOnWrite = True
            'Write temporary buffer to transmit buffer
            '------------------------------------------------------------------
            Try
                If OverlappedWrite(mabtTmpTxBuf) Then
                    Throw New ApplicationException("Error in overlapped write")
                End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
                Throw
            End Try
            mbCommTxDone = True
            mbWaitOnWrite = False
            moThreadTx = Nothing
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works like Write, except the queues are not purged before sending, so input received so far
    ''' stays readable. Only a failed write purges and aborts both directions before the error is
    ''' logged and swallowed.
    ''' </summary>
    Public Sub WriteNoPurge(ByVal Protocol As String)

        Try
            If mHandleCom = INVALID_HANDLE_VALUE Then
                Throw New System.ApplicationException("Please initialize and open port before using this method")
            End If

            If mbSoftRTS Then
                Rts = True
                Dtr = True
            End If

            mbWaitOnWrite = True
            'Write temporary buffer to transmit buffer
            '------------------------------------------------------------------
            Try
                If OverlappedWrite(mabtTmpTxBuf) Then
                    PurgeComm(mHandleCom, PURGE_RXABORT Or PURGE_RXCLEAR Or PURGE_TXABORT Or PURGE_TXCLEAR)
                    Throw New ApplicationException("Error in overlapped write")
                End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
                Throw
            End Try
            mbCommTxDone = True
            mbWaitOnWrite = False
            moThreadTx = Nothing
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' TransmitCommChar places the byte ahead of any output already queued, so it can go out before
    ''' data from an earlier write. It does not use the transmit buffer or TransmitData. On failure,
    ''' both queues are purged and aborted and the error is logged and swallowed; CommTxDoneFlag is
    ''' set only on success.
    ''' </summary>
    Public Sub WriteSingleChar(ByVal Val As Byte, ByVal Protocol As String)
        Dim bl As Boolean
        Try
            If mHandleCom = INVALID_HANDLE_VALUE Then
                Throw New System.ApplicationException("Please initialize and open port before using this method")
            End If
            If mbSoftRTS Then
                Rts = True
                Dtr = True
            End If
            Try
                bl = TransmitCommChar(mHandleCom, Val)
                If Not bl Then
                    PurgeComm(mHandleCom, PURGE_RXABORT Or PURGE_RXCLEAR Or PURGE_TXABORT Or PURGE_TXCLEAR)
                    Throw New ApplicationException("TransmitCommChar failed.")
                End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
                Throw
            End Try
            mbCommTxDone = True
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

#End Region

End Class
