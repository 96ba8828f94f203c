''' <summary>
''' Shares one SCADA link, serial or TCP socket, among up to four controllers and routes each
''' incoming Modbus message to the controller registered under that message's address. Settings are
''' stored first and pushed to a live link object when one exists. The serial link only gets them
''' once SCADAConnection has been set, which builds the link from the stored mode, ports and
''' SoftRTS. So mode and ports should be set before SCADAConnection. AddController and RmvController
''' keep a reference count, and the last removal disposes both links and clears the
''' ScadaPort.mSCADAPort reference.
''' </summary>
Public Class clsSCADAPort

    Private mSerialSCADAComm As SerialSCADAComm
    Private mTCPSCADAComm As TCPSCADAComm

    ''' <summary>
    ''' The three arrays each have slots 0 to 3 and are indexed by
    ''' clsB310Controller.ControllerNumber, so a controller's addresses and object share one slot.
    ''' </summary>
    Private mAFSAddresses(3) As Integer
    Private mModBusAddresses(3) As Integer
    Private mControllers(3) As clsB310Controller

    Private miCommPort As Int32
    Private miTCPPort As Int32
    Private msSCADAMode As String
    Private msSCADAConnection As String
    ''' <summary>
    ''' Count of AddController calls not yet matched by RmvController; reaching zero tears the links
    ''' down.
    ''' </summary>
    Private miConnCount As Int32
    Private mbSoftRTS As Boolean
    Private mThreadPriority As String
    ''' <summary>
    ''' Stays False until the SCADAConnection setter has run, so the SoftRTS, SCADAMode,
    ''' SCADACommPort and ThreadPriority setters only store their value before that.
    ''' </summary>
    Private mInitComplete As Boolean = False


    ''' <summary>
    ''' Returns the controller in slot 0, which is Nothing until a controller with number 0 has
    ''' registered an address.
    ''' </summary>
    Friend ReadOnly Property ObjCtrlr() As clsB310Controller
        Get
            Return mControllers(0)
        End Get
    End Property

    Public Property SoftRTS() As Boolean
        Get
            Return mbSoftRTS
        End Get
        Set(ByVal Val As Boolean)
            Try
                mbSoftRTS = Val
                If Not mSerialSCADAComm Is Nothing Then
                    If mInitComplete Then
                        mSerialSCADAComm.SoftRTS = mbSoftRTS
                    End If
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only the serial link reports activity; with a socket connection or no link this is False.
    ''' </summary>
    Public ReadOnly Property SCADA_Active() As Boolean
        Get
            If Not mSerialSCADAComm Is Nothing Then
                Return mSerialSCADAComm.SCADA_Active
            Else
                Return False
            End If
        End Get
    End Property

    Public Property SCADAMode() As String
        Get
            Return msSCADAMode
        End Get
        Set(ByVal Val As String)
            Try
                ' Any value other than "AFS" or "Modbus" becomes "Off". Because SCADAConnection
                ' builds a link only for those two modes, switching to "Off" later updates the
                ' existing link rather than removing it.
                If Val = "AFS" Or Val = "Modbus" Then
                    msSCADAMode = Val
                Else
                    msSCADAMode = "Off"
                End If
                If Not mSerialSCADAComm Is Nothing Then
                    If mInitComplete Then
                        mSerialSCADAComm.SCADAMode = msSCADAMode
                    End If
                End If
                If Not mTCPSCADAComm Is Nothing Then
                    ' Unlike the serial link, the TCP link gets the mode whether or not
                    ' initialisation is complete.
                    mTCPSCADAComm.TCPMode = msSCADAMode
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    Public Property SCADACommPort() As Int32
        Get
            Return miCommPort
        End Get
        Set(ByVal Val As Int32)
            Try
                ' Only ports 1 to 98 are accepted; other values are dropped without a message and
                ' the old port is kept.
                If Val > 0 And Val < 99 Then
                    miCommPort = Val
                    If Not mSerialSCADAComm Is Nothing Then
                        If mInitComplete Then
                            mSerialSCADAComm.CommPort = miCommPort
                        End If
                    End If
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    Public Property ThreadPriority() As String
        Get
            Return mThreadPriority
        End Get
        Set(ByVal value As String)
            Try
                mThreadPriority = value
                If Not mSerialSCADAComm Is Nothing Then
                    If mInitComplete Then
                        mSerialSCADAComm.ThreadPriority = value
                    End If
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    Public Property SCADATCPPort() As Int32
        Get
            Return miTCPPort
        End Get
        Set(ByVal Val As Int32)
            Try
                ' Ports below 1024 are rejected with a message box, and the old port is kept.
                If Val > 1023 And Val < 65536 Then
                    miTCPPort = Val
                    If Not mTCPSCADAComm Is Nothing Then
                        mTCPSCADAComm.TCPPort = miTCPPort
                    End If
                Else
                    MsgBox("TCPPort must be between 1024 and 65535")
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property

    Public Property SCADAConnection() As String
        Get
            Return msSCADAConnection
        End Get
        Set(ByVal Val As String)
            Try
                ' Other strings are ignored. A valid value always disposes both existing links
                ' before building at most one new one from the stored settings.
                If Val = "Serial" Or Val = "Socket" Then
                    msSCADAConnection = Val
                    If Not mTCPSCADAComm Is Nothing Then
                        mTCPSCADAComm.Dispose()
                        mTCPSCADAComm = Nothing
                    End If
                    If Not mSerialSCADAComm Is Nothing Then
                        mSerialSCADAComm.Dispose()
                        mSerialSCADAComm = Nothing
                    End If
                    ' A serial link needs port 1 to 98 and mode "AFS" or "Modbus"; for example,
                    ' "Serial" with port 0 builds nothing.
                    If msSCADAConnection = "Serial" And miCommPort > 0 And miCommPort < 99 And (msSCADAMode = "AFS" Or msSCADAMode = "Modbus") Then
                        mSerialSCADAComm = New SerialSCADAComm(miCommPort, msSCADAMode, Me)
                        mSerialSCADAComm.SoftRTS = mbSoftRTS
                    End If
                    If msSCADAConnection = "Socket" And (msSCADAMode = "AFS" Or msSCADAMode = "Modbus") Then
                        mTCPSCADAComm = New TCPSCADAComm(miTCPPort, msSCADAMode, Me)
                    End If
                    ' Set even when no link was built, so later setters push straight to any link
                    ' created afterwards.
                    mInitComplete = True
                End If
            Catch ex As Exception
                If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Byte 0 of the message is taken as the Modbus address and matched against the four slots in
    ''' order. The first match hands the whole message to that slot's controller. No match, an empty
    ''' slot or an exception gives Nothing.
    ''' </summary>
    Friend Function ProcessModMsg(ByVal Msg() As Byte) As Byte()
        Try
            Dim i, m As Int32
            m = Msg(0)
            For i = 0 To 3
                If mModBusAddresses(i) = m Then
                    If Not mControllers(i) Is Nothing Then
                        Return mControllers(i).ProcessModMsg(Msg)
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Accepts only even addresses up to 127 that no other slot holds. Re-registering a slot's own
    ''' address succeeds because its own slot is skipped.
    ''' </summary>
    Friend Function SetAFSAddress(ByVal Controller As clsB310Controller, ByVal AFSAddr As Int32) As Boolean
        Try
            Dim iCtrlNum As Int32 = Controller.ControllerNumber
            If AFSAddr > 127 Then
                Return False
            End If
            ' Integer division drops any odd remainder; for 7, 7 \ 2 * 2 is 6, which differs from
            ' 7, so 7 is rejected.
            If AFSAddr <> (AFSAddr \ 2) * 2 Then
                Return False
            End If
            For i As Int32 = 0 To 3
                If mAFSAddresses(i) = AFSAddr And i <> iCtrlNum Then
                    Return False
                End If
            Next
            mAFSAddresses(iCtrlNum) = AFSAddr
            mControllers(iCtrlNum) = Controller
            Return True
        Catch ex As Exception
            If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    Friend Function SetModAddress(ByVal Controller As clsB310Controller, ByVal ModAddr As Int32) As Boolean
        Try
            Dim iCtrlNum As Int32 = Controller.ControllerNumber
            ' Address 32 bypasses the duplicate check, so several controllers may hold 32
            ' together. Any other value above 31 is refused.
            If ModAddr = 32 Then
                mModBusAddresses(iCtrlNum) = 32
                mControllers(iCtrlNum) = Controller
                Return True
            End If
            If ModAddr > 31 Then
                Return False
            End If
            For i As Int32 = 0 To 3
                If mModBusAddresses(i) = ModAddr And i <> iCtrlNum Then
                    Return False
                End If
            Next
            mModBusAddresses(iCtrlNum) = ModAddr
            mControllers(iCtrlNum) = Controller
            Return True
        Catch ex As Exception
            If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Function

    Friend Sub AddController()
        miConnCount += 1
    End Sub

    Friend Sub RmvController()
        Try
            ' The guard keeps the count from going negative when removals outnumber additions.
            If miConnCount > 0 Then
                miConnCount -= 1
                If miConnCount = 0 Then
                    If Not mSerialSCADAComm Is Nothing Then
                        mSerialSCADAComm.Dispose()
                        mSerialSCADAComm = Nothing
                    End If
                    If Not mTCPSCADAComm Is Nothing Then
                        mTCPSCADAComm.Dispose()
                        mTCPSCADAComm = Nothing
                    End If
                    ' Clears the shared reference held in ScadaPort, so a later caller must create
                    ' a new instance.
                    ScadaPort.mSCADAPort = Nothing
                End If
            End If
        Catch ex As Exception
            If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Clears OITLocked on every controller that has registered an address; slots that were never
    ''' registered are skipped.
    ''' </summary>
    Friend Sub UnLockAllControllers()
        For i As Int32 = 0 To 3
            If Not mControllers(i) Is Nothing Then
                mControllers(i).OITLocked = False
            End If
        Next
    End Sub

    Friend Sub New()
        Try
            miConnCount = 0
            mSerialSCADAComm = Nothing
            mTCPSCADAComm = Nothing
            For i As Int32 = 0 To 3
                ' 250 is above both accepted ranges (AFS up to 127, Modbus up to 32), so an unused
                ' slot never equals an address a controller can set and never causes a false
                ' duplicate.
                mAFSAddresses(i) = 250
                mModBusAddresses(i) = 250
            Next
        Catch ex As Exception
            If Logger IsNot Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Forwarded only to the serial link; with a socket or no link the call does nothing.
    ''' </summary>
    Public Sub TriggerModbusError(ByVal Val As Boolean)
        If Not mSerialSCADAComm Is Nothing Then
            mSerialSCADAComm.TriggerModbusError(Val)
        End If
    End Sub

End Class
