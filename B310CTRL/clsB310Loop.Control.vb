Partial Public Class clsB310Loop

    ''' <summary>
    ''' Frees the input channel the loop held, then claims channel Device of module ModNum. IT_NONE
    ''' only frees. Returns True when the channel was taken with the type asked for; a channel of
    ''' another type is handed back and the loop is left without an input.
    ''' </summary>
    Public Function AssignInputDev(ByVal ModNum As Integer, ByVal Device As Integer, ByVal InpType As InType) As Boolean
        Dim eType As InType
        Dim bTaken As Boolean = False

        Try
            mMutex.WaitOne()
            If moController.HdwModules(miInpModule) IsNot Nothing Then
                moController.HdwModules(miInpModule).FreeInputDevice(miInpDev)
            End If
            miInpModule = -1
            miInpDev = -1
            meInType = InType.IT_NONE

            If InpType = InType.IT_NONE Then
                bTaken = True
            ElseIf moController.HdwModules(ModNum) IsNot Nothing Then
                eType = moController.HdwModules(ModNum).AssignInputDevice(Device, miLpNumber, "Input")
                If eType = InpType Then
                    miInpModule = ModNum
                    miInpDev = Device
                    meInType = InpType
                    bTaken = True
                ElseIf eType <> InType.IT_NONE Then
                    moController.HdwModules(ModNum).FreeInputDevice(Device)
                End If
            End If
            mMutex.ReleaseMutex()
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
            mMutex.ReleaseMutex()
        End Try
        Return bTaken
    End Function

    ''' <summary>
    ''' Output A by the rules of AssignInputDev. The channel freed is driven to zero by its module.
    ''' </summary>
    Public Function AssignOutputDevA(ByVal ModNum As Integer, ByVal Device As Integer, ByVal OutputType As OutType) As Boolean
        Return AssignOutput(miOutAModule, miOutADev, meOutTypeA, ModNum, Device, OutputType, "OutputA")
    End Function

    ''' <summary>
    ''' Output B by the rules of AssignOutputDevA.
    ''' </summary>
    Public Function AssignOutputDevB(ByVal ModNum As Integer, ByVal Device As Integer, ByVal OutputType As OutType) As Boolean
        Return AssignOutput(miOutBModule, miOutBDev, meOutTypeB, ModNum, Device, OutputType, "OutputB")
    End Function

    ''' <summary>
    ''' Auxiliary output by the rules of AssignOutputDevA.
    ''' </summary>
    Public Function AssignAuxOutDev(ByVal ModNum As Integer, ByVal Device As Integer, ByVal OutputType As OutType) As Boolean
        Return AssignOutput(miAuxModule, miAuxOutDev, meAuxOutType, ModNum, Device, OutputType, "AuxOut")
    End Function

    ''' <summary>
    ''' Frees the output channel held in iModule / iDev, then claims channel Device of module
    ''' ModNum for the use sUse and records module, device and type in the same fields.
    ''' </summary>
    Private Function AssignOutput(ByRef iModule As Integer, ByRef iDev As Integer, ByRef eOutType As OutType, _
                                  ByVal ModNum As Integer, ByVal Device As Integer, ByVal OutputType As OutType, ByVal sUse As String) As Boolean
        Dim eType As OutType
        Dim bTaken As Boolean = False

        Try
            mMutex.WaitOne()
            If moController.HdwModules(iModule) IsNot Nothing Then
                moController.HdwModules(iModule).FreeOutputDevice(iDev)
            End If
            iModule = -1
            iDev = -1
            eOutType = OutType.OT_NONE

            If OutputType = OutType.OT_NONE Then
                bTaken = True
            ElseIf moController.HdwModules(ModNum) IsNot Nothing Then
                eType = moController.HdwModules(ModNum).AssignOutputDevice(Device, miLpNumber, sUse)
                If eType = OutputType Then
                    iModule = ModNum
                    iDev = Device
                    eOutType = OutputType
                    bTaken = True
                ElseIf eType <> OutType.OT_NONE Then
                    moController.HdwModules(ModNum).FreeOutputDevice(Device)
                End If
            End If
            mMutex.ReleaseMutex()
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
            mMutex.ReleaseMutex()
        End Try
        Return bTaken
    End Function

    ''' <summary>
    ''' Reads the raw count of the assigned input and scales it: (raw - InputOffset) * CalSpanGain
    ''' + ZeroStandard, analog loops also times OnModeScale, as SetSpan computes the gain. Without a
    ''' module input mfCurrVal keeps what OverrideCV wrote. The filter follows a step larger than
    ''' FilterBand at once and moves FilterGain of a smaller one.
    ''' </summary>
    Private Sub ScaleInput()
        Dim oModule As clsB310HdwModule
        Dim fRaw As Single

        Try
            oModule = moController.HdwModules(miInpModule)
            If oModule IsNot Nothing Then
                Select Case meInType
                    Case InType.IT_RTD
                        fRaw = oModule.RTDCount
                    Case InType.IT_TACH
                        fRaw = oModule.TachFreq
                    Case InType.IT_PH
                        fRaw = oModule.pHFreq
                    Case InType.IT_DO
                        fRaw = oModule.DOFreq
                    Case InType.IT_COND, InType.IT_DIGITAL
                        fRaw = oModule.DigitalIn(miInpDev)
                    Case InType.IT_ANALOG
                        fRaw = oModule.AnalogIn(miInpDev)
                    Case InType.IT_DTMFC
                        fRaw = oModule.DigTMFCIn
                End Select
                miRawInput = CInt(fRaw)
                mfCurrVal = (fRaw - miInputOffset) * mfCalGain
                If meLpType = LpType.LT_ANALOG Then mfCurrVal = mfCurrVal * mfOnMdScale
                mfCurrVal = mfCurrVal + mfCalZero
            End If

            If Math.Abs(mfCurrVal - mfFilterValue) > mfFilterBand Then
                mfFilterValue = mfCurrVal
            Else
                mfFilterValue = mfFilterValue + (mfCurrVal - mfFilterValue) * mfFilterGain
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets mfOutPcnt from the control mode: off 0, manual the setpoint, on the setpoint as a
    ''' percent of OnModeScale, mix from TMFCMix, auto a PID on the filtered value. Other modes
    ''' leave it. pH and DO loops hand it to the controller for the gas mix.
    ''' </summary>
    Private Sub Control()
        Dim fLoLim As Single
        Dim fProp As Single

        Try
            Select Case meContMode
                Case ContMode.CM_OFF
                    mfOutPcnt = 0
                Case ContMode.CM_MANUAL
                    mfOutPcnt = mfSetPt
                Case ContMode.CM_ON
                    mfOutPcnt = (mfSetPt / mfOnMdScale) * 100
                Case ContMode.CM_MIX
                    TMFCMix()
                Case ContMode.CM_AUTO
                    ' Center-off and two-channel actions take -100..100, the others 0..100.
                    If meOutAction >= Action.AC_CENTER_OFF Then fLoLim = -100 Else fLoLim = 0
                    mfSPErr = mfSetPt - mfFilterValue
                    If Math.Abs(mfSPErr) <= mfDeadBand Then mfSPErr = 0
                    mfNormErr = mfSPErr / mfNormConst
                    fProp = mfPGain * mfNormErr
                    ' The integral moves only while the proportional term is inside its band.
                    mbPBandFlag = Math.Abs(fProp) < 100
                    If mbPBandFlag Then
                        mfIntegral = mfIntegral + mfIGain * mfNormErr * moController.ControlTimerInterval / 1000
                    End If
                    If mfIntegral > 100 Then mfIntegral = 100
                    LimitIntegral(fLoLim)
                    ComputeDerivative()
                    mfOutPcnt = fProp + mfIntegral + mfDerivative
                    If mfOutPcnt > 100 Then mfOutPcnt = 100
                    If mfOutPcnt < fLoLim Then mfOutPcnt = fLoLim
            End Select

            If meLpType = LpType.LT_PH Then
                moController.SetpHOut(mfOutPcnt)
            ElseIf meLpType = LpType.LT_DO Then
                moController.SetDOOut(mfOutPcnt)
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes mfTransOutA, mfTransOutB and the aux output (mfOutPcnt by AuxOutAction) to their
    ''' devices by output type. Gas loops instead give the controller the duty of their gas (output
    ''' device 0 CO2, 1 N2, 2 O2, 3 air; overlay 7 CO2, 6 N2, 5 O2, 4 air), which ControlTimer
    ''' writes to module 3.
    ''' </summary>
    Private Sub SendOutputs()
        Dim aiModule() As Integer = {miOutAModule, miOutBModule, miAuxModule}
        Dim aiDevice() As Integer = {miOutADev, miOutBDev, miAuxOutDev}
        Dim aeType() As OutType = {meOutTypeA, meOutTypeB, meAuxOutType}
        Dim afPcnt() As Single = {mfTransOutA, mfTransOutB, mfOutPcnt}
        Dim oModule As clsB310HdwModule
        Dim iDuty As Integer
        Dim i As Integer

        Try
            If meLpType = LpType.LT_GAS Then
                iDuty = CInt(mfTransOutA * moController.GasMixPeriod * 0.01)
                Select Case miOutADev
                    Case CarbonDioxide
                        moController.SetCO2Duty(iDuty)
                        moController.SetCO2Out(mfTransOutA)
                    Case Nitrogen
                        moController.SetN2Duty(iDuty)
                        moController.SetN2Out(mfTransOutA)
                    Case Oxygen
                        moController.SetO2Duty(iDuty)
                        moController.SetO2Out(mfTransOutA)
                    Case Air
                        moController.SetAirDuty(iDuty)
                        moController.SetAirOut(mfTransOutA)
                End Select
                Exit Sub
            ElseIf meLpType = LpType.LT_GASOVLY Then
                iDuty = CInt(mfTransOutA * moController.GasOvlyMixPeriod * 0.01)
                Select Case miOutADev
                    Case 4
                        moController.SetAirOvlyDuty(iDuty)
                    Case 5
                        moController.SetO2OvlyDuty(iDuty)
                    Case 6
                        moController.SetN2OvlyDuty(iDuty)
                    Case 7
                        moController.SetCO2OvlyDuty(iDuty)
                End Select
                Exit Sub
            End If

            Select Case meAuxAction
                Case Action.AC_REVERSE
                    afPcnt(2) = 100 - mfOutPcnt
                Case Action.AC_CENTER_OFF
                    afPcnt(2) = (mfOutPcnt + 100) * 0.5
            End Select

            For i = 0 To 2
                oModule = moController.HdwModules(aiModule(i))
                If oModule IsNot Nothing Then
                    Select Case aeType(i)
                        Case OutType.OT_SPWM
                            oModule.SetSPWM(aiDevice(i), miPWMPeriod, CInt(afPcnt(i) * miPWMPeriod * 0.01))
                        Case OutType.OT_FPWM
                            oModule.SetFPWM(aiDevice(i), CInt(afPcnt(i) * 10.23))
                        Case OutType.OT_ANALOG_V
                            oModule.SetAnalogOut(aiDevice(i), CInt(afPcnt(i) * 40.95))
                        Case OutType.OT_ANALOG_I
                            ' 0-20 mA spans the full 0..4095; 4-20 mA starts at 4/20 of it.
                            If mbmAmp020 Then
                                oModule.SetAnalogOut(aiDevice(i), CInt(afPcnt(i) * 40.95))
                            Else
                                oModule.SetAnalogOut(aiDevice(i), CInt(819 + afPcnt(i) * 32.76))
                            End If
                        Case OutType.OT_DTMFC
                            ' The TMFC takes the flow in units, OnModeScale being full scale.
                            oModule.SetDigTMFCOut(afPcnt(i) * mfOnMdScale * 0.01)
                    End Select
                End If
            Next i
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

End Class
