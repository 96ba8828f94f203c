Option Strict On
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
''' -----------------------------------------------------------------------------
''' Project	 : B310CTRL
''' Class	 : TCPSCADAComm
''' 
''' -----------------------------------------------------------------------------
Class TCPSCADAComm
    Implements IDisposable
    ''' <summary>
    ''' Stored only through the TCPPort setter, so any value above 1023 is kept and anything lower,
    ''' such as 80 or 0, becomes 1024.
    ''' </summary>
    Private miTCPPort As Integer
    Private miBytesToRead As Integer
    Private mabRcvBuff() As Byte
    Private mabTmpBuff() As Byte
    Private objListener As TcpListener
    Private moPortObj As clsSCADAPort
    Private msMode As String
    Private TCPThrd As Thread
    ''' <summary>
    ''' Set only by Dispose. TCPThread checks it before each accept and before each pass of the
    ''' per-client loop.
    ''' </summary>
    Private StopThrd As Boolean
    ' largest Modbus TCP application data unit (MBAP header + PDU)
    Private Const MAX_TCP_FRAME As Integer = 260

    Public Property TCPPort() As Integer
        Get
            Return miTCPPort
        End Get
        Set(ByVal Value As Integer)
            If Value > 1023 Then
                miTCPPort = Value
            Else
                miTCPPort = 1024
            End If
        End Set
    End Property

    Public Property TCPMode() As String
        Get
            Return msMode
        End Get
        Set(ByVal Value As String)
            msMode = Value
        End Set
    End Property


    Public Sub New(ByVal iTCPPort As Integer, ByVal sSCADAMode As String, ByVal oPort As clsSCADAPort)
        Try
            msMode = sSCADAMode
            moPortObj = oPort
            ' Set through the property so the floor at 1024 applies before the listener below is
            ' created with miTCPPort.
            TCPPort = iTCPPort

            Dim HostIPs As IPHostEntry
            Dim sHostName As String = Dns.GetHostName()
            HostIPs = Dns.GetHostByName(sHostName)
            ' The listener binds only to the first address the host name resolves to, not to every
            ' interface.
            Dim myIP As IPAddress = HostIPs.AddressList(0)

            objListener = New TcpListener(myIP, miTCPPort)
            If Not (objListener Is Nothing) Then
                ' Listening starts on this thread, not here. If anything in New throws, the error
                ' is logged and no thread runs.
                TCPThrd = New Thread(AddressOf TCPThread)
                TCPThrd.Start()
            End If

        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub


#Region " IDisposable Support "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
            End If
            ' The flag is raised before the join and the listener stop, so the thread leaves its
            ' loops once its current wait returns.
            StopThrd = True
            If Not (TCPThrd Is Nothing) Then
                ' Waits at most 100 ms. The thread may still be running when the listener is
                ' stopped below.
                TCPThrd.Join(100)
            End If
            TCPThrd = Nothing
            If Not (objListener Is Nothing) Then
                ' A blocked AcceptSocket in TCPThread then throws. The outer catch logs it, and
                ' the While test sees StopThrd and ends the thread.
                objListener.Stop()
                objListener = Nothing
            End If
            moPortObj = Nothing
        Catch ex As Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try

    End Sub

#End Region

    Private Sub TCPThread()
        Dim iRcvByteCount As Integer
        Dim sckObj As Socket
        Dim blConnected As Boolean = False
        Dim iDataLength As Integer
        Dim abReceivedData() As Byte
        Dim abReturnData() As Byte
        Dim iTimer As Integer = 0
        Try
            ' If Start fails, the thread exits at once and this object never accepts a client.
            objListener.Start() ' command the listener to start accepting calls from the clients

        Catch ex As System.Exception
            If Not (ActivityLog.Logger Is Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            ' A listener that did not start accepts nothing: setting the connection again makes
            ' a new one.
            Exit Sub
        End Try
        While StopThrd = False
            Try
                ' Blocks until a client connects. Only one client is served at a time; another
                ' waits until this one is closed.
                sckObj = objListener.AcceptSocket()
                blConnected = True
                iTimer = 0
                Do While blConnected And Not StopThrd
                    Try
                        abReceivedData = Nothing
                        ' Collects one request. It reads whatever is waiting, then sleeps 50 ms
                        ' and reads again while more bytes keep arriving.
                        iRcvByteCount = sckObj.Available
                        Do While iRcvByteCount > 0
                            If abReceivedData Is Nothing Then
                                ' Receiving more than MAX_TCP_FRAME bytes in one request throws.
                                ' The inner catch logs it and drops the client.
                                If iRcvByteCount > MAX_TCP_FRAME Then Throw New ApplicationException("Buffer Overrun")
                                ReDim abReceivedData(0 To (iRcvByteCount - 1))
                                sckObj.Receive(abReceivedData, iRcvByteCount, SocketFlags.None)
                            Else
                                iDataLength = UBound(abReceivedData) + 1
                                If iDataLength + iRcvByteCount > MAX_TCP_FRAME Then Throw New ApplicationException("Buffer Overrun")
                                ' Grows the array and appends at the old length. For example, 12
                                ' bytes then 6 more become 0..11, then 0..17, with the second read
                                ' placed at offset 12.
                                ReDim Preserve abReceivedData(0 To UBound(abReceivedData) + iRcvByteCount)
                                sckObj.Receive(abReceivedData, iDataLength, iRcvByteCount, SocketFlags.None)
                            End If
                            iTimer = 0
                            Thread.Sleep(50)
                            iRcvByteCount = sckObj.Available
                        Loop
                        If Not (abReceivedData Is Nothing) Then
                            ' The whole collected buffer goes to ProcessModMsg as one message. A
                            ' Nothing reply sends nothing back.
                            abReturnData = moPortObj.ProcessModMsg(abReceivedData)
                            If Not (abReturnData Is Nothing) Then
                                sckObj.Send(abReturnData)
                            End If
                        End If
                        If sckObj.Connected = False Then
                            blConnected = False
                        End If
                        Thread.Sleep(100)
                        ' Counts 100 ms passes with no data, since any received byte resets it.
                        ' After 51 idle passes, about 5.1 s, the client is dropped.
                        iTimer += 1
                        If iTimer > 50 Then
                            blConnected = False
                        End If

                    Catch ex As Exception
                        If Not (ActivityLog.Logger Is Nothing) Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                        End If
                        ' Any error during an exchange ends this client. The socket is then closed
                        ' and the next connection is accepted.
                        blConnected = False
                    End Try
                Loop
                sckObj.Close()
                blConnected = False
            Catch ex As Exception
                ' Errors from accepting or closing are logged, and the outer loop tries to accept
                ' again unless StopThrd is set.
                If Not (ActivityLog.Logger Is Nothing) Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try
        End While

    End Sub
End Class
