' Runs the periodic control cycle for one numbered controller. A threading timer fires
' ControlTimer, which holds a mutex while it runs every active loop of its 32 in index order, then
' sends the gas-mix duties to the pulse-width channels of hardware module 3 and ticks an optional
' sequence controller. The class owns 12 hardware modules. For controller numbers below 4 it also
' owns the 32 loops, the timer, the mutex and a Modbus slave, and it registers with a SCADA port
' object shared through ScadaPort.mSCADAPort. Friend Set... methods store output values and duties
' that the read-only properties return. The timer is created stopped: SetActive(True) starts it,
' and SetActive(False) stops it, waits out any running pass and zeroes the loop outputs.
Option Strict Off
Option Explicit On

Public Class clsB310Controller
    Implements IDisposable


    ''' <summary>
    ''' Configuration block reads and writes go through this bus, keyed by this controller's number.
    ''' </summary>
    Private moCtrlBus As clsB310ControlBus
    ''' <summary>
    ''' Held as Object and called late-bound, which Option Strict Off permits. When set, each
    ''' control pass calls its TickNSecond with the whole seconds per timer interval.
    ''' </summary>
    Private moSeqCtrlr As Object = Nothing

    'Constructor and destructor
    Friend Sub New(ByVal ControlNum As Integer, ByVal CtrlBus As clsB310ControlBus)
        MyBase.New()
        Try
            moCtrlBus = CtrlBus
            mScadaPriority = "Above Normal"
            ' Controllers numbered 4 and up skip this block, so their state object, timer, mutex
            ' and Modbus slave stay Nothing.
            If ControlNum < 4 Then
                moStateObj = New StateObject()
                ' One SCADA port object is shared by all controllers. The first controller below 4
                ' creates it with these defaults, and each one registers through AddController.
                ' Dispose calls RmvController.
                If ScadaPort.mSCADAPort Is Nothing Then
                    ScadaPort.mSCADAPort = New clsSCADAPort()
                    ScadaPort.mSCADAPort.SCADAMode = ""
                    ScadaPort.mSCADAPort.SCADAConnection = ""
                    ScadaPort.mSCADAPort.SCADACommPort = 0
                    ScadaPort.mSCADAPort.SCADATCPPort = 1024
                    ScadaPort.mSCADAPort.SoftRTS = True
                    ScadaPort.mSCADAPort.ThreadPriority = "Above Normal"
                End If
                ScadaPort.mSCADAPort.AddController()
            End If
            mbPauseControlThread = False
            mControlInterval = 1000
            miControlNumber = ControlNum
            mbActive = False
            mbAudAlarm = False
            miNumLoops = 0                ' Clear the Number of Loops Defined
            miNumModules = 12
            miGasMixPer = 2000
            miCO2Duty = 0
            miN2Duty = 0
            miO2Duty = 0
            miAirDuty = 0
            msUnitName = "Name"
            miUnitType = -1
            miOperMode = 0
            miTrendPer = 60
            Dim i As Integer
            ' Each module receives its slot index and this controller as owner. Every controller
            ' gets all 12 slots.
            For i = 0 To 11
                objHdwModule(i) = New clsB310HdwModule(i, Me)
                If objHdwModule(i) Is Nothing Then
                End If
            Next i
            If miControlNumber < 4 Then
                For i = 0 To 31
                    If objLoop(i) Is Nothing Then
                        objLoop(i) = New clsB310Loop(i, Me)
                        If objLoop(i) Is Nothing Then
                        End If
                    End If
                Next i                      ' Loop through all possible loops
                ' The loop count is set only after the 32 loops exist. For controllers 4 and up it
                ' stays at the 0 set above.
                miNumLoops = 32
                'Set the Control / Analysis Thread Element Locks/Variables
                mCtrlMutex = New System.Threading.Mutex
                Dim cont As New System.Threading.TimerCallback(AddressOf ControlTimer)
                ' A due time and period of -1 create the timer disabled. No pass runs until
                ' SetActive(True) calls Change with the real interval.
                objControlTmr = New System.Threading.Timer(cont, moStateObj, -1, -1)
                ' The timer reference is stored in the state object that is handed to the
                ' callback.
                moStateObj.TmrRef = objControlTmr
                'Assign the Audible Alarm output
                Dim ErrVal As clsB310Loop.OutType
                ' Channel 9 of module 0 is claimed as the alarm output. This is the channel the
                ' AudibleAlarm property drives.
                ErrVal = objHdwModule(0).AssignOutputDevice(9, 32, "AlarmOut")
                If ErrVal <> clsB310Loop.OutType.OT_SPWM Then
                End If
                objModSlave = New clsB310ModbusSlv(Me)
                ' The slave answers at address 250 until ModbusAddress is set through the SCADA
                ' port check.
                objModSlave.SlaveAddress = 250
            End If
            mbControlFlag = False
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Public disposal runs the shared teardown and suppresses finalization, because nothing is
    ''' left for a finalizer to free.
    ''' </summary>
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' Free other state (managed objects).
            End If
            ' The timer is stopped and disposed first, so no control pass can start while loops
            ' and modules are released below.
            If objControlTmr IsNot Nothing Then
                objControlTmr.Change(-1, -1)
                objControlTmr.Dispose()
                objControlTmr = Nothing
            End If
            ' Unregisters from the shared SCADA port so that the port's controller count matches
            ' the live controllers.
            If ScadaPort.mSCADAPort IsNot Nothing Then
                ScadaPort.mSCADAPort.RmvController()
            End If
            If Not objModSlave Is Nothing Then
                objModSlave.Dispose()
                objModSlave = Nothing
            End If
            ' Must run before the loops are released, because it calls OverrideCV on every loop.
            ' The timer is already Nothing here, so SetActive skips its Change calls.
            SetActive(False)
            Dim i As Integer
            For i = 0 To 31
                If objLoop(i) IsNot Nothing Then
                    objLoop(i).Dispose()
                    objLoop(i) = Nothing
                End If
            Next i

            For i = 0 To 11
                If objHdwModule IsNot Nothing Then
                    objHdwModule(i).Dispose()
                    objHdwModule(i) = Nothing
                End If
            Next i
            ' The mutex is closed last, after everything that waited on it is gone.
            If mCtrlMutex IsNot Nothing Then mCtrlMutex.Close()
            mCtrlMutex = Nothing

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
        End Try
    End Sub
    '' <summary>
    '' Gets the reference to the Control Bus.  All access to modules is
    '' sent through the Control Bus.
    '' </summary>
    '' <returns>Reference to the Control Bus.</returns>
    Public ReadOnly Property ControlBus() As clsB310ControlBus
        Get
            Return moCtrlBus
        End Get
    End Property

    Public Property SeqCtrlr() As Object
        Get
            Return moSeqCtrlr
        End Get
        Set(ByVal Value As Object)
            moSeqCtrlr = Value
        End Set
    End Property

    Public Function WriteConfigBlock(ByVal BlockNum As Integer, ByVal Data() As Byte) As Boolean
        ' Valid blocks are 0 to 62. Outside that range, or with no bus, the bus is not called and
        ' the function returns its default of False.
        If BlockNum < 0 Or BlockNum > 62 Then
        ElseIf moCtrlBus IsNot Nothing Then
            WriteConfigBlock = moCtrlBus.WriteConfig(miControlNumber, BlockNum, Data)
        End If
    End Function

    Public Function ReadConfigBlock(ByVal BlockNum As Integer) As Byte()
        ' Same 0 to 62 range as WriteConfigBlock. Out-of-range blocks or a missing bus yield
        ' Nothing.
        If BlockNum < 0 Or BlockNum > 62 Then
            Return Nothing
        ElseIf moCtrlBus IsNot Nothing Then
            Return moCtrlBus.ReadConfig(miControlNumber, BlockNum)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Starts or stops periodic control. Deactivating also turns off all 12 modules and drives
    ''' every loop's control output to 0.
    ''' </summary>
    Friend Sub SetActive(ByVal Active As Boolean)
        Try
            ' Setting the current state again does nothing, so repeated activation does not
            ' restart the timer phase.
            If mbActive = Active Then Exit Sub
            mbActive = Active
            If mbActive Then
                If objControlTmr IsNot Nothing Then
                    ' The due time and period both equal the interval. With 1000 ms, the first
                    ' pass fires one second after activation and then every second.
                    objControlTmr.Change(mControlInterval, mControlInterval)
                End If
            Else
                If objControlTmr IsNot Nothing Then
                    objControlTmr.Change(-1, -1)
                End If
                Dim i As Integer
                For i = 0 To 11
                    objHdwModule(i).SetActive(False)
                Next i
                ' Acquiring and releasing the mutex blocks until a pass that is already running
                ' finishes. This makes the OverrideCV(0) calls below come after that pass's loop
                ' outputs.
                mCtrlMutex.WaitOne()
                mCtrlMutex.ReleaseMutex()
                For i = 0 To 31
                    objLoop(i).OverrideCV(0.0#)
                Next i
            End If
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
        End Try
    End Sub

    Private mbOITLocked As Boolean = False
    Private mbVesselLight As Boolean = False
    Public Property OITLocked() As Boolean
        Get
            Return mbOITLocked
        End Get
        Set(ByVal value As Boolean)
            mbOITLocked = value
        End Set
    End Property


#Region " Hardware Modules "
    ' "objHdwModule" is the collection of hardware modules.  It defines all
    '  hardware modules that make up a controller.
    Private objHdwModule(11) As clsB310HdwModule

    ' Returns the count of all modules
    Public ReadOnly Property NumModules() As Integer
        Get
            Return miNumModules
        End Get
    End Property

    ' Returns a reference to a particular module.
    Default Public ReadOnly Property HdwModules(ByVal index As Integer) As clsB310HdwModule
        Get
            ' Slots 0 to 11 are valid. Any other index returns Nothing instead of raising.
            If index < 0 Or index > (UBound(objHdwModule)) Then
                Return Nothing
            Else
                Return objHdwModule(index)
            End If
        End Get
    End Property

    ' Gets/Sets the state of the audible alarm
    Public Property AudibleAlarm() As Boolean
        Get
            Return mbAudAlarm
        End Get
        Set(ByVal Value As Boolean)
            mbAudAlarm = Value
            ' Uses the channel 9 output assigned in the constructor with period 2000. A duty of
            ' 500 sounds the alarm and a duty of 0 silences it.
            If Not objHdwModule(0) Is Nothing Then
                If mbAudAlarm Then
                    objHdwModule(0).SetSPWM(9, 2000, 500)
                Else
                    objHdwModule(0).SetSPWM(9, 2000, 0)
                End If
            End If
        End Set
    End Property

    ' Returns the controller number this controller is
    Public ReadOnly Property ControllerNumber() As Integer
        Get
            Return miControlNumber
        End Get
    End Property

    ' Returns true if the controller is active
    Public ReadOnly Property Active() As Boolean
        Get
            Return mbActive
        End Get
    End Property
#End Region

#Region " Control Loops "
    'Declare the collection of 32 B310 control loops
    Private objLoop(31) As clsB310Loop

    'miNumLoops contains the integer number of loops defined in the system
    Private miNumLoops As Integer

    ' Returns the number of loops defined in the system
    Public ReadOnly Property NumLoops() As Integer
        Get
            Return miNumLoops
        End Get
    End Property

    ' Returns a reference to a particular loop.
    Public ReadOnly Property Loops(ByVal Index As Integer) As clsB310Loop
        Get
            ' Indexes 0 to 31 are valid. For controllers numbered 4 and up, every entry is
            ' Nothing.
            If Index < 0 Or Index > UBound(objLoop) Then
                Return Nothing
            Else
                Return objLoop(Index)
            End If
        End Get
    End Property
#End Region


#Region " Analog Outputs "
    ''' <summary>
    ''' These values are written only through the Friend Set... methods below and exposed read-only.
    ''' </summary>
    Private mfPHOut As Single
    Private mfDOOut As Single
    Private mfO2ENOut As Single
    Private mfO2ENOvlyOut As Single
    Private mfAirOut As Single
    Private mfO2Out As Single
    Private mfN2Out As Single
    Private mfCO2Out As Single
    Private mfCO2Mult As Single
    ''' <summary>
    ''' Period passed to SetSPWM for the main gas channels 0 to 3 of module 3. The constructor sets
    ''' it to 2000.
    ''' </summary>
    Private miGasMixPer As Integer
    ''' <summary>
    ''' Main gas duties are cleared at the start of every control pass, so only values set during
    ''' that pass reach module 3.
    ''' </summary>
    Private miCO2Duty As Integer
    Private miN2Duty As Integer
    Private miO2Duty As Integer
    Private miAirDuty As Integer
    ''' <summary>
    ''' The overlay period and duties feed channels 4 to 7. They are not cleared each pass and keep
    ''' their last set values.
    ''' </summary>
    Private miGasOvlyMixPer As Integer
    Private miCO2OvlyDuty As Integer
    Private miN2OvlyDuty As Integer
    Private miO2OvlyDuty As Integer
    Private miAirOvlyDuty As Integer
    Private mfOvlCO2Max As Single

    Private miTrendPer As Integer

    Public ReadOnly Property pHOut() As Single
        Get
            Return mfPHOut
        End Get
    End Property
    Public ReadOnly Property DOOut() As Single
        Get
            Return mfDOOut
        End Get
    End Property
    Public ReadOnly Property O2ENOut() As Single
        Get
            Return mfO2ENOut
        End Get
    End Property
    Public ReadOnly Property CO2Mult() As Single
        Get
            Return mfCO2Mult
        End Get
    End Property
    Public ReadOnly Property OvlCO2Max() As Single
        Get
            Return mfOvlCO2Max
        End Get
    End Property

    Public ReadOnly Property AirOut() As Single
        Get
            Return mfAirOut
        End Get
    End Property
    Public ReadOnly Property O2Out() As Single
        Get
            Return mfO2Out
        End Get
    End Property
    Public ReadOnly Property N2Out() As Single
        Get
            Return mfN2Out
        End Get
    End Property
    Public ReadOnly Property CO2Out() As Single
        Get
            Return mfCO2Out
        End Get
    End Property
    Public Property GasMixPeriod() As Integer
        Get
            Return miGasMixPer
        End Get
        Set(ByVal Value As Integer)
            miGasMixPer = Value
        End Set
    End Property

    Public Property GasOvlyMixPeriod() As Integer
        Get
            Return miGasOvlyMixPer
        End Get
        Set(ByVal Value As Integer)
            miGasOvlyMixPer = Value
        End Set
    End Property

    Private miGasMixMode As Integer
    Private miGasMixCycleTime As Integer
    Private miGasMixOffTime As Integer
    ''' <summary>
    ''' Counts up by whole seconds per pass outside Fermentation mode and wraps to 0 at the cycle
    ''' time. In Fermentation mode it is held at the off time.
    ''' </summary>
    Private miGasMixTimer As Integer
    Private mfMixTotalFlow As Single
    Private msControllerMode As String

    Public Property MixTotalFlow() As Single
        Get
            Return mfMixTotalFlow
        End Get
        Set(ByVal Value As Single)
            mfMixTotalFlow = Value
        End Set
    End Property

    Public Property ControllerMode() As String
        Get
            Return msControllerMode
        End Get
        Set(ByVal Value As String)
            msControllerMode = Value
        End Set
    End Property

    Public Property GasMixMode() As Integer
        Get
            Return miGasMixMode
        End Get
        Set(ByVal Value As Integer)
            miGasMixMode = Value
        End Set
    End Property
    Public Property GasMixCycleTime() As Integer
        Get
            Return miGasMixCycleTime
        End Get
        Set(ByVal Value As Integer)
            miGasMixCycleTime = Value
            ' Changing either cycle time or off time restarts the mix timer at the off time.
            miGasMixTimer = miGasMixOffTime
        End Set
    End Property
    Public Property GasMixOffTime() As Integer
        Get
            Return miGasMixOffTime
        End Get
        Set(ByVal Value As Integer)
            miGasMixOffTime = Value
            ' Same restart as GasMixCycleTime: the timer begins counting again from the new off
            ' time.
            miGasMixTimer = miGasMixOffTime
        End Set
    End Property

    Public Property TrendTimePeriod() As Integer
        Get
            Return miTrendPer
        End Get
        Set(ByVal Value As Integer)
            miTrendPer = Value
        End Set
    End Property

    ''' <summary>
    ''' When true, each timer tick skips the whole pass. The pass counter still advances.
    ''' </summary>
    Private mbPauseControlThread As Object
    Public Property PauseControlThread() As Boolean
        Get
            Return mbPauseControlThread
        End Get
        Set(ByVal Value As Boolean)
            mbPauseControlThread = Value
        End Set
    End Property
#End Region

    Private miOperMode As Integer
    Public Property OperatingMode() As Integer
        Get
            Return miOperMode
        End Get
        Set(ByVal Value As Integer)
            miOperMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays -1 until SetUnitType is called.
    ''' </summary>
    Private miUnitType As Integer = -1

    ' Returns the type of controller: B311, B312, etc.
    Public ReadOnly Property UnitType() As Integer
        Get
            Return miUnitType
        End Get
    End Property

    ' Sets the controller type
    Friend Sub SetUnitType(ByVal UType As Integer)
        miUnitType = UType
    End Sub

    Private msUnitName As String
    'Gets / Sets the name of a particular Controller/Fermentor
    Public Property UnitName() As String
        Get
            Return msUnitName
        End Get
        Set(ByVal Value As String)
            msUnitName = Value
        End Set
    End Property
    Private msMainVersion As String
    Public Property MainVersion() As String
        Get
            Return msMainVersion
        End Get
        Set(ByVal Value As String)
            msMainVersion = Value
        End Set
    End Property

    ' Returns / Sets the MODBUS address of the controller
    Public Property ModbusAddress() As Integer
        Get
            ' Controllers numbered 4 and up have no Modbus slave and no address.
            If objModSlave Is Nothing Then Return 0
            Return objModSlave.SlaveAddress()
        End Get
        Set(ByVal Value As Integer)
            ' The shared port validates the address against other controllers. A rejected address
            ' throws, and with no port the new value is ignored.
            If Not ScadaPort.mSCADAPort Is Nothing Then
                If ScadaPort.mSCADAPort.SetModAddress(Me, Value) = True Then
                    objModSlave.SlaveAddress = Value
                Else
                    Throw New ApplicationException("Improper or duplicate Modbus Address")
                End If
            End If
        End Set
    End Property

    ' Returns the pointer to the SCADA port information
    Public ReadOnly Property SCADAPortObj() As clsSCADAPort
        Get
            Return ScadaPort.mSCADAPort
        End Get
    End Property

    Private mScadaPriority As String
    Public Property SCADAPriority() As String
        Get
            Return mScadaPriority
        End Get
        Set(ByVal Value As String)
            mScadaPriority = Value
            ' The port is shared, so this priority applies to the SCADA thread that serves all
            ' controllers.
            If Not ScadaPort.mSCADAPort Is Nothing Then ScadaPort.mSCADAPort.ThreadPriority = Value
        End Set
    End Property

    Public ReadOnly Property CycleMixTimer() As Integer
        Get
            Return miGasMixTimer
        End Get
    End Property

#Region " Control Thread "


    'Declare the Control Thread Objects
    Private mbActive As Boolean
    Private mbAudAlarm As Boolean
    Private miNumModules As Integer
    Private miControlNumber As Integer
    ''' <summary>
    ''' Passed as the timer's state argument. It carries the timer reference and flags alongside the
    ''' callback.
    ''' </summary>
    Private Class StateObject
        Public Value As Integer = 0
        Public TmrRef As System.Threading.Timer = Nothing
        Public TimerOn As Boolean = False
    End Class

    Private moStateObj As StateObject
    Private mbContTmrFlag As Boolean
    Private moSCADAPort As clsSCADAPort
    Private objModSlave As clsB310ModbusSlv


    ' Declare Control Thread elements
    Private objControlTmr As System.Threading.Timer
    Private mCtrlMutex As System.Threading.Mutex

    ''' <summary>
    ''' True while a control pass is running. It stops overlapping passes and is reported by
    ''' ControlThreadStat.
    ''' </summary>
    Private mbControlFlag As Boolean
    Private mbLoopActive As Boolean
    ''' <summary>
    ''' Counts timer ticks, wrapping to 0 once it passes 30000.
    ''' </summary>
    Dim mControlPassCount As Long = 0
    Private mControlInterval As Integer = 1000


    Private mModMsgCount As Long = 0
    Private mAFSMsgCount As Long = 0
    Private mProcModMsg As Boolean
    Private mProcAFSMsg As Boolean

    Private mModThreadCount As Integer

    Public Property ModThreadCount() As Integer
        Get
            Return mModThreadCount
        End Get
        Set(ByVal value As Integer)
            mModThreadCount = value
        End Set
    End Property

    Public Function GetNumTMFCs() As Integer
        Dim oModule As clsB310HdwModule
        Dim i As Integer
        GetNumTMFCs = 0
        ' Only slots 8 to 11 are counted, so the result ranges from 0 to 4 active modules.
        For i = 8 To 11
            oModule = objHdwModule(i)
            If Not oModule Is Nothing Then
                If oModule.Active Then
                    GetNumTMFCs = GetNumTMFCs + 1
                End If
            End If
        Next i
    End Function

    Private Sub ControlTimer(ByVal State As Object)
        ' The count reaches 30001 on a tick and is reset to 0 at once, so readers see 0 to 30000.
        mControlPassCount = mControlPassCount + 1
        If (mControlPassCount > 30000) Then mControlPassCount = 0

        If Not mbPauseControlThread Then
            Try
                Dim outData(15) As Byte
                Dim i As Integer
                ' If the previous pass is still running when the timer fires again, this tick
                ' beeps and returns without touching any state.
                If mbControlFlag Then
                    Beep()
                    Exit Sub
                End If
                mbControlFlag = True
                'Check to see if we should run a gas mix cycle
                If msControllerMode <> "Fermentation" Then
                    ' Integer division turns the interval into whole seconds: 2500 ms adds 2, and
                    ' any interval under 1000 ms adds 0.
                    miGasMixTimer = miGasMixTimer + mControlInterval \ 1000
                    If miGasMixTimer >= miGasMixCycleTime Then miGasMixTimer = 0
                Else
                    miGasMixTimer = miGasMixOffTime
                End If

                ' The mutex is held through the loops, the outputs and the sequence tick.
                ' SetActive and ControlTimerInterval wait on it.
                mCtrlMutex.WaitOne()
                Try
                    ' Duties are zeroed so that a gas whose duty is not written again during this
                    ' pass goes out as 0.
                    miAirDuty = 0
                    miO2Duty = 0
                    miN2Duty = 0
                    miCO2Duty = 0
                    mbLoopActive = False

                    ' Run the control algorithm for each loop
                    For i = 0 To 31
                        ' Loops run in index order. An exception in one loop is caught outside the
                        ' For, which ends the loop runs for this pass but still lets the outputs
                        ' below be sent.
                        If objLoop(i).Active Then
                            mbLoopActive = True

                            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Running control function for loop " & i & ".")
                            objLoop(i).RunControl()
                            ' Gives up the rest of the time slice between loops so other threads
                            ' can run.
                            System.Threading.Thread.Sleep(0)
                            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Running control complete for lop " & i & ".")
                        End If


                    Next i
                Catch ex As Exception
                    If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
                End Try

                'Modify the output device based on the value given by the PH and DO output
                Try
                    If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Updating GasMix Outputs")
                    ' Module 3 is written only when at least one loop ran this pass. Otherwise its
                    ' channels keep their previous duties.
                    If objHdwModule(3) Is Nothing = False And mbLoopActive = True Then
                        objHdwModule(3).SetSPWM(0, miGasMixPer, miCO2Duty)
                        objHdwModule(3).SetSPWM(1, miGasMixPer, miN2Duty)
                        objHdwModule(3).SetSPWM(2, miGasMixPer, miO2Duty)
                        objHdwModule(3).SetSPWM(3, miGasMixPer, miAirDuty)
                        ' Overlay channels exist only on firmware revisions above 1.5. They map in
                        ' reverse order: 7 is CO2, 6 is N2, 5 is O2 and 4 is Air.
                        If objHdwModule(3).FWRev > 1.5 Then
                            objHdwModule(3).SetSPWM(7, miGasOvlyMixPer, miCO2OvlyDuty)
                            objHdwModule(3).SetSPWM(6, miGasOvlyMixPer, miN2OvlyDuty)
                            objHdwModule(3).SetSPWM(5, miGasOvlyMixPer, miO2OvlyDuty)
                            objHdwModule(3).SetSPWM(4, miGasOvlyMixPer, miAirOvlyDuty)
                        End If
                    End If
                    If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Updating GasMix Outputs Complete")
                Catch ex As Exception
                    If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
                End Try

                If moSeqCtrlr IsNot Nothing Then
                    ' Late-bound call. The assigned object must expose TickNSecond taking a
                    ' whole-second count, which is 1 for the default 1000 ms interval.
                    moSeqCtrlr.TickNSecond(mControlInterval \ 1000)
                End If

                ' Releasing the mutex and clearing the flag let SetActive and the next tick
                ' proceed.
                mCtrlMutex.ReleaseMutex()
                mbControlFlag = False
            Catch ex As Exception
                If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
                ' If the pass fails after the mutex was taken, the mutex is released here and the
                ' flag cleared, so later ticks are not locked out.
                mCtrlMutex.ReleaseMutex()
                mbControlFlag = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each duty setter only stores its value. ControlTimer sends the main duties to module 3 after
    ''' the loops run.
    ''' </summary>
    Friend Sub SetCO2Duty(ByVal Duty As Integer)
        miCO2Duty = Duty
    End Sub
    Friend Sub SetCO2OvlyDuty(ByVal Duty As Integer)
        miCO2OvlyDuty = Duty
    End Sub
    Friend Sub SetN2OvlyDuty(ByVal Duty As Integer)
        miN2OvlyDuty = Duty
    End Sub
    Friend Sub SetN2Duty(ByVal Duty As Integer)
        miN2Duty = Duty
    End Sub
    Friend Sub SetO2Duty(ByVal Duty As Integer)
        miO2Duty = Duty
    End Sub
    Friend Sub SetO2OvlyDuty(ByVal Duty As Integer)
        miO2OvlyDuty = Duty
    End Sub
    Friend Sub SetAirDuty(ByVal Duty As Integer)
        miAirDuty = Duty
    End Sub
    Friend Sub SetAirOvlyDuty(ByVal Duty As Integer)
        miAirOvlyDuty = Duty
    End Sub
    Friend Sub SetpHOut(ByVal Value As Single)
        mfPHOut = Value
    End Sub
    Friend Sub SetO2ENOut(ByVal Value As Single)
        mfO2ENOut = Value
    End Sub
    Friend Sub SetO2ENOvlyOut(ByVal Value As Single)
        mfO2ENOvlyOut = Value
    End Sub
    Friend Sub SetDOOut(ByVal Value As Single)
        mfDOOut = Value
    End Sub
    Friend Sub SetCO2Mult(ByVal Value As Single)
        mfCO2Mult = Value
    End Sub
    Friend Sub SetOvlCO2Max(ByVal Value As Single)
        mfOvlCO2Max = Value
    End Sub
    ''' <summary>
    ''' Switches the first loop named "OvlFlo" on or off and stops searching. If no loop has that
    ''' name, nothing changes.
    ''' </summary>
    Friend Sub SetOvlTMFC(ByVal State As Boolean)
        Dim i As Integer
        For i = 0 To 31
            If objLoop(i).LpName = "OvlFlo" Then
                If State Then
                    objLoop(i).ControlMode = clsB310Loop.ContMode.CM_ON
                Else
                    objLoop(i).ControlMode = clsB310Loop.ContMode.CM_OFF
                End If
                Exit Sub
            End If
        Next i
    End Sub
    Friend Sub SetAirOut(ByVal Value As Single)
        mfAirOut = Value
    End Sub
    Friend Sub SetO2Out(ByVal Value As Single)
        mfO2Out = Value
    End Sub
    Friend Sub SetN2Out(ByVal Value As Single)
        mfN2Out = Value
    End Sub
    Friend Sub SetCO2Out(ByVal Value As Single)
        mfCO2Out = Value
    End Sub
#End Region

    ''' <summary>
    ''' Passes a received Modbus frame to this controller's slave and returns the slave's reply. If
    ''' an exception occurs, it returns the default Nothing.
    ''' </summary>
    Friend Function ProcessModMsg(ByVal Msg() As Byte) As Byte()
        Try
            ' Stays true while the slave is processing, and ProcModStat reports it.
            mProcModMsg = True
            ProcessModMsg = objModSlave.ProcessMessage(Msg)
            mProcModMsg = False
            mModMsgCount = mModMsgCount + 1
            ' The message count wraps to 0 after 30000, like the control pass count.
            If (mModMsgCount > 30000) Then mModMsgCount = 0
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString + " " + ex.StackTrace)
            ' Cleared on failure as well, so ProcModStat does not stay stuck at true.
            mProcModMsg = False
        End Try
    End Function

    Public Property ControlTimerInterval() As Integer
        Get
            Return mControlInterval
        End Get
        Set(ByVal value As Integer)
            ' The interval is changed under the control mutex so a running pass ends with the
            ' value it started with. The new interval also changes the seconds counted per tick.
            ' For example, 2000 ms adds 2. Controllers numbered 4 and up have no mutex and no
            ' timer. An inactive controller's timer stays stopped: SetActive(True) starts it
            ' with this interval.
            If mCtrlMutex IsNot Nothing Then mCtrlMutex.WaitOne()
            mControlInterval = value
            If objControlTmr IsNot Nothing And mbActive Then
                objControlTmr.Change(value, value)
            End If
            If mCtrlMutex IsNot Nothing Then mCtrlMutex.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' Reflects timer ticks, including paused ones, and wraps at 30000. A reader can watch it
    ''' advance to confirm the timer is firing.
    ''' </summary>
    Public ReadOnly Property ControlPassCount() As Long
        Get
            Return mControlPassCount
        End Get
    End Property
    Public ReadOnly Property ModMsgCount() As Long
        Get
            Return mModMsgCount
        End Get
    End Property
    Public ReadOnly Property AFSMsgCount() As Long
        Get
            Return mAFSMsgCount
        End Get
    End Property

    ''' <summary>
    ''' True only while ControlTimer is inside a pass.
    ''' </summary>
    Public ReadOnly Property ControlThreadStat() As Boolean
        Get
            Return mbControlFlag
        End Get
    End Property
    Public ReadOnly Property ProcModStat() As Boolean
        Get
            Return mProcModMsg
        End Get
    End Property
    Public ReadOnly Property ProcAFSStat() As Boolean
        Get
            Return mProcAFSMsg
        End Get
    End Property


End Class
