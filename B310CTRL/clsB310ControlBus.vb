' Runs a serial bus of four controller slots plus one new-hardware slot from a timer callback, and
' lets controller objects read and write 64-byte configuration blocks between scans. On each tick
' CommThread does one of two things: it acknowledges a pause request, or it runs reconfiguration,
' a periodic info scan, an input read and an output write. That work goes through helpers that
' build request frames, send them through the RS-232 wrapper, validate replies and hand the data
' to hardware objects. Two frame formats are built: CRC16-checked frames in DoModbusFunction,
' WriteConfig and ReadConfig, and XOR-checked frames with a two-byte preamble in DoTMFCFunction.
' WriteConfig and ReadConfig share the port with the timer cycle through the mbCommPauseReq and
' mbCommPauseAck handshake. Failures go to ModbusError, which counts them and deactivates
' hardware, and the constructor fills the CRC tables before any frame can be built.
Option Explicit On

Imports System.Management ' Add a Reference (project/Add Reference)to the .NET tab "System.Management"
Imports System.Runtime.InteropServices

Partial Public Class clsB310ControlBus
    Implements IDisposable
#Region "Private Members----------------------------------"
    ''' <summary>
    ''' Stored only when the setter receives 19200 or 38400. Any other value leaves the previous
    ''' rate in place, which is 0 when the constructor was given an unsupported rate.
    ''' </summary>
    Private miBaudRate As Integer
    ''' <summary>
    ''' Held in the range 1 to 99 by the CommPort setter, which turns out-of-range input into 99
    ''' instead of rejecting it.
    ''' </summary>
    Private miCommPort As Integer
    ''' <summary>
    ''' Expected reply length for the transaction in progress. Each sender sets it before handing it
    ''' to the port as Bytes2Read, and the same value then places the CRC check on the last two
    ''' expected bytes.
    ''' </summary>
    Private miBytesToRead As Integer
    ''' <summary>
    ''' When true, the next active CommThread cycle resets miLoopCnt, calls GetModInfo and clears
    ''' the flag again. CommThread sets it every 60 cycles, and callers can set it at any time
    ''' through ScanFlag.
    ''' </summary>
    Private mbScanFlag As Boolean
    ''' <summary>
    ''' When true, CommThread calls SetUnitID in place of all other bus work for that cycle and then
    ''' clears the flag, so reconfiguration outranks scanning, input reads and output writes.
    ''' </summary>
    Private mbReConfig As Boolean
    Private miOldNum As Integer
    ''' <summary>
    ''' Added to function &amp;H20 in DoModbusFunction to form the function byte, and used as the
    ''' target slot for the new address in DoTMFCFunction.
    ''' </summary>
    Private miNewNum As Integer
    Private mabBlockBuff() As Byte
    ''' <summary>
    ''' Pause handshake between the configuration transfers and the timer cycle. A caller raises the
    ''' request, the next tick answers with the acknowledgement and leaves the port alone, and the
    ''' caller clears both flags when it is done.
    ''' </summary>
    Private mbCommPauseReq As Boolean
    Private mbCommPauseAck As Boolean
    ''' <summary>
    ''' Consulted only by DoModbusFunction, where true selects WriteUARTBuffer with miCommDelay and
    ''' ReadUARTBuffer in place of the plain Write and Read calls.
    ''' </summary>
    Private mbDotNetCommDly As Boolean = True
    ''' <summary>
    ''' Delay value passed to WriteUARTBuffer when mbDotNetCommDly is true. It is exposed as
    ''' CommReadDelay and defaults to 40.
    ''' </summary>
    Private miCommDelay As Integer = 40
    ' Received Buffer For Modbus Communication.
    Private mabRcvBuff() As Byte
    ''' <summary>
    ''' The single port wrapper shared by the timer cycle and the configuration transfers. Only the
    ''' pause handshake keeps the two from driving it at the same time.
    ''' </summary>
    Private objRS232 As clsRS232
    ''' <summary>
    ''' When true, every outgoing frame gets 14 trailing &amp;HFF bytes after its check bytes. After
    ''' each write the code then waits 4 ms and drops RTS itself.
    ''' </summary>
    Private mbSoftRTS As Boolean = False
    ''' <summary>
    ''' Four controller slots, indices 0 to 3. Each is created in the constructor with its own index
    ''' and a reference back to this bus, and Dispose sets each to Nothing.
    ''' </summary>
    Private objControllers(3) As clsB310Controller
    ''' <summary>
    ''' Extra controller created with number 8. ModbusError and DoTMFCFunction both treat ControlNum
    ''' 8 as a slot of its own.
    ''' </summary>
    Private objNewHardware As clsB310Controller
    ''' <summary>
    ''' Timer whose callback is CommThread. Status reports Active whenever this reference is not
    ''' Nothing, and Dispose clears it.
    ''' </summary>
    Private objCtrlBusTmr As Threading.Timer
    Private moStateObj As StateObject
    ''' <summary>
    ''' True while a CommThread cycle is running. A tick that finds it set does no bus work, and the
    ''' port setters and Dispose wait on it before closing the port.
    ''' </summary>
    Private mbInTimer As Boolean = False
    ''' <summary>
    ''' Two 256-entry lookup tables read by CalcCRC16. InitializeCRCTables fills them, and the
    ''' constructor calls it before anything else.
    ''' </summary>
    Private HiCRC(255) As Byte
    Private LoCRC(255) As Byte
    Private StopThrd As Boolean
    ''' <summary>
    ''' Counts of successful input reads and output writes across all hardware. Each one wraps to 0
    ''' once it passes 1,000,000.
    ''' </summary>
    Private miGoodGetInp As Integer
    Private miGoodSetOut As Integer
    ''' <summary>
    ''' Timer period in milliseconds, 2000 by default. The setter applies a new value to a running
    ''' timer straight away.
    ''' </summary>
    Private miCtrlBusRefreshTime As Integer
    ''' <summary>
    ''' Interval pushed to every controller's ControlTimerInterval, 1000 by default.
    ''' </summary>
    Private miCtrlThreadRate As Integer
    ''' <summary>
    ''' Counts active cycles since the last info scan. When it reaches 60 (&amp;H3C), CommThread
    ''' sets mbScanFlag.
    ''' </summary>
    Private miLoopCnt As Integer
    Private mTrayIcon As System.Drawing.Icon = New System.Drawing.Icon("C:\DORVONIA\BF310.ico")
    Private mNotifyIcon As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' One-element array that holds the only entry of the tray context menu.
    ''' </summary>
    Private mMenuItems(0) As System.Windows.Forms.MenuItem
    Private msVersion As String = "B115CTRL Rev 4"
    ''' <summary>
    ''' Cleared at the start of every active CommThread cycle.
    ''' </summary>
    Private mbHdwActiveFlag As Boolean
    Private miCommOpenRetries As Integer = 0

#End Region
#Region "Public Properties---------------------------------"
    ''' <summary>
    ''' Ends the host process at once with the given exit code. The only call is in EndBF310CTRL,
    ''' after Dispose.
    ''' </summary>
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Int32)

    ''' <summary>
    ''' Both functions return nonzero on success. InLineDelay uses them to time short busy-wait
    ''' delays with sub-millisecond resolution.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceFrequency")> _
    Private Shared Function QueryPerformanceFrequency(ByRef lpFrequency As Int64) As Int32
    End Function

    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceCounter")> _
    Private Shared Function QueryPerformanceCounter(ByRef lpCounter As Int64) As Int32
    End Function

    Public Property Baudrate() As Integer
        Get
            ' Every access to the logged properties writes an entry when a logger exists, so
            ' polling them at a high rate adds one log line per read.
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus-BaudRate-Get")
            End If
            Return miBaudRate
        End Get
        Set(ByVal Value As Integer)
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus BuadRate-Set")
            End If
            Try
                ' Values other than 19200 and 38400 are dropped silently. The port is still closed
                ' and OpenComm still runs, so any assignment restarts communication; setting 9600,
                ' for example, keeps the old rate but reopens.
                If (Value = 19200 Or Value = 38400) Then
                    miBaudRate = Value
                End If
                ' The port is touched only once the wrapper exists. The constructor assigns
                ' Baudrate and CommPort before creating it, so there these setters only validate
                ' and store.
                If Not objRS232 Is Nothing Then
                    If objRS232.IsOpen = True Then
                        If Not objCtrlBusTmr Is Nothing Then
                            ' Stopping the timer first keeps new cycles from starting. The wait
                            ' that follows lets a cycle already in progress finish before the port
                            ' is closed under it.
                            objCtrlBusTmr.Change(-1, -1)
                            objCtrlBusTmr.Dispose()
                        End If
                        ' Sleeps in 100 ms steps with no time limit, so this returns only when the
                        ' running cycle finishes.
                        While mbInTimer = True
                            System.Threading.Thread.Sleep(100)
                        End While
                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set
    End Property

    Public Property CommPort() As Integer
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - CommPort-Get")
            End If
            Return miCommPort
        End Get
        Set(ByVal Value As Integer)
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus- CommPort - Set")
            End If
            Try
                ' Out-of-range numbers are mapped rather than refused: 0 or -3 becomes 99, 150
                ' becomes 99, and 5 stays 5.
                If Value < 1 Then
                    Value = 99
                End If
                If Value > 99 Then
                    Value = 99
                End If
                miCommPort = Value
                ' Uses the same stop, wait, close and reopen sequence as the Baudrate setter, so
                ' changing the port number always restarts communication when the wrapper exists.
                If Not objRS232 Is Nothing Then
                    If objRS232.IsOpen = True Then
                        If Not objCtrlBusTmr Is Nothing Then
                            objCtrlBusTmr.Change(-1, -1)
                            objCtrlBusTmr.Dispose()
                        End If
                        While mbInTimer = True
                            System.Threading.Thread.Sleep(100)
                        End While
                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set
    End Property

    Public Property SoftRTS() As Boolean
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - SoftRTS - Get")
            End If
            Return mbSoftRTS
        End Get
        Set(ByVal Value As Boolean)
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - SoftRTS - Set")
            End If
            ' Stored even before the port wrapper exists, because the frame builders read
            ' mbSoftRTS directly to decide padding and the RTS drop.
            mbSoftRTS = Value
            If Not objRS232 Is Nothing Then
                objRS232.SoftRTS = mbSoftRTS
            End If
        End Set
    End Property

    Public ReadOnly Property Status() As String
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - Status - Get")
            End If
            ' Reflects only whether a timer reference is held. It says nothing about whether the
            ' port is open or any hardware answers.
            If Not objCtrlBusTmr Is Nothing Then
                Return "Active"
            Else
                Return "Inactive"
            End If
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return msVersion
        End Get
    End Property

    ' Lookup to provide controller object for caller.
    Default Public ReadOnly Property Controllers(ByVal Index As Integer) As clsB310Controller
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - Controllers - Get")
            End If
            ' Indices outside 0 to 3 return Nothing instead of throwing. Because this is the
            ' default property, indexing the bus object directly returns the controller in that
            ' slot.
            If Index < 0 Or Index > 3 Then
                Controllers = Nothing
            Else
                Controllers = objControllers(Index)
            End If
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - Controllers - Get")
            End If
        End Get
    End Property

    Public ReadOnly Property NewHardware() As clsB310Controller
        Get
            Return objNewHardware
        End Get
    End Property

    Public Property ScanFlag() As Boolean
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - ScanFlag - Get")
            End If
            Return mbScanFlag
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True asks for an info scan on the next active cycle, which also resets the
            ' 60-cycle count. CommThread clears the flag after GetModInfo.
            mbScanFlag = Value
        End Set
    End Property

    ' Property to allow the main communication loop to be paused.
    Public Property PauseBusCommThread() As Boolean
        Get
            ' Reading returns the acknowledgement, not the request. After writing True, a caller
            ' polls until this reads True, meaning CommThread has seen the request and stopped
            ' using the port. Writing False lets the next tick resume work and clear the
            ' acknowledgement.
            Return mbCommPauseAck
        End Get
        Set(ByVal Value As Boolean)
            mbCommPauseReq = Value
        End Set
    End Property

    Public Property DotNetCommDly() As Boolean
        Get
            ' Read on every request in DoModbusFunction to choose between the two write and read
            ' styles of the port wrapper.
            Return mbDotNetCommDly
        End Get
        Set(ByVal Value As Boolean)
            mbDotNetCommDly = Value
        End Set
    End Property

    Public Property CommReadDelay() As Integer
        Get
            Return miCommDelay
        End Get
        Set(ByVal Value As Integer)
            miCommDelay = Value
        End Set
    End Property

    Public Property CtrlBusRefreshTime() As Integer
        Get
            Return miCtrlBusRefreshTime
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored even without a timer. With one, both the due time and the period
            ' change, so the next cycle comes one full period after this call.
            miCtrlBusRefreshTime = Value
            If Not objCtrlBusTmr Is Nothing Then
                objCtrlBusTmr.Change(miCtrlBusRefreshTime, miCtrlBusRefreshTime)
            End If
        End Set
    End Property

    Public ReadOnly Property GoodGetInpCount() As Integer
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - GoodGetInputCount")
            End If
            Return miGoodGetInp
        End Get
    End Property

    Public ReadOnly Property GoodSetOutCount() As Integer
        Get
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - GoodSetOutputCount")
            End If
            Return miGoodSetOut
        End Get
    End Property

    Public ReadOnly Property CommThreadStatus()
        Get
            ' The property is declared without a type, so it returns this Boolean as Object. It is
            ' true only while a cycle is in progress.
            Return mbInTimer
        End Get
    End Property

    ' The systems preferred CommThread time delay between scans.  Default 1000 ms.
    Public Property ControlThreadRate() As Integer
        Get
            Return miCtrlThreadRate
        End Get
        Set(ByVal Value As Integer)
            ' All four controller slots must exist, so this can be set only between construction
            ' and Dispose, which sets the slots to Nothing.
            miCtrlThreadRate = Value

            ' Set controller control refresh rate.
            For liCtrl = 0 To 3
                objControllers(liCtrl).ControlTimerInterval = miCtrlThreadRate
            Next

        End Set
    End Property

#End Region

#Region "Constructor/Destructor"

    Public Sub New(ByVal iCommPort As Integer, ByVal iBaudRate As Integer)
        Try
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - New")
            End If
            ' The CRC tables are filled first so that any frame built later, including any during
            ' OpenComm, gets a checksum from filled tables.
            InitializeCRCTables()
            miGoodGetInp = 0
            miGoodSetOut = 0
            ' Defaults: a 2000 ms bus period and a 1000 ms controller interval, with both success
            ' counters at zero.
            miCtrlBusRefreshTime = 2000
            miCtrlThreadRate = 1000
            moStateObj = New StateObject
            mbReConfig = False
            mbCommPauseReq = False
            mbCommPauseAck = False
            Me.objCtrlBusTmr = Nothing
            ' These run while objRS232 is still Nothing, so the setters only validate and store.
            ' The port is opened once, by the OpenComm call further down.
            Me.CommPort = iCommPort
            ' An unsupported rate leaves miBaudRate at 0 at this point, because the setter stores
            ' only 19200 or 38400.
            Me.Baudrate = iBaudRate
            objRS232 = New B310CTRL.clsRS232

            ' Set controller control refresh rate.
            For liCtrl As Integer = 0 To 3
                ' Each slot gets its index and this bus. The interval is set to 1000 directly
                ' rather than through ControlThreadRate, matching that property's default.
                objControllers(liCtrl) = New clsB310Controller(liCtrl, Me)
                objControllers(liCtrl).ControlTimerInterval = 1000
                If (objControllers(liCtrl) Is Nothing) Then
                End If

            Next

            ' Number 8 marks the new-hardware slot, which ModbusError deactivates on its first
            ' failure rather than after retries.
            objNewHardware = New clsB310Controller(8, Me)
            If (objNewHardware Is Nothing) Then
            End If
            ' Runs only after all five controller objects exist.
            OpenComm()

            ' Runs last because the tray text reads Status, CommPort and Baudrate, which are only
            ' meaningful once the port has been opened.
            Initializenotifyicon()
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - New")
            End If
        Catch ex As Exception
            ' Any failure is only logged. The caller still receives an object, which may lack its
            ' port, some controllers or its tray icon.
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    Overloads Sub Dispose() Implements IDisposable.Dispose
        If Not ActivityLog.Logger Is Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - Dispose")
        End If
        ' Does all the cleanup; this overload adds only logging and the finalizer suppression.
        Dispose(True)
        ' Take this object off the Finalization queue
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
        If Not ActivityLog.Logger Is Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - Dispose")
        End If
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Dispose method may get called by a user or by the finalizer.
        ' If called by the finalizer then disposing is set to false.
        ' When called by the finalizer, do not reference other objects,
        ' i.e. do not call the Dispose method of any other objects.
        Try
            ' If disposing equals true, the Dispose method has been
            ' called by a user and its is unmanaged resources can
            ' be disposed.
            If disposing Then
            End If
            ' Hides the icon first so it leaves the tray right away, even if a later step throws.
            If Not mNotifyIcon Is Nothing Then
                mNotifyIcon.Visible = False
                mNotifyIcon = Nothing
            End If
            ' Stop periodic bus timer.
            If Not (objCtrlBusTmr Is Nothing) Then
                ' The timer is stopped before the port is closed so that no new cycle can start on
                ' a closed port.
                objCtrlBusTmr.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                objCtrlBusTmr.Dispose()
                objCtrlBusTmr = Nothing
            End If

            ' Wait for any in progress comm threads to terminate.
            Dim dtStart As DateTime = Now
            ' Busy-waits without sleeping. DateDiff counts whole second boundaries crossed, so a
            ' still-running cycle is waited on for about two to three seconds, and then the port
            ' is closed regardless.
            While mbInTimer And (DateDiff(DateInterval.Second, dtStart, Date.Now) < 3)
                ' Wait here for Timer thread to complete before disposing of com port.
            End While

            ' Release the Serial port (blocks)
            If (Not objRS232 Is Nothing) Then
                ' After this objRS232 is Nothing, so later Baudrate or CommPort assignments only
                ' store their value and do not reopen the port.
                objRS232.Close()
                objRS232 = Nothing
            End If

            ' Close Controller objects.
            For liCtrl As Integer = 0 To 3
                If Not (objControllers(liCtrl) Is Nothing) Then
                    ' Each controller is disposed and its slot cleared. After this the indexer
                    ' returns Nothing and ControlThreadRate can no longer be set.
                    Call objControllers(liCtrl).Dispose()
                    objControllers(liCtrl) = Nothing
                End If
            Next

            ' Release any unmanaged resources associated with this object here.
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

#End Region

    ' Called by controller object to write a configuration block to a connected controller over the network.
    Friend Function WriteConfig(ByVal Unit As Integer, ByVal Block As Integer, ByVal Data() As Byte) As Boolean
        ' Pause communication thread.
        Me.mbCommPauseReq = True

        ' Wait for the communication loop to release the comm resource.
        While Not mbCommPauseAck
            ' do nothing
        End While

        ' The loop above spins without sleeping until CommThread acknowledges, so it returns only
        ' while the bus timer is running. Every exit below clears both pause flags so scanning can
        ' resume.
        Try
            ' Storage for CRC16 result
            Dim abCRC16(1) As Byte
            ' Send a write request.
            Dim iWriteBytes As Short

            ' A Unit above 255 throws here, inside the Try, and the function returns False through
            ' ErrExit. The same applies to Block at its byte assignment.
            Dim bDevID As Byte = Unit

            ' Allocate buffer for sent message.
            Dim abMessage As Byte()

            ' Software RTS requires these extra bytes for the Intellicon w/ auto mode pin.
            If mbSoftRTS = True Then
                ' The frame is 70 bytes, indices 0 to 69: unit, command, block, length, 64 data
                ' bytes and two CRC bytes. Software RTS adds 14 padding bytes, for 84 in all.
                abMessage = New Byte(83) {}
            Else
                abMessage = New Byte(69) {}
            End If


            ' Reset Initial outgoing message array.
            abMessage(0) = bDevID
            abMessage(1) = &H11 'Write command.
            abMessage(2) = Block
            abMessage(3) = &H40 '64 bytes of data to write.

            ' Fill in Data portion of message.
            For i = 0 To 63
                ' Data must hold at least 64 bytes, or the index error ends the call with False.
                ' Any bytes past the 64th are ignored.
                abMessage(4 + i) = Data(i)
            Next

            ' Calculate CRC
            CalcCRC16(abMessage, 68, abCRC16)

            ' The CRC covers bytes 0 to 67, so the padding bytes fall outside it. abCRC16(0) goes
            ' out first.
            abMessage(68) = abCRC16(0)
            abMessage(69) = abCRC16(1)

            ' Clear out rest of bytes for SoftRTS
            If mbSoftRTS Then
                For i = 70 To 83
                    abMessage(i) = &HFF
                Next
            End If

            ' The read length also positions the CRC check below. With 5, the CRC of received
            ' bytes 0 to 2 must equal bytes 3 and 4.
            miBytesToRead = 5 ' 03, EE, CRC, CRC

            objRS232.TransmitData = abMessage
            ' Write out to Com port.
            objRS232.Write()

            If mbSoftRTS = True Then
                ' Gives the frame 4 ms by busy-wait before RTS is dropped; this applies only when
                ' software RTS is on.
                Me.InLineDelay(4)
                objRS232.Rts = False
            End If


            ' Tx complete notification
            If (objRS232.CommTxDoneFlag = False) Then
                ' Timeout is put back to 40 on every exit path. Only the reply read below runs
                ' with 100.
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If
            ' Raises the read timeout to 100 for the reply and clears the transmit flag so the
            ' next transaction starts with it unset.
            objRS232.Timeout = 100
            objRS232.CommTxDoneFlag = False

            objRS232.Bytes2Read = miBytesToRead

            ' Read Serial bytes.
            Call objRS232.Read()

            If (objRS232.CommTimeoutFlag = True) Then
                ' Each failure check clears the flag it tested so the next transaction starts
                ' clean, then releases the pause and returns False.
                objRS232.CommTimeoutFlag = False
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Communication Error
            If (objRS232.CommErrorFlag = True) Then
                objRS232.CommErrorFlag = False
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Received response
            If (objRS232.CommRcvFlag = False) Then
                ' other error?
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If
            objRS232.CommRcvFlag = False

            mabRcvBuff = objRS232.ReceiveData

            ' A reply shorter than two bytes fails here, before its address and command bytes are
            ' indexed.
            If UBound(mabRcvBuff) < 1 Then
                ' did not receive a good response.  error.
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Check response for bad device
            If mabRcvBuff(0) <> bDevID Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Check response for good response
            If mabRcvBuff(1) <> &H11 Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Check CRC
            Call CalcCRC16(mabRcvBuff, miBytesToRead - 2, abCRC16)

            ' A reply shorter than the expected length makes this indexing throw. The Catch logs
            ' it and the function returns False.
            If (mabRcvBuff(miBytesToRead - 2) <> abCRC16(0)) Or (mabRcvBuff(miBytesToRead - 1) <> abCRC16(1)) Then
                ' Bad Comm CRC
                objRS232.Timeout = 40
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return False
            End If

            ' Good Message Rcvd
            objRS232.Timeout = 40
            Me.mbCommPauseReq = False
            Me.mbCommPauseAck = False

            ' The result is never assigned on any other path, including ErrExit, so those paths
            ' all return False.
            WriteConfig = True

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            GoTo ErrExit
        End Try
        Exit Function

' Reached only from the Catch. It restores the timeout and releases the pause so CommThread can
' resume.
ErrExit:

        objRS232.Timeout = 40
        Me.mbCommPauseReq = False
        Me.mbCommPauseAck = False

    End Function

    ' Called by controller object to retrieve a configuration block from a connected controller over the network.
    Friend Function ReadConfig(ByVal Unit As Integer, ByVal Block As Integer) As Byte()
        ' Pause communication thread.
        Me.mbCommPauseReq = True

        ' Wait for the communication loop to release the comm resource.
        While Not mbCommPauseAck
            ' do nothing
        End While

        ' Uses the same pause handshake as WriteConfig. Every failure, including a Unit or Block
        ' above 255, returns Nothing.
        Try
            ' Storage for CRC16 result
            Dim abCRC16(1) As Byte
            ' Send a write request.

            Dim bDevID As Byte = Unit

            ' Allocate buffer for sent message.
            Dim abMessage As Byte()

            ' Software RTS requires these extra bytes for the Intellicon w/ auto mode pin.
            If mbSoftRTS = True Then
                ' The request is 5 bytes: unit, &H10, block and two CRC bytes computed over the
                ' first three. Software RTS pads it to 19 bytes with &HFF.
                abMessage = New Byte(18) {}
            Else
                abMessage = New Byte(4) {}
            End If

            ' Reset Initial outgoing message array.
            abMessage(0) = bDevID
            abMessage(1) = &H10
            abMessage(2) = Block
            Call CalcCRC16(abMessage, 3, abCRC16)
            abMessage(3) = abCRC16(0)
            abMessage(4) = abCRC16(1)

            ' Clear out rest of bytes for SoftRTS
            If mbSoftRTS Then
                For i = 5 To 18
                    abMessage(i) = &HFF
                Next
            End If

            ' Expected reply: unit, &H10, two further header bytes, 64 data bytes at positions 4
            ' to 67, and the CRC at 68 and 69.
            miBytesToRead = 70 ' 02, EE, Data(64), CRC, CRC

            objRS232.TransmitData = abMessage
            ' Write out to Com port.
            objRS232.Write()

            If mbSoftRTS Then
                Me.InLineDelay(4)
                objRS232.Rts = False
            End If


            ' Tx complete notification
            If (objRS232.CommTxDoneFlag = False) Then
                ' Unlike WriteConfig, this method never changes objRS232.Timeout, so the reply is
                ' read with whatever timeout is already set.
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If
            objRS232.CommTxDoneFlag = False

            objRS232.Bytes2Read = miBytesToRead

            ' Read Serial bytes.
            Call objRS232.Read()

            If (objRS232.CommTimeoutFlag = True) Then
                ' Each failure clears the flag it tested, releases the pause and returns Nothing.
                objRS232.CommTimeoutFlag = False
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Communication Error
            If (objRS232.CommErrorFlag = True) Then
                objRS232.CommErrorFlag = False
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Received response
            If (objRS232.CommRcvFlag = False) Then
                ' other error?
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If
            objRS232.CommRcvFlag = False

            mabRcvBuff = objRS232.ReceiveData

            ' Check for valid data
            If UBound(mabRcvBuff) < 1 Then
                ' did not receive a good response.  error.
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Check response for bad device
            If mabRcvBuff(0) <> bDevID Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Check response for good response
            If mabRcvBuff(1) <> &H10 Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Length is checked before the CRC so that positions 68 and 69 exist. A short reply
            ' returns Nothing without throwing.
            If UBound(mabRcvBuff) < (miBytesToRead - 1) Then
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Check CRC
            Call CalcCRC16(mabRcvBuff, miBytesToRead - 2, abCRC16)

            If (mabRcvBuff(miBytesToRead - 2) <> abCRC16(0)) Or (mabRcvBuff(miBytesToRead - 1) <> abCRC16(1)) Then
                ' Bad Comm CRC
                Me.mbCommPauseReq = False
                Me.mbCommPauseAck = False
                Return Nothing
            End If

            ' Good Message Rcvd
            ' Copy Rx data in return array
            abMessage = New Byte(63) {}

            ' The returned block is received bytes 4 to 67: element 0 is byte 4 and element 63 is
            ' byte 67.
            For i = 0 To 63
                abMessage(i) = mabRcvBuff(i + 4)
            Next

            Me.mbCommPauseReq = False
            Me.mbCommPauseAck = False

            ReadConfig = abMessage

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            GoTo ErrExit
        End Try
        Exit Function
' Reached only from the Catch. The function result was never assigned, so the caller receives
' Nothing.
ErrExit:

        Me.mbCommPauseReq = False
        Me.mbCommPauseAck = False

    End Function

    Private Sub Initializenotifyicon()
        ' Install to notify icon tray
        Try
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - InitNotifyIcon")
            End If
            ' The icon stays in the tray from construction until Dispose hides it.
            mNotifyIcon = New System.Windows.Forms.NotifyIcon()
            mNotifyIcon.Icon = mTrayIcon
            ' The text is built once from current values. With Status Inactive, port 3 and 19200
            ' baud it reads "Inactive, Com3, 19200 baud."
            mNotifyIcon.Text = Me.Status & ", Com" & Me.CommPort & ", " & Me.Baudrate & " baud."
            mNotifyIcon.Visible = True
            ' Create a context menu with the item to terminate.
            mMenuItems(0) = New System.Windows.Forms.MenuItem("Remove BF310CTRL DLL", New EventHandler(AddressOf EndBF310CTRL))
            Dim loMenuContext As New System.Windows.Forms.ContextMenu(mMenuItems)
            mNotifyIcon.ContextMenu = loMenuContext
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - InitNotifyIcon")
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    Private Sub EndBF310CTRL(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim loResult As MsgBoxResult
        Try
            ' Answering No leaves everything running. Only Yes leads to disposal and process exit.
            loResult = MsgBox("Terminate BF310CTRL?", MsgBoxStyle.YesNo, "BioFlo 310")
            If loResult = MsgBoxResult.Yes Then
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "End BF310CTRL")
                End If
                ' Dispose runs first so the timer stops and the port closes before the process
                ' ends.
                Me.Dispose()
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "End BF310CTRL Calling Exit Process")
                End If
                ' ExitProcess does not return. The host process ends here, and nothing after this
                ' line runs.
                ExitProcess(0)
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ' Calculates CRC16 value.
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)

        ' Initialize CRC
        Dim HiByteCrc As Byte = &HFF
        ' Both halves of the running CRC start at &HFF.
        Dim LowByteCrc As Byte = &HFF
        Dim liIndex As Integer
        Dim liLoop As Integer


        Try
            'Calculate CRC
            If (UBound(bArray) < (Len - 1)) Then
                ' Leaves the caller's array unresized. Every caller passes abCRC16 already sized
                ' to two bytes, and this early exit relies on that.
                bResult(0) = 0
                bResult(1) = 0
                Exit Sub
            End If
            ' Table-driven update for each byte: the index is the high half xor the data byte, the
            ' new high half is the old low half xor HiCRC(index), and the new low half is
            ' LoCRC(index). For example, a first byte of &H01 gives index &HFF xor &H01 = &HFE.
            For liLoop = 0 To Len - 1
                liIndex = HiByteCrc Xor bArray(liLoop)
                HiByteCrc = LowByteCrc Xor HiCRC(liIndex)
                LowByteCrc = LoCRC(liIndex)
            Next

            ' bResult is ByRef, so this ReDim gives the caller a fresh two-element array holding
            ' the result.
            ReDim bResult(1)
            ' The HiByteCrc half is stored first and is therefore sent first in every frame. A Len
            ' of 0 skips the loop and yields &HFF, &HFF.
            bResult(0) = HiByteCrc
            bResult(1) = LowByteCrc

        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ' Initializes the CRC16 lookup tables.
    Private Function InitializeCRCTables()
        Try
            ' Fills HiCRC entry by entry, from index 0 to 255. CalcCRC16 reads one entry per byte,
            ' so changing any entry changes the CRC of every frame whose bytes lead to that index.
            ' The function is declared without a return type and returns Nothing, which the
            ' constructor ignores.
            HiCRC(0) = &H0
            HiCRC(1) = &HC1
            HiCRC(2) = &H81
            HiCRC(3) = &H40
            HiCRC(4) = &H1
            HiCRC(5) = &HC0
            HiCRC(6) = &H80
            HiCRC(7) = &H41
            HiCRC(8) = &H1
            HiCRC(9) = &HC0
            HiCRC(10) = &H80
            HiCRC(11) = &H41
            HiCRC(12) = &H0
            HiCRC(13) = &HC1
            HiCRC(14) = &H81
            HiCRC(15) = &H40
            HiCRC(16) = &H1
            HiCRC(17) = &HC0
            HiCRC(18) = &H80
            HiCRC(19) = &H41
            HiCRC(20) = &H0
            HiCRC(21) = &HC1
            HiCRC(22) = &H81
            HiCRC(23) = &H40
            HiCRC(24) = &H0
            HiCRC(25) = &HC1
            HiCRC(26) = &H81
            HiCRC(27) = &H40
            HiCRC(28) = &H1
            HiCRC(29) = &HC0
            HiCRC(30) = &H80
            HiCRC(31) = &H41
            HiCRC(32) = &H1
            HiCRC(33) = &HC0
            HiCRC(34) = &H80
            HiCRC(35) = &H41
            HiCRC(36) = &H0
            HiCRC(37) = &HC1
            HiCRC(38) = &H81
            HiCRC(39) = &H40
            HiCRC(40) = &H0
            HiCRC(41) = &HC1
            HiCRC(42) = &H81
            HiCRC(43) = &H40
            HiCRC(44) = &H1
            HiCRC(45) = &HC0
            HiCRC(46) = &H80
            HiCRC(47) = &H41
            HiCRC(48) = &H0
            HiCRC(49) = &HC1
            HiCRC(50) = &H81
            HiCRC(51) = &H40
            HiCRC(52) = &H1
            HiCRC(53) = &HC0
            HiCRC(54) = &H80
            HiCRC(55) = &H41
            HiCRC(56) = &H1
            HiCRC(57) = &HC0
            HiCRC(58) = &H80
            HiCRC(59) = &H41
            HiCRC(60) = &H0
            HiCRC(61) = &HC1
            HiCRC(62) = &H81
            HiCRC(63) = &H40
            HiCRC(64) = &H1
            HiCRC(65) = &HC0
            HiCRC(66) = &H80
            HiCRC(67) = &H41
            HiCRC(68) = &H0
            HiCRC(69) = &HC1
            HiCRC(70) = &H81
            HiCRC(71) = &H40
            HiCRC(72) = &H0
            HiCRC(73) = &HC1
            HiCRC(74) = &H81
            HiCRC(75) = &H40
            HiCRC(76) = &H1
            HiCRC(77) = &HC0
            HiCRC(78) = &H80
            HiCRC(79) = &H41
            HiCRC(80) = &H0
            HiCRC(81) = &HC1
            HiCRC(82) = &H81
            HiCRC(83) = &H40
            HiCRC(84) = &H1
            HiCRC(85) = &HC0
            HiCRC(86) = &H80
            HiCRC(87) = &H41
            HiCRC(88) = &H1
            HiCRC(89) = &HC0
            HiCRC(90) = &H80
            HiCRC(91) = &H41
            HiCRC(92) = &H0
            HiCRC(93) = &HC1
            HiCRC(94) = &H81
            HiCRC(95) = &H40
            HiCRC(96) = &H0
            HiCRC(97) = &HC1
            HiCRC(98) = &H81
            HiCRC(99) = &H40
            HiCRC(100) = &H1
            HiCRC(101) = &HC0
            HiCRC(102) = &H80
            HiCRC(103) = &H41
            HiCRC(104) = &H1
            HiCRC(105) = &HC0
            HiCRC(106) = &H80
            HiCRC(107) = &H41
            HiCRC(108) = &H0
            HiCRC(109) = &HC1
            HiCRC(110) = &H81
            HiCRC(111) = &H40
            HiCRC(112) = &H1
            HiCRC(113) = &HC0
            HiCRC(114) = &H80
            HiCRC(115) = &H41
            HiCRC(116) = &H0
            HiCRC(117) = &HC1
            HiCRC(118) = &H81
            HiCRC(119) = &H40
            HiCRC(120) = &H0
            HiCRC(121) = &HC1
            HiCRC(122) = &H81
            HiCRC(123) = &H40
            HiCRC(124) = &H1
            HiCRC(125) = &HC0
            HiCRC(126) = &H80
            HiCRC(127) = &H41
            HiCRC(128) = &H1
            HiCRC(129) = &HC0
            HiCRC(130) = &H80
            HiCRC(131) = &H41
            HiCRC(132) = &H0
            HiCRC(133) = &HC1
            HiCRC(134) = &H81
            HiCRC(135) = &H40
            HiCRC(136) = &H0
            HiCRC(137) = &HC1
            HiCRC(138) = &H81
            HiCRC(139) = &H40
            HiCRC(140) = &H1
            HiCRC(141) = &HC0
            HiCRC(142) = &H80
            HiCRC(143) = &H41
            HiCRC(144) = &H0
            HiCRC(145) = &HC1
            HiCRC(146) = &H81
            HiCRC(147) = &H40
            HiCRC(148) = &H1
            HiCRC(149) = &HC0
            HiCRC(150) = &H80
            HiCRC(151) = &H41
            HiCRC(152) = &H1
            HiCRC(153) = &HC0
            HiCRC(154) = &H80
            HiCRC(155) = &H41
            HiCRC(156) = &H0
            HiCRC(157) = &HC1
            HiCRC(158) = &H81
            HiCRC(159) = &H40
            HiCRC(160) = &H0
            HiCRC(161) = &HC1
            HiCRC(162) = &H81
            HiCRC(163) = &H40
            HiCRC(164) = &H1
            HiCRC(165) = &HC0
            HiCRC(166) = &H80
            HiCRC(167) = &H41
            HiCRC(168) = &H1
            HiCRC(169) = &HC0
            HiCRC(170) = &H80
            HiCRC(171) = &H41
            HiCRC(172) = &H0
            HiCRC(173) = &HC1
            HiCRC(174) = &H81
            HiCRC(175) = &H40
            HiCRC(176) = &H1
            HiCRC(177) = &HC0
            HiCRC(178) = &H80
            HiCRC(179) = &H41
            HiCRC(180) = &H0
            HiCRC(181) = &HC1
            HiCRC(182) = &H81
            HiCRC(183) = &H40
            HiCRC(184) = &H0
            HiCRC(185) = &HC1
            HiCRC(186) = &H81
            HiCRC(187) = &H40
            HiCRC(188) = &H1
            HiCRC(189) = &HC0
            HiCRC(190) = &H80
            HiCRC(191) = &H41
            HiCRC(192) = &H0
            HiCRC(193) = &HC1
            HiCRC(194) = &H81
            HiCRC(195) = &H40
            HiCRC(196) = &H1
            HiCRC(197) = &HC0
            HiCRC(198) = &H80
            HiCRC(199) = &H41
            HiCRC(200) = &H1
            HiCRC(201) = &HC0
            HiCRC(202) = &H80
            HiCRC(203) = &H41
            HiCRC(204) = &H0
            HiCRC(205) = &HC1
            HiCRC(206) = &H81
            HiCRC(207) = &H40
            HiCRC(208) = &H1
            HiCRC(209) = &HC0
            HiCRC(210) = &H80
            HiCRC(211) = &H41
            HiCRC(212) = &H0
            HiCRC(213) = &HC1
            HiCRC(214) = &H81
            HiCRC(215) = &H40
            HiCRC(216) = &H0
            HiCRC(217) = &HC1
            HiCRC(218) = &H81
            HiCRC(219) = &H40
            HiCRC(220) = &H1
            HiCRC(221) = &HC0
            HiCRC(222) = &H80
            HiCRC(223) = &H41
            HiCRC(224) = &H1
            HiCRC(225) = &HC0
            HiCRC(226) = &H80
            HiCRC(227) = &H41
            HiCRC(228) = &H0
            HiCRC(229) = &HC1
            HiCRC(230) = &H81
            HiCRC(231) = &H40
            HiCRC(232) = &H0
            HiCRC(233) = &HC1
            HiCRC(234) = &H81
            HiCRC(235) = &H40
            HiCRC(236) = &H1
            HiCRC(237) = &HC0
            HiCRC(238) = &H80
            HiCRC(239) = &H41
            HiCRC(240) = &H0
            HiCRC(241) = &HC1
            HiCRC(242) = &H81
            HiCRC(243) = &H40
            HiCRC(244) = &H1
            HiCRC(245) = &HC0
            HiCRC(246) = &H80
            HiCRC(247) = &H41
            HiCRC(248) = &H1
            HiCRC(249) = &HC0
            HiCRC(250) = &H80
            HiCRC(251) = &H41
            HiCRC(252) = &H0
            HiCRC(253) = &HC1
            HiCRC(254) = &H81
            HiCRC(255) = &H40
            'This table is the CRC 16 low byte
            LoCRC(0) = &H0
            LoCRC(1) = &HC0
            LoCRC(2) = &HC1
            LoCRC(3) = &H1
            LoCRC(4) = &HC3
            LoCRC(5) = &H3
            LoCRC(6) = &H2
            LoCRC(7) = &HC2
            LoCRC(8) = &HC6
            LoCRC(9) = &H6
            LoCRC(10) = &H7
            LoCRC(11) = &HC7
            LoCRC(12) = &H5
            LoCRC(13) = &HC5
            LoCRC(14) = &HC4
            LoCRC(15) = &H4
            LoCRC(16) = &HCC
            LoCRC(17) = &HC
            LoCRC(18) = &HD
            LoCRC(19) = &HCD
            LoCRC(20) = &HF
            LoCRC(21) = &HCF
            LoCRC(22) = &HCE
            LoCRC(23) = &HE
            LoCRC(24) = &HA
            LoCRC(25) = &HCA
            LoCRC(26) = &HCB
            LoCRC(27) = &HB
            LoCRC(28) = &HC9
            LoCRC(29) = &H9
            LoCRC(30) = &H8
            LoCRC(31) = &HC8
            LoCRC(32) = &HD8
            LoCRC(33) = &H18
            LoCRC(34) = &H19
            LoCRC(35) = &HD9
            LoCRC(36) = &H1B
            LoCRC(37) = &HDB
            LoCRC(38) = &HDA
            LoCRC(39) = &H1A
            LoCRC(40) = &H1E
            LoCRC(41) = &HDE
            LoCRC(42) = &HDF
            LoCRC(43) = &H1F
            LoCRC(44) = &HDD
            LoCRC(45) = &H1D
            LoCRC(46) = &H1C
            LoCRC(47) = &HDC
            LoCRC(48) = &H14
            LoCRC(49) = &HD4
            LoCRC(50) = &HD5
            LoCRC(51) = &H15
            LoCRC(52) = &HD7
            LoCRC(53) = &H17
            LoCRC(54) = &H16
            LoCRC(55) = &HD6
            LoCRC(56) = &HD2
            LoCRC(57) = &H12
            LoCRC(58) = &H13
            LoCRC(59) = &HD3
            LoCRC(60) = &H11
            LoCRC(61) = &HD1
            LoCRC(62) = &HD0
            LoCRC(63) = &H10
            LoCRC(64) = &HF0
            LoCRC(65) = &H30
            LoCRC(66) = &H31
            LoCRC(67) = &HF1
            LoCRC(68) = &H33
            LoCRC(69) = &HF3
            LoCRC(70) = &HF2
            LoCRC(71) = &H32
            LoCRC(72) = &H36
            LoCRC(73) = &HF6
            LoCRC(74) = &HF7
            LoCRC(75) = &H37
            LoCRC(76) = &HF5
            LoCRC(77) = &H35
            LoCRC(78) = &H34
            LoCRC(79) = &HF4
            LoCRC(80) = &H3C
            LoCRC(81) = &HFC
            LoCRC(82) = &HFD
            LoCRC(83) = &H3D
            LoCRC(84) = &HFF
            LoCRC(85) = &H3F
            LoCRC(86) = &H3E
            LoCRC(87) = &HFE
            LoCRC(88) = &HFA
            LoCRC(89) = &H3A
            LoCRC(90) = &H3B
            LoCRC(91) = &HFB
            LoCRC(92) = &H39
            LoCRC(93) = &HF9
            LoCRC(94) = &HF8
            LoCRC(95) = &H38
            LoCRC(96) = &H28
            LoCRC(97) = &HE8
            LoCRC(98) = &HE9
            LoCRC(99) = &H29
            LoCRC(100) = &HEB
            LoCRC(101) = &H2B
            LoCRC(102) = &H2A
            LoCRC(103) = &HEA
            LoCRC(104) = &HEE
            LoCRC(105) = &H2E
            LoCRC(106) = &H2F
            LoCRC(107) = &HEF
            LoCRC(108) = &H2D
            LoCRC(109) = &HED
            LoCRC(110) = &HEC
            LoCRC(111) = &H2C
            LoCRC(112) = &HE4
            LoCRC(113) = &H24
            LoCRC(114) = &H25
            LoCRC(115) = &HE5
            LoCRC(116) = &H27
            LoCRC(117) = &HE7
            LoCRC(118) = &HE6
            LoCRC(119) = &H26
            LoCRC(120) = &H22
            LoCRC(121) = &HE2
            LoCRC(122) = &HE3
            LoCRC(123) = &H23
            LoCRC(124) = &HE1
            LoCRC(125) = &H21
            LoCRC(126) = &H20
            LoCRC(127) = &HE0
            LoCRC(128) = &HA0
            LoCRC(129) = &H60
            LoCRC(130) = &H61
            LoCRC(131) = &HA1
            LoCRC(132) = &H63
            LoCRC(133) = &HA3
            LoCRC(134) = &HA2
            LoCRC(135) = &H62
            LoCRC(136) = &H66
            LoCRC(137) = &HA6
            LoCRC(138) = &HA7
            LoCRC(139) = &H67
            LoCRC(140) = &HA5
            LoCRC(141) = &H65
            LoCRC(142) = &H64
            LoCRC(143) = &HA4
            LoCRC(144) = &H6C
            LoCRC(145) = &HAC
            LoCRC(146) = &HAD
            LoCRC(147) = &H6D
            LoCRC(148) = &HAF
            LoCRC(149) = &H6F
            LoCRC(150) = &H6E
            LoCRC(151) = &HAE
            LoCRC(152) = &HAA
            LoCRC(153) = &H6A
            LoCRC(154) = &H6B
            LoCRC(155) = &HAB
            LoCRC(156) = &H69
            LoCRC(157) = &HA9
            LoCRC(158) = &HA8
            LoCRC(159) = &H68
            LoCRC(160) = &H78
            LoCRC(161) = &HB8
            LoCRC(162) = &HB9
            LoCRC(163) = &H79
            LoCRC(164) = &HBB
            LoCRC(165) = &H7B
            LoCRC(166) = &H7A
            LoCRC(167) = &HBA
            LoCRC(168) = &HBE
            LoCRC(169) = &H7E
            LoCRC(170) = &H7F
            LoCRC(171) = &HBF
            LoCRC(172) = &H7D
            LoCRC(173) = &HBD
            LoCRC(174) = &HBC
            LoCRC(175) = &H7C
            LoCRC(176) = &HB4
            LoCRC(177) = &H74
            LoCRC(178) = &H75
            LoCRC(179) = &HB5
            LoCRC(180) = &H77
            LoCRC(181) = &HB7
            LoCRC(182) = &HB6
            LoCRC(183) = &H76
            LoCRC(184) = &H72
            LoCRC(185) = &HB2
            LoCRC(186) = &HB3
            LoCRC(187) = &H73
            LoCRC(188) = &HB1
            LoCRC(189) = &H71
            LoCRC(190) = &H70
            LoCRC(191) = &HB0
            LoCRC(192) = &H50
            LoCRC(193) = &H90
            LoCRC(194) = &H91
            LoCRC(195) = &H51
            LoCRC(196) = &H93
            LoCRC(197) = &H53
            LoCRC(198) = &H52
            LoCRC(199) = &H92
            LoCRC(200) = &H96
            LoCRC(201) = &H56
            LoCRC(202) = &H57
            LoCRC(203) = &H97
            LoCRC(204) = &H55
            LoCRC(205) = &H95
            LoCRC(206) = &H94
            LoCRC(207) = &H54
            LoCRC(208) = &H9C
            LoCRC(209) = &H5C
            LoCRC(210) = &H5D
            LoCRC(211) = &H9D
            LoCRC(212) = &H5F
            LoCRC(213) = &H9F
            LoCRC(214) = &H9E
            LoCRC(215) = &H5E
            LoCRC(216) = &H5A
            LoCRC(217) = &H9A
            LoCRC(218) = &H9B
            LoCRC(219) = &H5B
            LoCRC(220) = &H99
            LoCRC(221) = &H59
            LoCRC(222) = &H58
            LoCRC(223) = &H98
            LoCRC(224) = &H88
            LoCRC(225) = &H48
            LoCRC(226) = &H49
            LoCRC(227) = &H89
            LoCRC(228) = &H4B
            LoCRC(229) = &H8B
            LoCRC(230) = &H8A
            LoCRC(231) = &H4A
            LoCRC(232) = &H4E
            LoCRC(233) = &H8E
            LoCRC(234) = &H8F
            LoCRC(235) = &H4F
            LoCRC(236) = &H8D
            LoCRC(237) = &H4D
            LoCRC(238) = &H4C
            LoCRC(239) = &H8C
            LoCRC(240) = &H44
            LoCRC(241) = &H84
            LoCRC(242) = &H85
            LoCRC(243) = &H45
            LoCRC(244) = &H87
            LoCRC(245) = &H47
            LoCRC(246) = &H46
            LoCRC(247) = &H86
            LoCRC(248) = &H82
            LoCRC(249) = &H42
            LoCRC(250) = &H43
            LoCRC(251) = &H83
            LoCRC(252) = &H41
            LoCRC(253) = &H81
            LoCRC(254) = &H80
            LoCRC(255) = &H40
        Catch ex As Exception
            ' A failure here is only logged, and CRCs are then computed from whatever entries were
            ' filled.
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try


    End Function


    ''' <summary>
    ''' Timer callback that runs at most one bus cycle per tick, using the shared flags to decide
    ''' between pausing, reconfiguring and scanning.
    ''' </summary>
    Private Sub CommThread(ByVal State As Object)

        ' Guards against overlap. If the previous cycle is still running when the timer fires,
        ' this call does no bus work and only runs GC.Collect.
        If Not mbInTimer Then
            mbInTimer = True

            Try


                ' While a pause is requested, each tick sets the acknowledgement and leaves the
                ' port alone. The acknowledgement is cleared only on the first active cycle after
                ' the request is withdrawn.
                If Not mbCommPauseReq Then

                    ' The scan bus may be paused to allow a write of configuration data to figure.
                    ' true when the CommThread loop writes to the modbus
                    mbCommPauseAck = False


                    ' Set Timer Scan Flag every 60 loops
                    If miLoopCnt >= &H3C Then
                        ' With the default 2000 ms period, 60 cycles is about two minutes between
                        ' info scans. The count restarts whenever the scan runs, including scans
                        ' requested through ScanFlag.
                        mbScanFlag = True
                    End If


                    ' Reset flag with new cycle.
                    Me.mbHdwActiveFlag = False

                    ' Reconfig has priority over all.
                    If (mbReConfig) Then
                        ' Exit Sub skips the mbInTimer reset after the Try, so it is cleared here;
                        ' otherwise every later tick would be skipped. This path also skips
                        ' GC.Collect and does not increment the loop count.
                        SetUnitID()
                        mbReConfig = False
                        mbInTimer = False
                        Exit Sub
                    End If

                    If mbScanFlag Then
                        miLoopCnt = 0
                        ' Each step rechecks the pause request, so a request that arrives
                        ' mid-cycle stops the remaining steps. The acknowledgement still waits for
                        ' the next tick.
                        If (mbReConfig = False And Me.mbCommPauseReq = False) Then
                            GetModInfo()
                        End If
                        mbScanFlag = False
                    End If
                    If (mbReConfig = False And Me.mbCommPauseReq = False) Then
                        GetInputs()
                    End If
                    If (mbReConfig = False And Me.mbCommPauseReq = False) Then
                        SetOutputs()

                    End If
                    ' Counted even when the pause request made the steps skip, so the scan
                    ' interval is measured in ticks, not completed scans.
                    miLoopCnt += 1

                Else
                    mbCommPauseAck = True
                End If
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
            ' Cleared after the Catch so that an exception in any step still lets later cycles
            ' run.
            mbInTimer = False
        End If
        ' Runs on every tick, including ticks that did no work.
        GC.Collect()

    End Sub

    ' Generic procedure to issue a modbus function to a controller/board.
    Private Sub DoModbusFunction(ByVal FunctionNum As Integer, ByVal ControlNum As Integer, ByVal objHdw As B310CTRL.clsB310HdwModule)
        Dim bIDAddr As Byte
        Dim abCRC16() As Byte
        Dim bOutputs As Byte
        Dim abMessage As Byte()

        ' The device address is ModID + ControlNum. If the sum exceeds 255, the addition throws and
        ' the catch only logs it, so nothing is sent.
        Try

            ' Initialize buffers
            ReDim abCRC16(1)
            ' Check parameters.
            If (objHdw Is Nothing) Then
                ' Error - module slot is not configured.
                Exit Sub
            End If

            ' Reset Initial outgoing message array.
            bIDAddr = objHdw.ModID + CByte(ControlNum)

            ' We get here, the device is good.
            If FunctionNum = 0 Or FunctionNum = 1 Or FunctionNum = &H20 Then
                ' Software RTS requires these extra bytes for the Intellicon w/ auto mode pin.
                If mbSoftRTS = True Then
                    ' Short request: address, function and two CRC bytes over the first two.
                    ' Software RTS pads it to 18 bytes.
                    ReDim abMessage(17)
                Else
                    ReDim abMessage(3)
                End If
                abMessage(0) = bIDAddr
                If FunctionNum = &H20 Then
                    ' With miNewNum 2, function &H20 becomes &H22, and the reply must then echo
                    ' &H22.
                    FunctionNum += miNewNum
                End If
                abMessage(1) = CByte(FunctionNum)
                CalcCRC16(abMessage, 2, abCRC16)
                abMessage(2) = abCRC16(0)
                abMessage(3) = abCRC16(1)

                ' Clear out rest of bytes for SoftRTS
                If mbSoftRTS = True Then
                    For i As Integer = 4 To 17
                        abMessage(i) = &HFF
                    Next
                End If
            ElseIf FunctionNum = 2 Then
                ' The frame carries the address, &H02, the output count, one byte per output and
                ' two CRC bytes. With 4 outputs it is 9 bytes, and the CRC over bytes 0 to 6 is
                ' stored at 7 and 8. bOutputs is a Byte, so more than 255 outputs throws.
                bOutputs = UBound(objHdw.Outputs) + 1

                ' Software RTS requires these extra bytes for the Intellicon w/ auto mode pin.
                If mbSoftRTS = True Then
                    ReDim abMessage(bOutputs + 18)
                Else
                    ReDim abMessage(bOutputs + 4)
                End If

                abMessage(0) = bIDAddr
                abMessage(1) = &H2
                abMessage(2) = bOutputs
                ' Copy module data into message.
                Dim i As Integer
                For i = 0 To bOutputs - 1
                    ' Each output value must fit in a byte, or the conversion throws and the Catch
                    ' only logs it, leaving the frame unsent.
                    abMessage(3 + i) = CInt(objHdw.Outputs(i))
                Next
                ' Calculate CRC
                CalcCRC16(abMessage, bOutputs + 3, abCRC16)
                abMessage(bOutputs + 3) = abCRC16(0)
                abMessage(bOutputs + 4) = abCRC16(1)

                ' Clear out rest of bytes for SoftRTS
                If mbSoftRTS = True Then
                    ' The 14 padding bytes come after the CRC and are not covered by it.
                    For i = bOutputs + 5 To bOutputs + 18
                        abMessage(i) = &HFF
                    Next
                End If
            Else
                ' Error - unknown function num.
                Exit Sub
            End If


            ' Get device information
            If FunctionNum = 0 Then
                ' Expected lengths: function 0 needs 21 bytes. Function 1 needs UBound(Inputs) +
                ' 6, so 4 inputs give 9 (address, function, length, 4 data, 2 CRC). Output writes
                ' and address changes need 4.
                miBytesToRead = 21 ' Add, Func, 10 Data Bytes, CRC
            ElseIf FunctionNum = 1 Then
                miBytesToRead = UBound(objHdw.Inputs) + 6  ' Add, Func, Len, 4 Data Bytes, CRCHi, CRCLow
            ElseIf ((FunctionNum = 2) Or (FunctionNum > 31)) Then
                miBytesToRead = 4
            End If

            ' Write out to Com port.
            objRS232.TransmitData = abMessage
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoModbusFunction Tx Buffer Loaded")
            End If
            ' Only this method honors mbDotNetCommDly. WriteConfig, ReadConfig and DoTMFCFunction
            ' always use plain Write and Read.
            If mbDotNetCommDly = False Then
                objRS232.Write()
            Else
                objRS232.WriteUARTBuffer(miCommDelay)
            End If
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoModbusFunction Tx Complete")
            End If

            If mbSoftRTS Then
                ' Waits 4 ms by busy-wait before dropping RTS, as the other senders do.
                Me.InLineDelay(4)
                objRS232.Rts = False
            End If

            ' Tx complete notification
            If objRS232.CommTxDoneFlag = False Then
                ' Handle this as a Failure to communicate
                ModbusError("No Transmit Complete Event", objHdw, ControlNum)
                ' Every failure goes through ModbusError, which counts it against objHdw and may
                ' deactivate it. Nothing is retried within this call; the next cycle tries again.
                Exit Sub
            End If
            objRS232.CommTxDoneFlag = False

            objRS232.Bytes2Read = miBytesToRead

            ' Read Serial bytes.
            If mbDotNetCommDly = False Then
                objRS232.Read()
            Else
                objRS232.ReadUARTBuffer()
            End If
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoModbusFunction Read Complete")
            End If

            If (objRS232.CommTimeoutFlag = True) Then
                ' Each failure check clears the flag it tested before reporting, so the next
                ' request starts without a stale flag.
                objRS232.CommTimeoutFlag = False
                ' Controller has failed to respond to MSG (Note errors due to busy controller taco bell problem).
                ModbusError("Comm Timeout waiting for response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Communication Error
            If (objRS232.CommErrorFlag = True) Then
                objRS232.CommErrorFlag = False
                ' Communication error
                ModbusError("Comm Error during response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Received response
            If (objRS232.CommRcvFlag = False) Then
                ' Unknown error.  Handle as failure for now.
                ModbusError("Unknown Event Error during response.", objHdw, ControlNum)
                Exit Sub
            End If
            objRS232.CommRcvFlag = False

            mabRcvBuff = objRS232.ReceiveData

            ' Checked before any indexing so that a short reply counts as a communication error
            ' rather than throwing.
            If UBound(mabRcvBuff) + 1 < miBytesToRead Then
                'Invalid number of bytes received
                ModbusError("Incomplete response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Check response for bad device
            If mabRcvBuff(0) <> bIDAddr Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Error command echoed back
            If mabRcvBuff(1) <> FunctionNum Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                ModbusError("Error response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Calculate CRC and compare
            Call CalcCRC16(mabRcvBuff, miBytesToRead - 2, abCRC16)

            ' Repeats the length test and also guards the CRC array, since CalcCRC16 can return
            ' without filling it.
            If (UBound(mabRcvBuff) < miBytesToRead - 1) Or (UBound(abCRC16) < 1) Then
                'bad CRC in response.
                ModbusError("CRC Error in response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' With 21 expected bytes, the CRC of bytes 0 to 18 must equal bytes 19 and 20.
            If (mabRcvBuff(miBytesToRead - 2) <> abCRC16(0)) Or (mabRcvBuff(miBytesToRead - 1) <> abCRC16(1)) Then
                'bad CRC in response.
                ModbusError("CRC Error in response.", objHdw, ControlNum)
                Exit Sub
            End If

            If FunctionNum = 0 Then
                ' Info data is the 16 bytes at positions 3 to 18, handed to SetInfo.
                ReDim abMessage(15)
                ' Coy Rx data in temp array package
                For i As Integer = 0 To 15
                    abMessage(i) = mabRcvBuff(i + 3)
                Next

                ' Send Data to Hdw Module
                objHdw.SetInfo(abMessage)
            ElseIf FunctionNum = 1 Then
                ' Input data is miBytesToRead - 5 bytes starting at position 3. With 9 expected
                ' bytes that is bytes 3 to 6.
                ReDim abMessage((miBytesToRead - 6))
                ' Coy Rx data in temp array package
                For i As Integer = 0 To ((miBytesToRead - 6))
                    abMessage(i) = mabRcvBuff(i + 3)
                Next

                ' Send Data to Hdw Module
                objHdw.SetInputs(abMessage)
                miGoodGetInp += 1
                If miGoodGetInp > 1000000 Then
                    miGoodGetInp = 0
                End If
            Else
                ' Output writes and address-change functions both count as good outputs, since
                ' both land in this branch.
                miGoodSetOut += 1
                If miGoodSetOut > 1000000 Then
                    miGoodSetOut = 0
                End If
            End If

            ' Successful response
            If objHdw.GoodCount > 1000000 Then
                ' On success the good count wraps past 1,000,000, retries reset to 0 and the
                ' module is marked active, so one good reply clears earlier failures.
                objHdw.SetGood(0)
            Else
                objHdw.SetGood(objHdw.GoodCount + 1)
            End If

            ' Reset retry count
            objHdw.SetRetries(0)
            ' Set Active Flag in case it was in-active.
            objHdw.SetActive(True)

            ' Set controller active flag if ControlNum = 0 - 3 (not 8 which is new hdw location)
            If objHdw.ModType = 0 And ControlNum < 4 Then
                ' Only module type 0 in slots 0 to 3 reports its state to a controller object, so
                ' slot 8 never touches objControllers.
                objControllers(ControlNum).SetActive(True)
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ' Generic Modbus error handler - increments error and retry counts for Hdw object.
    Private Sub ModbusError(ByVal ErrDesc As String, ByVal objHdw As B310CTRL.clsB310HdwModule, ByVal ControlNum As Integer)
        Try
            If Not ActivityLog.Logger Is Nothing Then
                ' Logged as a warning with the caller's description before any counting.
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.WARNING, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus modbus err - " & ErrDesc)
            End If
            ' If already failing with this device just check for failed and return

            If objHdw.Active = False Then
                ' Make sure active flag is cleared for Pumps
                If objHdw.ModType = 0 And ControlNum < 4 Then
                    ' An inactive module is not counted again. Its error and retry counts stay
                    ' fixed until a successful reply reactivates it.
                    objControllers(ControlNum).SetActive(False)
                End If
                Exit Sub
            End If

            ' Failed Message
            objHdw.SetErrors(objHdw.ErrorCount + 1)
            ' Both counts rise together, but only the retry count is reset by success, so the
            ' error count keeps a running total.
            objHdw.SetRetries(objHdw.RetryCount + 1)
            ' If we have enough retries, mark the device as failed.
            If objHdw.RetryCount > 3 Or ControlNum = 8 Then
                ' Retries reset on every success, so this fires on the fourth consecutive failure:
                ' counts go 1, 2, 3, then 4 exceeds 3. Slot 8 is deactivated on its first failure.
                objHdw.SetActive(False)

                ' Make sure active flag is cleared for pumps.
                If objHdw.ModType = 0 And ControlNum < 4 Then
                    objControllers(ControlNum).SetActive(False)
                End If
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ' A Nothing objHdw throws on first use and is only logged.
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If

        End Try
    End Sub

    ' Handle proprietary TMFC functions.
    Private Sub DoTMFCFunction(ByVal FunctionNum As Integer, ByVal Address As Integer, ByVal ControlNum As Integer, ByVal objHdw As B310CTRL.clsB310HdwModule)

        ' There is no Try in this method, so conversion or port exceptions propagate to the
        ' caller.
        Dim liRxBytes As Integer = 0
        Dim bCmd As Byte
        Dim abOutput() As Byte
        Dim liNewAddr As Integer
        Dim liAddr As Integer

        ' Build buffer with proper command.
        If FunctionNum = 0 Then
            ' Request info
            bCmd = &H0
            ' Function = 0, Subfunc = 0
            ReDim abOutput(6)
            ' Frame layout: two &HFF bytes, &H02, address plus &H80, command, subfunction, any
            ' data, and an XOR of every byte from index 2 up to the checksum. Function 0 at
            ' address 5 sends FF FF 02 85 00 00 87, since 02 xor 85 = 87.
            abOutput(0) = &HFF
            abOutput(1) = &HFF
            abOutput(2) = &H2
            ' Address must lie between -128 and 127 for CByte(Address + &H80) to succeed.
            abOutput(3) = CByte(Address + &H80)
            abOutput(4) = bCmd
            abOutput(5) = &H0
            abOutput(6) = abOutput(2) Xor abOutput(3) Xor abOutput(4) Xor abOutput(5)
            ' Expected reply lengths: 21 for info, 14 for reading or writing I/O, and 10 for
            ' address changes and global ID requests.
            liRxBytes = 21
        ElseIf FunctionNum = 1 Then
            ' Request IO
            bCmd = &H1
            ' Function = 1, Subfunc = 0
            ReDim abOutput(6)
            abOutput(0) = &HFF
            abOutput(1) = &HFF
            abOutput(2) = &H2
            abOutput(3) = CByte(Address + &H80)
            abOutput(4) = bCmd
            abOutput(5) = &H0
            abOutput(6) = abOutput(2) Xor abOutput(3) Xor abOutput(4) Xor abOutput(5)

            liRxBytes = 14
        ElseIf FunctionNum = 2 Then
            ' Write IO
            bCmd = &H92
            ' Function = 2, Subfunc = 5,1,4-7: Data 
            ReDim abOutput(11)
            abOutput(0) = &HFF
            abOutput(1) = &HFF
            abOutput(2) = &H2
            abOutput(3) = CByte(Address + &H80)
            abOutput(4) = bCmd
            abOutput(5) = &H5
            ' Output complement.
            abOutput(6) = &H1
            For i As Integer = 0 To 3
                ' The four output bytes follow the &H01 byte. The XOR at index 11 covers them
                ' along with bytes 2 to 6.
                abOutput(7 + i) = objHdw.Outputs(i)
            Next
            abOutput(11) = abOutput(2) Xor abOutput(3) Xor abOutput(4) Xor abOutput(5) Xor abOutput(6) Xor abOutput(7) Xor abOutput(8) Xor abOutput(9) Xor abOutput(10)

            liRxBytes = 14
        ElseIf FunctionNum = &H20 Then
            ' Set device Addr to new addr
            If ControlNum >= 0 And ControlNum < 3 Then
                ' Slots 0 to 2 sit 4 apart. With Address 10, slot 0 gives 6, slot 1 gives 10, slot
                ' 2 gives 14 and slot 8 gives 2. Slot 3 or any other value returns without
                ' sending.
                liAddr = Address - 8 + (ControlNum + 1) * 4
            ElseIf ControlNum = 8 Then
                liAddr = Address - 8
            Else
                Exit Sub
            End If

            ' Set new address to liNewAddr
            If miNewNum >= 0 And miNewNum < 3 Then
                ' The target address uses the same mapping, applied to miNewNum instead of
                ' ControlNum.
                liNewAddr = Address - 8 + (miNewNum + 1) * 4
            ElseIf miNewNum = 8 Then
                liNewAddr = Address - 8
            Else
                Exit Sub
            End If
            ' Function = 6, Subfunc = 1, Addr
            bCmd = &H6
            ReDim abOutput(7)
            abOutput(0) = &HFF
            abOutput(1) = &HFF
            abOutput(2) = &H2
            ' The frame goes to the current address liAddr, and the reply is later checked against
            ' liAddr, not the new address.
            abOutput(3) = CByte(liAddr + &H80)
            abOutput(4) = bCmd
            abOutput(5) = &H1
            ' liNewAddr must be 0 to 255 for CByte. A negative result, such as Address below 8 on
            ' slot 8, throws.
            abOutput(6) = CByte(liNewAddr)
            abOutput(7) = abOutput(2) Xor abOutput(3) Xor abOutput(4) Xor abOutput(5) Xor abOutput(6)

            liRxBytes = 10
        ElseIf FunctionNum = &H21 Then
            ' Request Global ID's
            bCmd = &H27
            ' Function = 39, Subfunc = 1, Addr
            ReDim abOutput(7)
            abOutput(0) = &HFF
            abOutput(1) = &HFF
            abOutput(2) = &H2
            abOutput(3) = CByte(Address + &H80)
            abOutput(4) = bCmd
            abOutput(5) = &H1
            abOutput(6) = &H0
            abOutput(7) = abOutput(2) Xor abOutput(3) Xor abOutput(4) Xor abOutput(5) Xor abOutput(6)

            liRxBytes = 10
        End If

        ' Unknown function numbers leave liRxBytes at 0, so nothing is sent or counted.
        If liRxBytes <= 0 Then
            Exit Sub
        End If
        ' Write out to Com port.
        objRS232.TransmitData = abOutput
        If Not ActivityLog.Logger Is Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction Tx Buffer Loaded")
        End If
        ' Always uses plain Write, whatever mbDotNetCommDly is set to.
        objRS232.Write()

        If mbSoftRTS Then
            Me.InLineDelay(4)
            objRS232.Rts = False
        End If

        ' Tx complete notification
        If objRS232.CommTxDoneFlag = False Then
            ' Handle this as a Failure to communicate
            ModbusError("No Transmit Complete Event", objHdw, ControlNum)
            Exit Sub
        End If
        objRS232.CommTxDoneFlag = False

        ' The wait before reading depends on the function: 100 ms after an address change, 250 ms
        ' after a global ID request, and 40 ms otherwise.
        If FunctionNum = &H20 Then
            ' Delay of 100 mSec for 
            System.Threading.Thread.Sleep(100)
        ElseIf FunctionNum = &H21 Then
            ' Delay of 250 mSec for 
            System.Threading.Thread.Sleep(250)
        Else
            ' Delay 40 ms before read to ensure modbus slave recognizes start of a whole new message.
            System.Threading.Thread.Sleep(40)
        End If

        ' Each failure check below clears the flag it tested and reports through ModbusError, as
        ' in DoModbusFunction.
        objRS232.Bytes2Read = liRxBytes

        ' Read Serial bytes.
        objRS232.Read()

        If (objRS232.CommTimeoutFlag = True) Then
            objRS232.CommTimeoutFlag = False
            ' Controller has failed to respond to MSG (Note errors due to busy controller taco bell problem).
            ModbusError("Comm Timeout waiting for response to function " & CStr(FunctionNum), objHdw, ControlNum)
            Exit Sub
        End If

        ' Communication Error
        If (objRS232.CommErrorFlag = True) Then
            objRS232.CommErrorFlag = False
            ' Communication error
            ModbusError("Comm Error during response.", objHdw, ControlNum)
            Exit Sub
        End If

        ' Received response
        If (objRS232.CommRcvFlag = False) Then
            ' Unknown error.  Handle as failure for now.
            ModbusError("Unknown Event Error during response.", objHdw, ControlNum)
            Exit Sub
        End If
        objRS232.CommRcvFlag = False

        mabRcvBuff = objRS232.ReceiveData

        ' Checked before any indexing so a short reply counts as an error instead of throwing.
        If UBound(mabRcvBuff) + 1 < liRxBytes Then
            'Invalid number of bytes received
            ModbusError("Incomplete response.", objHdw, ControlNum)
            Exit Sub
        End If

        ' Check for Invalid preamble.
        If Not mabRcvBuff(0) = &HFF Or Not mabRcvBuff(1) = &HFF Or Not mabRcvBuff(2) = &H6 Then
            ' Invalid preamble or direction
            ModbusError("Bad Preamble or Dir", objHdw, ControlNum)
            Exit Sub
        End If

        ' Check response for bad device
        If FunctionNum = &H20 Then
            ' Bad addr
            If mabRcvBuff(3) <> (&H80 + liAddr) Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                Exit Sub
            End If
        Else
            ' Bad addr
            If mabRcvBuff(3) <> (&H80 + Address) Then
                ' Error response to MSG.  Could be dev not booted, wrong dev id, etc.
                ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                Exit Sub
            End If
        End If

        ' Now process good data.
        If FunctionNum = 0 Then
            Dim liLoop As Integer

            ' The info reply yields 12 bytes from positions 8 to 19, padded with four &H14 bytes
            ' to 16. That matches the 16 bytes SetInfo receives from DoModbusFunction.
            ReDim abOutput(15)
            ' Copy the Rx data into good response.
            For liLoop = 0 To 11
                abOutput(liLoop) = mabRcvBuff(liLoop + 8)
            Next
            ' Pad the rest of the response with &H14.
            For liLoop = 12 To 15
                abOutput(liLoop) = &H14
            Next

            ' Send Data to Hdw Module
            objHdw.SetInfo(abOutput)
        ElseIf FunctionNum = 1 Then
            Dim liLoop As Integer

            ' The input reply yields 4 bytes from positions 9 to 12.
            ReDim abOutput(3)
            ' Copy Rx data in temp array package
            For liLoop = 0 To 3
                abOutput(liLoop) = mabRcvBuff(liLoop + 9)
            Next

            ' Send Data to Hdw Module
            objHdw.SetInputs(abOutput)

            ' Count the number of successful communications
            miGoodGetInp += 1
            If miGoodGetInp > 1000000 Then
                miGoodGetInp = 0
            End If
        Else
            ' Count the number of successful communications
            miGoodSetOut += 1
            If miGoodSetOut > 1000000 Then
                miGoodSetOut = 0
            End If
        End If

        ' Successful response
        If objHdw.GoodCount > 1000000 Then
            ' Same success bookkeeping as DoModbusFunction: the good count wraps, retries reset to
            ' 0 and the module is reactivated.
            objHdw.SetGood(0)
        Else
            objHdw.SetGood(objHdw.GoodCount + 1)
        End If

        ' Reset retry count
        objHdw.SetRetries(0)
        ' Set Active Flag in case it was in-active.
        objHdw.SetActive(True)
    End Sub

    ' Creates a timed delay.
    Private Sub InLineDelay(ByVal DelayTime As Integer)
        Dim liDelay As Long
        Dim liRC As Integer
        Dim liHighPerfTimerFreq As Int64
        Dim liLoopTimeThru As Int64
        Try
            ' Busy-waits on the performance counter rather than sleeping, so the delay is not
            ' rounded up to the scheduler tick. At a frequency of 10,000,000 there are 10,000
            ' ticks per ms, so a DelayTime of 4 waits 40,000 ticks.
            liRC = QueryPerformanceFrequency(liHighPerfTimerFreq)
            If liRC = 0 Then
                ' Cycle counter not implemented. 
                MsgBox("High performance timer not supported.", 0)
                Exit Sub
            End If

            liRC = QueryPerformanceCounter(liLoopTimeThru)
            If liRC = 0 Then
                ' If the counter cannot be read, the method returns at once without delaying.
                Exit Sub
            End If

            ' Integer division truncates here. A frequency below 1000 gives zero ticks per ms, so
            ' the loop ends on its first pass.
            liDelay = liLoopTimeThru + ((liHighPerfTimerFreq \ 1000) * DelayTime)

            Do
                ' Spins the CPU, re-reading the counter until it reaches the target.
                liRC = QueryPerformanceCounter(liLoopTimeThru)
            Loop Until (liDelay <= liLoopTimeThru)
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub


    'Holds local data for callback procedure
    Private Class StateObject
        ''' <summary>
        ''' Created once in the constructor as moStateObj, with Value 0, no timer reference and
        ''' TimerOn False.
        ''' </summary>
        Public Value As Integer
        Public TmrRef As Threading.Timer
        Public TimerOn As Boolean
        Public Sub New()
            Value = 0
            TmrRef = Nothing
            TimerOn = False
        End Sub
    End Class

End Class
