Option Strict On

Imports System.Threading

''' -----------------------------------------------------------------------------
''' Project	 : B310CTRL
''' Class	 : SerialSCADAComm
''' 
''' -----------------------------------------------------------------------------
Class SerialSCADAComm
    Implements IDisposable
    Private miBaudRate As Integer
    Private miCommPort As Integer
    Private miBytesToRead As Integer
    Private mabRcvBuff() As Byte
    Private mabTmpBuff() As Byte
    Private ByteCount As Integer
    Private objRS232 As clsRS232
    ''' <summary>
    ''' Copied to clsRS232 before every open, so it takes effect on each reopen.
    ''' </summary>
    Private mbSoftRTS As Boolean = True
    Private moPortObj As clsSCADAPort
    ''' <summary>
    ''' "AFS" and "Modbus" are the only modes that open the port. Any other value leaves it closed,
    ''' with no worker thread.
    ''' </summary>
    Private msMode As String
    Private ModbusThrd As Thread
    Private mThreadPriority As String
    ''' <summary>
    ''' ModbusThread checks this once per loop pass. It must be set before the Join calls so the
    ''' worker can leave its loop.
    ''' </summary>
    Private StopThrd As Boolean
    ''' <summary>
    ''' Set by the worker each time a received frame is processed. It is cleared only when
    ''' SCADA_Active is read.
    ''' </summary>
    Private CommActive As Boolean = False
    ''' <summary>
    ''' While True, the worker throws on every pass so the error recovery path can be exercised.
    ''' </summary>
    Private ErrTrig As Boolean = False

    ''' <summary>
    ''' Values are clamped to 1..99: 0 becomes 1 and 120 becomes 99. The setter always closes and
    ''' reopens, even when the value is unchanged.
    ''' </summary>
    Public Property CommPort() As Integer
        Get
            Return miCommPort
        End Get
        Set(ByVal Value As Integer)
            Try
                If Value < 1 Then
                    Value = 1
                End If
                If Value > 99 Then
                    Value = 99
                End If
                miCommPort = Value

                If objRS232.IsOpen = True Then
                    StopThrd = True
                    If Not (ModbusThrd Is Nothing) Then
                        ' Waits up to 10 s for the worker, which can be blocked in a read for its
                        ' 3000 timeout. If the worker has not exited, its reference is dropped
                        ' anyway.
                        ModbusThrd.Join(10000)
                    End If
                    ModbusThrd = Nothing

                    objRS232.Close()
                End If

                ' Called even when the port was not open, so setting CommPort also retries a port
                ' that failed to open earlier.
                OpenComm()
            Catch ex As Exception
                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set

    End Property

    Public Property SoftRTS() As Boolean
        Get
            Return mbSoftRTS
        End Get
        Set(ByVal Value As Boolean)
            Try
                mbSoftRTS = Value
                If Not (objRS232 Is Nothing) Then
                    ' Pushed straight to the driver. Whether an already open port picks it up
                    ' depends on clsRS232; OpenComm applies it again on the next open.
                    objRS232.SoftRTS = mbSoftRTS
                End If
            Catch ex As Exception
                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End Set
    End Property

    Public ReadOnly Property SCADA_Active() As Boolean
        Get
            ' Read-and-clear: True at most once per stretch of traffic. A second read returns
            ' False until the worker processes another frame.
            Dim bRet As Boolean = CommActive
            CommActive = False
            Return bRet
        End Get
    End Property

    Public Property SCADAMode() As String
        Get
            Return msMode
        End Get
        Set(ByVal Value As String)
            Try
                ' Only a switch into Modbus is acted on; setting "AFS" or any other value is
                ' ignored. No worker runs outside Modbus mode, so only the port is closed before
                ' reopening at Modbus settings.
                If Value = "Modbus" And Not (msMode = "Modbus") Then
                    msMode = Value
                    If objRS232.IsOpen = True Then
                        If Not (ModbusThrd Is Nothing) Then
                            ModbusThrd.Join(10000)
                        End If
                        ModbusThrd = Nothing

                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            Catch ex As Exception
                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If

            End Try
        End Set
    End Property

    Public Property ThreadPriority() As String
        Get
            Return mThreadPriority
        End Get
        Set(ByVal Value As String)
            ' Thread priority is only applied before Start, so a change restarts the worker.
            ' "Highest" and "Above Normal" are matched exactly; any other string gives Normal.
            If Not (mThreadPriority = Value) Then
                mThreadPriority = Value
                If Not (objRS232 Is Nothing) Then
                    If (objRS232.IsOpen = True) Then
                        StopThrd = True
                        If Not (ModbusThrd Is Nothing) Then
                            ModbusThrd.Join(10000)
                        End If
                        ModbusThrd = Nothing
                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            End If
        End Set
    End Property

    Public Sub New(ByVal iCommPort As Integer, ByVal sSCADAMode As String, ByVal oPort As clsSCADAPort)
        Try
            msMode = sSCADAMode
            moPortObj = oPort
            miCommPort = iCommPort
            objRS232 = New clsRS232
            ModbusThrd = Nothing
            ' Default priority, in effect before any ThreadPriority set.
            mThreadPriority = "Above Normal"
            ' The port is opened at construction. A failure is logged and the object still exists
            ' with the port closed.
            OpenComm()
        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns forced worker errors on or off; see the Catch in ModbusThread.
    ''' </summary>
    Public Sub TriggerModbusError(ByVal Val As Boolean)
        ErrTrig = Val
    End Sub

    Private Sub OpenComm()
        Try
            objRS232.SoftRTS = mbSoftRTS
            Try
                If msMode = "AFS" Then
                    ' AFS uses 9600 baud, 8 data bits, even parity and 1 stop bit. Modbus below
                    ' uses 19200 baud, 8N1, with the same last argument.
                    objRS232.Open(miCommPort, 9600, 8, clsRS232.DataParity.PARITY_EVEN, clsRS232.DataStopBit.STOPBIT_1, 256)
                Else
                    If msMode = "Modbus" Then
                        objRS232.Open(miCommPort, 19200, 8, clsRS232.DataParity.PARITY_NONE, clsRS232.DataStopBit.STOPBIT_1, 256)
                    End If
                End If
            Catch ex As Exception
                ' MsgBox blocks the calling thread until dismissed. That can be a property
                ' setter's thread as well as the constructor's.
                MsgBox("Unable to open Comm" & CommPort & ".")
                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
            ' A failed open leaves IsOpen False, so no worker is started. In AFS mode the port is
            ' opened but no reader is started here.
            If objRS232.IsOpen Then
                ModbusThrd = Nothing
                StopThrd = False
                If msMode = "Modbus" Then
                    ModbusThrd = New Thread(AddressOf ModbusThread)
                    If mThreadPriority = "Highest" Then
                        ModbusThrd.Priority = Threading.ThreadPriority.Highest
                    Else
                        If mThreadPriority = "Above Normal" Then
                            ModbusThrd.Priority = Threading.ThreadPriority.AboveNormal
                        Else
                            ModbusThrd.Priority = Threading.ThreadPriority.Normal
                        End If
                    End If
                    ModbusThrd.Start()
                End If
            End If

        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    Public Function ByteArrayToString(ByVal bArray() As Byte) As String
        ' Each byte goes through Chr. An empty array gives "" because UBound is -1.
        Dim sTmpString As String = ""
        Dim T As Integer
        For T = 0 To UBound(bArray)
            sTmpString &= Chr(bArray(T))
        Next
        Return sTmpString
    End Function

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Stops the worker with a 5 s Join, then closes the port. The same steps run whatever the
    ''' value of disposing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        Try

            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Disposing AFS Comm Obj")
            End If
            If disposing Then
            End If
            StopThrd = True
            If Not (ModbusThrd Is Nothing) Then
                ModbusThrd.Join(5000)
            End If
            ModbusThrd = Nothing


            If Not (objRS232 Is Nothing) Then
                objRS232.Close()
                objRS232 = Nothing
            End If
            moPortObj = Nothing
        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Assembles one frame per stretch of reads. Chunks of up to 140 bytes are appended to abWork.
    ''' A read that yields Nothing ends the frame, which is then handed to ProcessModMsg, and any
    ''' reply is written back.
    ''' </summary>
    Private Sub ModbusThread()
        Dim i As Integer
        ' Indexes 0..139 are used. Writing index 139 makes IDX 140 and throws, so frames of 139
        ' bytes or fewer are accepted. A longer frame goes through the error path, which clears
        ' the buffer.
        Dim abWork(0 To 140) As Byte
        objRS232.Timeout = 3000
        objRS232.ClearInputBuffer()
        For i = 0 To 139
            abWork(i) = 0
        Next i
        Dim IDX As Integer = 0

        If Not (ActivityLog.Logger Is Nothing) Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Starting Modbus Thread2")
        End If
        While True
            If StopThrd = True Then
                Exit While
            End If
            Dim abRcvBuff() As Byte


            If Not (moPortObj.ObjCtrlr Is Nothing) Then
                ' A heartbeat counter that runs 0..30001 and then restarts at 0.
                If moPortObj.ObjCtrlr.ModThreadCount > 30000 Then
                    moPortObj.ObjCtrlr.ModThreadCount = 0
                Else
                    moPortObj.ObjCtrlr.ModThreadCount += 1
                End If
            End If


            Try

                objRS232.Bytes2Read = 140
                objRS232.ReadUARTBuffer()
                abRcvBuff = objRS232.ReceiveData
                If Not (abRcvBuff Is Nothing) Then
                    For i = 0 To UBound(abRcvBuff)
                        abWork(IDX) = abRcvBuff(i)
                        IDX += 1
                        If IDX > 139 Then Throw New ApplicationException("Buffer Overrun")
                    Next i

                    ' Checked after every chunk. When the first two buffered bytes match one of
                    ' the two accepted values each, the buffer is taken as an unlock request, not
                    ' a Modbus frame: controllers are unlocked and the bytes discarded.
                    If ((abWork(0) = 85) Or (abWork(0) = 117)) And ((abWork(1) = 78) Or (abWork(1) = 110)) Then
                        moPortObj.UnLockAllControllers()
                        For i = 0 To 139
                            abWork(i) = 0
                        Next i
                        IDX = 0
                    End If

                    If ErrTrig Then Throw New ApplicationException("Triggered Error")
                    ' A short wait while bytes are still arriving (20/35/50 ms by priority) lets
                    ' the rest of the frame collect before the next read.
                    If mThreadPriority = "Highest" Then
                        Thread.Sleep(20)
                    Else
                        If mThreadPriority = "Above Normal" Then
                            Thread.Sleep(35)
                        Else
                            Thread.Sleep(50)
                        End If
                    End If

                Else
                    If IDX > 0 Then
                        CommActive = True

                        ' The full zero-padded work array is passed without IDX, so the byte count
                        ' is not given to ProcessModMsg.
                        mabTmpBuff = moPortObj.ProcessModMsg(abWork)
                        If Not (mabTmpBuff Is Nothing) Then
                            '----------------------------------
                            ' transmits if message is on queue
                            '----------------------------------
                            objRS232.Rts = True
                            objRS232.Dtr = True

                            objRS232.TransmitData = mabTmpBuff
                            objRS232.Write()

                            objRS232.CommTxDoneFlag = False
                            objRS232.CommTimeoutFlag = False
                            Thread.Sleep(50)
                            objRS232.Rts = False
                            objRS232.Dtr = False

                        End If ' transmit if statement end
                        ' The buffer is cleared whether or not a reply was sent, so each frame is
                        ' processed once.
                        For i = 0 To 139
                            abWork(i) = 0
                        Next i
                        IDX = 0
                    End If
                    If ErrTrig Then Throw New ApplicationException("Triggered Error")
                    ' The idle wait between empty reads is 50/75/100 ms by priority.
                    If mThreadPriority = "Highest" Then
                        Thread.Sleep(50)
                    Else
                        If mThreadPriority = "Above Normal" Then
                            Thread.Sleep(75)
                        Else
                            Thread.Sleep(100)
                        End If
                    End If
                End If
                GC.Collect()

            Catch ex As Exception

                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
                ' Skipped while stopping, so a port closed by Dispose or a setter is not reopened.
                ' The parameterless Open is used rather than OpenComm, so the line settings are
                ' not passed again here.
                If Not StopThrd Then
                    objRS232.CommErrorFlag = False
                    objRS232.CommTimeoutFlag = False
                    objRS232.Close() ' close the UART device
                    GC.Collect()
                    objRS232.Open()
                End If
                ' While ErrTrig is set there is no 500 ms pause and the buffer is kept. Each pass
                ' throws again and reopens the port until TriggerModbusError(False).
                If Not ErrTrig Then
                    Thread.Sleep(500)
                    For i = 0 To 139
                        abWork(i) = 0
                    Next i
                    IDX = 0
                End If
            End Try
        End While


        If Not (ActivityLog.Logger Is Nothing) Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Ending Modbus Thread2")
        End If

    End Sub

End Class
