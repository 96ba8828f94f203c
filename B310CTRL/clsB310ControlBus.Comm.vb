Option Explicit On

''' <summary>
''' The communication part of the control bus: opening the port, the info, input and output polls
''' that CommThread runs each tick, and the unit renumbering.
''' </summary>
Partial Public Class clsB310ControlBus

    ''' <summary>
    ''' Asks CommThread to renumber the hardware of unit OldNum (0 to 3, or 8 for new hardware) to
    ''' NewNum on its next tick.
    ''' </summary>
    Public Sub ChangeUnitID(ByVal OldNum As Integer, ByVal NewNum As Integer)
        miOldNum = OldNum
        miNewNum = NewNum
        mbReConfig = True
    End Sub

    ''' <summary>
    ''' Opens the port at the bus settings, retrying a failed open, and starts the bus timer on
    ''' CommThread with an info scan on the first tick. The timer starts only on an open port.
    ''' </summary>
    Private Sub OpenComm()
        Try
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - OpenComm")
            End If
            objRS232.SoftRTS = mbSoftRTS
            miCommOpenRetries = 0
            objRS232.Open(miCommPort, miBaudRate, 8, clsRS232.DataParity.PARITY_NONE, clsRS232.DataStopBit.STOPBIT_1, 256)
            While Not objRS232.IsOpen And miCommOpenRetries < 3
                miCommOpenRetries += 1
                System.Threading.Thread.Sleep(500)
                objRS232.Open()
            End While
            If objRS232.IsOpen Then
                objRS232.Timeout = 40
                ' The hardware is looked for on the first tick, not after 60 ticks.
                mbScanFlag = True
                objCtrlBusTmr = New Threading.Timer(AddressOf CommThread, moStateObj, miCtrlBusRefreshTime, miCtrlBusRefreshTime)
            ElseIf Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - Unable to open Com" & miCommPort)
            End If
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The bus address of TMFC slot ModIndex (8 to 11), by the rule of DoTMFCFunction's &amp;H20
    ''' branch, or -1 where a unit has none (unit 3).
    ''' </summary>
    Private Function TMFCAddress(ByVal ModIndex As Integer, ByVal ControlNum As Integer) As Integer
        If ControlNum >= 0 And ControlNum < 3 Then
            Return ModIndex - 8 + (ControlNum + 1) * 4
        ElseIf ControlNum = 8 Then
            Return ModIndex - 8
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Sends FunctionNum to one module: slots 0 to 7 through DoModbusFunction, the TMFC slots 8
    ''' to 11 through DoTMFCFunction.
    ''' </summary>
    Private Sub DoModuleFunction(ByVal FunctionNum As Integer, ByVal ControlNum As Integer, ByVal ModIndex As Integer, ByVal objHdw As B310CTRL.clsB310HdwModule)
        If ModIndex < 8 Then
            DoModbusFunction(FunctionNum, ControlNum, objHdw)
        ElseIf FunctionNum = &H20 Then
            DoTMFCFunction(FunctionNum, ModIndex, ControlNum, objHdw)
        ElseIf TMFCAddress(ModIndex, ControlNum) >= 0 Then
            DoTMFCFunction(FunctionNum, TMFCAddress(ModIndex, ControlNum), ControlNum, objHdw)
        End If
    End Sub

    ''' <summary>
    ''' Asks every module slot of the four controllers and of the new-hardware slot 8 for its info.
    ''' An answer makes a module active; a silent one goes inactive through ModbusError.
    ''' </summary>
    Private Sub GetModInfo()
        Dim loCtrl As clsB310Controller
        Try
            For liCtrl As Integer = 0 To 4
                If liCtrl < 4 Then
                    loCtrl = objControllers(liCtrl)
                Else
                    loCtrl = objNewHardware
                End If
                For liMod As Integer = 0 To 11
                    DoModuleFunction(0, loCtrl.ControllerNumber, liMod, loCtrl(liMod))
                Next
            Next
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the inputs of the active modules that have inputs on the four controllers.
    ''' </summary>
    Private Sub GetInputs()
        PollModules(1)
    End Sub

    ''' <summary>
    ''' Writes the outputs of the active modules that have outputs on the four controllers.
    ''' </summary>
    Private Sub SetOutputs()
        PollModules(2)
    End Sub

    ''' <summary>
    ''' Sends function 1 (inputs) or 2 (outputs) to each active module of the four controllers
    ''' that has inputs or outputs to match.
    ''' </summary>
    Private Sub PollModules(ByVal FunctionNum As Integer)
        Dim loHdw As clsB310HdwModule
        Try
            For liCtrl As Integer = 0 To 3
                For liMod As Integer = 0 To 11
                    loHdw = objControllers(liCtrl)(liMod)
                    If loHdw.Active And ((FunctionNum = 1 And loHdw.HasInputs) Or (FunctionNum = 2 And loHdw.HasOutputs)) Then
                        DoModuleFunction(FunctionNum, liCtrl, liMod, loHdw)
                    End If
                Next
            Next
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers the active modules of unit miOldNum to unit miNewNum (function &amp;H20), then
    ''' asks for an info scan so the hardware is found at its new number.
    ''' </summary>
    Private Sub SetUnitID()
        Dim loCtrl As clsB310Controller
        Try
            If miOldNum = 8 Then
                loCtrl = objNewHardware
            Else
                loCtrl = Controllers(miOldNum)
            End If
            If loCtrl Is Nothing Then Exit Sub
            For liMod As Integer = 0 To 11
                If loCtrl(liMod).Active Then
                    DoModuleFunction(&H20, miOldNum, liMod, loCtrl(liMod))
                End If
            Next
            mbScanFlag = True
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

End Class
