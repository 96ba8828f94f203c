' Holds the settings and state of one numbered control loop (0 to 31) and runs one control cycle
' for it: setpoint, input scaling, control, output translation and sending. Most setters clamp
' their value and take mMutex. RunControl holds that mutex for the whole cycle, so settings
' changed from another thread apply only between cycles. Some setters forward values to the owning
' clsB310Controller, and CalcSetpoint, TMFCMix and GetMixLoopGas read other loops through
' moController.Loops. Calibration runs in two steps: SetZero records the zero offset, then SetSpan
' computes the gain from that offset.
Partial Public Class clsB310Loop
    Implements IDisposable

    ''' <summary>
    ''' LT_NONE (-1) is the type the constructor assigns. AgitBoostStart, AgitBoostInc, Sensitivity
    ''' and ReleaseInputDevice branch on the type at the moment they run, so the type should be set
    ''' before those values.
    ''' </summary>
    Public Enum LpType
        LT_NONE = -1
        LT_TEMP = 0
        LT_AGIT = 1
        LT_FS_PUMP = 2 ' regulated pump with integral sample pump
        LT_PH = 3
        LT_DO = 4
        LT_GAS = 5
        LT_ANALOG = 6
        LT_SERIAL = 7
        LT_LEVEL = 8
        LT_FOAM = 9
        LT_VSPUMP = 10
        LT_AUXANALOG = 11
        LT_AUXOUT = 12
        LT_GASOVLY = 13 ' overlay gas
        LT_REDOX = 14 ' redox potential
        LT_SSPH = 15 ' STS-Pulse Height code in Square Nbr
        LT_SSDO = 16 ' STS-Pulse Height code in Square Nbr
        LT_GSESCALE = 17 ' GSE Scale Control
        LT_PRESSURE = 18 ' Raman Process input
    End Enum

    ''' <summary>
    ''' OT_NONE is the type the Release methods pass when they unassign an output.
    ''' </summary>
    Public Enum OutType
        OT_NONE = 0
        OT_FPWM = 1
        OT_SPWM = 2
        OT_ANALOG_V = 3
        OT_ANALOG_I = 4
        OT_ACPHASE = 5
        OT_SERIAL = 6
        OT_DTMFC = 7
    End Enum

    ''' <summary>
    ''' Selects how TranslateOutputs maps mfOutPcnt onto mfTransOutA and mfTransOutB. The center-off
    ''' and two-channel actions treat mfOutPcnt as a signed value.
    ''' </summary>
    Public Enum Action
        AC_DIRECT = 0
        AC_DIRECT_W_EN = 1
        AC_REVERSE = 2
        AC_CENTER_OFF = 3
        AC_2CH_DIRECT = 4
        AC_2CH_COMP = 5
        AC_2CH_OVERLP = 6
    End Enum

    ''' <summary>
    ''' ReleaseInputDevice resets the input to IT_NONE, and SetSpan leaves the gain unchanged for
    ''' IT_DTMFC.
    ''' </summary>
    Public Enum InType
        IT_NONE = 0
        IT_RTD = 1
        IT_TACH = 2
        IT_COND = 3
        IT_PH = 4
        IT_DO = 5
        IT_DIGITAL = 6
        IT_ANALOG = 7
        IT_SERIAL = 8
        IT_SSPH = 9
        IT_SSDO = 10
        IT_GSESCALE = 11
        IT_DTMFC = 12
    End Enum

    ''' <summary>
    ''' Several names share a value (3, 4 and 5 each appear twice), so a comparison cannot tell
    ''' those pairs apart, and ToString returns only one name for each shared value.
    ''' </summary>
    Public Enum ContMode
        CM_OFF = 0
        CM_AUTO = 1
        CM_MANUAL = 2
        CM_FOAM = 3
        CM_LVL1_WET = 3
        CM_WET_ON = 4
        CM_LVL2_WET = 4
        CM_WET_OFF = 5
        CM_LVL3_DRY = 5
        CM_O2_ENRH = 6
        CM_4GAS = 7
        CM_SPARGE = 8
        CM_NOA = 9
        CM_COA = 10
        CM_ON = 11
        CM_LVL2_DRY = 12
        CM_LVL3_WET = 13
        CM_NH3OA = 14
        CM_MIX = 15
        CM_O2N2 = 16
        CM_NOASPG = 17 'nitrite over ambient sparge gas mode
        CM_COASPG = 18 'carbon dioxide over ambient sparge gas mode
        CM_VOLADD = 19 'volume add mode
        CM_VOLHRV = 20 'volume harvest mode
    End Enum

    ''' <summary>
    ''' Gas codes returned by GetMixLoopGas and matched in TMFCMix; OutputMult also compares
    ''' miOutADev with CarbonDioxide.
    ''' </summary>
    Private Const CarbonDioxide As Integer = 0
    Private Const Nitrogen As Integer = 1
    Private Const Oxygen As Integer = 2
    Private Const Air As Integer = 3

    Private mbActive As Boolean 'Loop is active
    Private mbPrimary As Boolean 'platinum RTD
    Private mbEnableCal As Boolean 'Calibrations enabled for loop
    Private msName As String 'Loop name
    Private msUnits As String 'Units of measure appended to output
    Private meContMode As ContMode 'Loop control mode
    Private miLpNumber As Integer 'Loop nbr 0 - 31
    Private meLpType As LpType 'Loop type
    Private mfCurrVal As Single 'Current value (in units)
    Private mfSetPt As Single 'Set point
    Private mfOutPcnt As Single 'Output %
    Private mfIntegral As Single 'integral
    Private mfSPErr As Single 'Loop setpoint error (in units)
    Private mfNormErr As Single 'Loop setpoint error normalized
    Private mfDerivative As Single 'Derivative
    Private mbPBandFlag As Boolean 'Setpoint chg in proportional band
    Private mfSPHiLim As Single 'Setpoint high absolute limit
    Private mfSPLoLim As Single 'Setpoint low absolute limit
    Private mfPGain As Single 'Proportional gain (%/100%/loop)
    Private mfIGain As Single 'Integral gain (%/100% seconds)
    Private mfDGain As Single 'Derivative gain (%/100% seconds)
    Private mfDeadBand As Single 'Deadband (units)
    Private mfNormConst As Single 'Normalizing constant (units)
    Private mfOutputMult As Single 'gain multiplier
    Private mfOnMdScale As Single 'full scale in units
    Private mfTransOutA As Single '0 - 100% output A
    Private mfTransOutB As Single '0 - 100% output B
    Private mfAgitBoostStart As Single 'for 2 channel overlap
    Private mfAgitBoostInc As Single 'for 2 channel overlap
    Private miPWMPeriod As Integer 'Mix period - Gas Mix or Gas Overlay mix
    Private meOutAction As Action 'Output message
    Private meInType As InType 'Analog input or RTD
    Private meOutTypeA As OutType 'Output control on frequency PWM
    Private meOutTypeB As OutType 'Output control on RPM
    Private meAuxAction As Action 'Auxiliary output action
    Private meAuxOutType As OutType 'Auxiliary output: 0-10VDC
    Private miInpModule As Integer 'Slot nbr: I/O board. Also channel number for oxygen probe
    Private miOutAModule As Integer 'Slot nbr: output action A. The raman model has 'model name' within its definiont stored here, use miOutADev
    Private miOutBModule As Integer 'Slot nbr: output action B
    Private miAuxModule As Integer 'Slot nbr: auxiliary output action
    Private miInpDev As Integer 'Channel nbr: I/O board
    Private miOutADev As Integer 'Channel nbr: out devA
    Private miOutBDev As Integer 'Channel nbr: out devB
    Private miAuxOutDev As Integer 'Channel nbr: auxiliary out dev
    ''' <summary>
    ''' The constructor sets this to -1. CalcSetpoint cascades only when the value is 0 to 31 and
    ''' mbCascEnable is set.
    ''' </summary>
    Private miCascadeFrom As Integer 'Loop nbr to cascade from
    Private mfCascOffset As Single 'Cascade from: Offset %
    Private mfCascGain As Single 'Cascade from: Gain multiplier
    Private mfCascLoLim As Single 'Cascade from low absolute limit (units)
    Private mfCascHiLim As Single 'Cascade from high absolute limit (units)
    Private mbCascLinear As Boolean 'Linear interpolation
    Private mfCascLinearity As Single 'Linearity Range: 50 - 150%
    Private mbmAmp020 As Boolean 'mAmp0To20 flag
    Private miInputOffset As Integer 'Zero standard offset (bits)
    Private mfCalZero As Single 'Zero standard (units)
    Private mfCalGain As Single 'Gain multiplier
    Private miRawInput As Integer 'Raw input in bits
    Private mfSensitivity As Single '0 - 100% of full scale
    ''' <summary>
    ''' miYIndex, mfYSum, mfXYSum and mfYData form a ring buffer of ten samples that
    ''' ComputeDerivative updates in place. The sums are running totals, so they are valid only if
    ''' the array changes through ComputeDerivative alone.
    ''' </summary>
    Private miYIndex As Integer 'Index to past error array
    Private miDerCnt As Integer 'Discretize derivative calculation
    Private mfYSum As Double 'Sum of past 10 error values
    Private mfXYSum As Double 'Weighted sum of past 10 error values
    Private mfYData(9) As Double 'Array of past 10 error values
    Private moController As clsB310Controller
    ''' <summary>
    ''' Lock for the loop's control state. A System.Threading.Mutex can be re-entered by the thread
    ''' that owns it. Because of that, a getter that locks, such as OutPercent, does not block when
    ''' RunControl's own thread calls it, including on a loop that cascades from itself.
    ''' </summary>
    Private mMutex As System.Threading.Mutex
    Private mdDispHiLim As Double
    Private mdDispLoLim As Double
    Private miDecPlaces As Integer
    Private mbCascEnable As Boolean
    Private miDispNum As Integer
    Private miPumpAss As Integer
    Private mdPumpFlow As Double
    Private mdPumpTot As Double
    Private miTrendColor As Integer
    Private mdTrendLoLim As Double
    Private mdTrendHiLim As Double
    Private mdABSLoLim As Double
    Private mdABSHiLim As Double
    Private mbABSEnable As Boolean
    Private mbABSAudible As Boolean
    Private mdDEVLoLim As Double
    Private mdDEVHiLim As Double
    Private mbDEVEnable As Boolean
    Private mbDEVAudible As Boolean
    Private mbPrime As Boolean

    ' filter parameters
    Private mPumpMode As Integer 'pump mode: 0=UNREGULATED, 1=REGULATED, 2=VOLUMETRIC, 3=REGULATED PERISTALTIC

    Private mfFilterBand, mfFilterGain, mfFilterValue As Single
    Private msSerConfigFile As String 'serial probe config file name

    'PAT
    Private miSupvShutDn As Integer

    Public Property Active() As Boolean
        Get
            Return mbActive
        End Get
        Set(ByVal Value As Boolean)
            mbActive = Value
        End Set
    End Property

    Public Property Primary() As Boolean
        Get
            Return mbPrimary
        End Get
        Set(ByVal Value As Boolean)
            mbPrimary = Value
        End Set
    End Property

    Public Property EnableCalibration() As Boolean
        Get
            Return mbEnableCal
        End Get
        Set(ByVal Value As Boolean)
            mbEnableCal = Value
        End Set
    End Property

    Public Property CascadeEnable() As Boolean
        Get
            Return mbCascEnable
        End Get
        Set(ByVal Value As Boolean)
            mbCascEnable = Value
        End Set
    End Property

    Public Property ABSEnable() As Boolean
        Get
            Return mbABSEnable
        End Get
        Set(ByVal Value As Boolean)
            mbABSEnable = Value
        End Set
    End Property

    Public Property ABSAudible() As Boolean
        Get
            Return mbABSAudible
        End Get
        Set(ByVal Value As Boolean)
            mbABSAudible = Value
        End Set
    End Property

    Public Property DEVEnable() As Boolean
        Get
            Return mbDEVEnable
        End Get
        Set(ByVal Value As Boolean)
            mbDEVEnable = Value
        End Set
    End Property

    Public Property DEVAudible() As Boolean
        Get
            Return mbDEVAudible
        End Get
        Set(ByVal Value As Boolean)
            mbDEVAudible = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed by the constructor; GetMixLoopGas and TMFCMix treat it as an index into
    ''' moController.Loops.
    ''' </summary>
    Public ReadOnly Property LpNumber() As Integer
        Get
            Return miLpNumber
        End Get
    End Property

    ''' <summary>
    ''' Chooses between the straight-line mapping and the power-curve mapping in CalcSetpoint.
    ''' </summary>
    Public Property CascLinear() As Boolean
        Get
            Return mbCascLinear
        End Get
        Set(ByVal Value As Boolean)
            mMutex.WaitOne()
            mbCascLinear = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property LpName() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Property Units() As String
        Get
            Return msUnits
        End Get
        Set(ByVal Value As String)
            msUnits = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing the type does not re-clamp values that type-dependent setters stored earlier, such
    ''' as AgitBoostStart or Sensitivity.
    ''' </summary>
    Public Property LoopType() As LpType
        Get
            Return meLpType
        End Get
        Set(ByVal Value As LpType)
            mMutex.WaitOne()
            meLpType = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property ControlMode() As ContMode
        Get
            Return meContMode
        End Get
        Set(ByVal Value As ContMode)
            mMutex.WaitOne()
            ' The new mode is stored before the device lookup, so the side effect below sees the
            ' updated meContMode.
            meContMode = Value

            'Drain offline is a special control mode for peristaltic pump.
            'If local UI drain mode is used, then UI is responsible for toggling this mode between 0 and 1
            'otherwise, sequence state CL_DRAIN should already changed this mode.
            'Set the pump (P-5A) maint mode accordingly
            If meLpType = LpType.LT_TEMP And moController.UnitType = 2 Then
                ' The device is looked up by name on every mode change. If there is no sequence
                ' controller or no such device, only the mode is stored.
                If moController.SeqCtrlr IsNot Nothing Then
                    With moController.SeqCtrlr
                        Dim obj As Object
                        obj = .GetOutDEvByName("P-5A")
                        If Not obj Is Nothing Then
                            ' obj is late bound, so MaintMode is resolved at run time. CM_OFF puts
                            ' the device in maintenance mode 1, and any other mode sets it back to
                            ' 0.
                            If (meContMode = B310CTRL.clsB310Loop.ContMode.CM_OFF) Then
                                obj.MaintMode = 1
                            Else
                                obj.Maintmode = 0
                            End If
                        End If
                    End With
                End If
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property SupvShutDown() As Integer
        Get
            SupvShutDown = miSupvShutDn
        End Get
        Set(ByVal value As Integer)
            miSupvShutDn = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the filtered value mfFilterValue, not the mfCurrVal that OverrideCV writes.
    ''' </summary>
    Public ReadOnly Property CurrValue() As Single
        Get
            Dim fVal As Single

            ' Read under the mutex so a caller never sees a value written partway through a
            ' RunControl cycle.
            mMutex.WaitOne()
            fVal = mfFilterValue
            mMutex.ReleaseMutex()
            Return fVal
        End Get
    End Property

    Public Property SetPoint() As Single
        Get
            Dim fSetPoint As Single

            mMutex.WaitOne()
            fSetPoint = mfSetPt
            mMutex.ReleaseMutex()

            Return fSetPoint
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' Zero is stored as is even when it lies outside the limits, and CalcSetpoint also
            ' leaves 0 unclamped. For example, with limits 20 to 40: 50 becomes 40, 10 becomes 20,
            ' and 0 stays 0.
            If Value = 0 Then
                mfSetPt = 0
            ElseIf Value > mfSPHiLim Then
                mfSetPt = mfSPHiLim
            ElseIf Value < mfSPLoLim Then
                mfSetPt = mfSPLoLim
            Else : mfSetPt = Value : End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public ReadOnly Property OutPercent() As Single
        Get
            Dim Outp As Single

            mMutex.WaitOne()
            Outp = mfOutPcnt
            mMutex.ReleaseMutex()

            Return Outp
        End Get
    End Property

    ''' <summary>
    ''' Changing a limit does not re-clamp the stored setpoint. The new limit takes effect at the
    ''' next CalcSetpoint, unless the setpoint is 0.
    ''' </summary>
    Public Property SPHighLimit() As Single
        Get
            Return mfSPHiLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfSPHiLim = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property SPLowLimit() As Single
        Get
            Return mfSPLoLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfSPLoLim = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property PGain() As Single
        Get
            Return mfPGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfPGain = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property IGain() As Single
        Get
            Return mfIGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfIGain = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; LimitIntegral is the only member shown that writes mfIntegral.
    ''' </summary>
    Public ReadOnly Property Integral() As Single
        Get
            Dim val As Single

            mMutex.WaitOne()
            val = mfIntegral
            mMutex.ReleaseMutex()
            Return val
        End Get
    End Property

    Public Property DGain() As Single
        Get
            Return mfDGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfDGain = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property DeadBand() As Single
        Get
            Return mfDeadBand
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfDeadBand = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property NormConst() As Single
        Get
            Return mfNormConst
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' Keeps the constant strictly positive: 0 or a negative value becomes 0.000001.
            If Value < 0.000001 Then
                mfNormConst = 0.000001
            Else : mfNormConst = Value : End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property FilterBand() As Single
        Get
            Return mfFilterBand
        End Get
        Set(ByVal value As Single)
            mMutex.WaitOne()
            mfFilterBand = value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property FilterGain() As Single
        Get
            Return mfFilterGain
        End Get
        Set(ByVal value As Single)
            mMutex.WaitOne()
            mfFilterGain = value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property OutputMult() As Single
        Get
            Return mfOutputMult
        End Get
        Set(ByVal Value As Single)
            Dim GasMixMode As Integer
            Dim iNumTMFCs As Integer

            mMutex.WaitOne()
            ' Clamped to 0 to 100 because TranslateOutputs uses it as a percentage. A multiplier
            ' of 50 turns an 80% output into 40%.
            If Value > 100 Then
                mfOutputMult = 100
            ElseIf Value < 0 Then
                mfOutputMult = 0
            Else : mfOutputMult = Value
            End If
            ' The mix mode and TMFC count are read fresh on each set, so which controller value
            ' gets updated depends on the controller's state at that moment.
            GasMixMode = moController.GasMixMode
            iNumTMFCs = moController.GetNumTMFCs

            ' And binds tighter than Or, so each line is a complete alternative. Any one match
            ' sends the multiplier to SetCO2Mult: a gas loop whose output A channel is the CO2
            ' code, or an analog loop on input 7 (mix mode 5, or mix mode 1 with 4 TMFCs), or an
            ' analog loop on input 6 (mix mode 1 with 3 TMFCs).
            If (meLpType = LpType.LT_GAS And miOutADev = CarbonDioxide) Or _
                (((meLpType = LpType.LT_ANALOG) And GasMixMode = 5) And (miInpDev = 7)) Or _
                (((meLpType = LpType.LT_ANALOG) And GasMixMode = 1) And (iNumTMFCs = 4) And (miInpDev = 7)) Or _
                (((meLpType = LpType.LT_ANALOG) And GasMixMode = 1) And (iNumTMFCs = 3) And (miInpDev = 6)) Then

                moController.SetCO2Mult(mfOutputMult)

            ElseIf meLpType = LpType.LT_GASOVLY And miOutADev = 7 Then
                moController.SetOvlCO2Max(mfOutputMult)
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property OnModeScale() As Single
        Get
            Return mfOnMdScale
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' Values at or below 0.001 become 1.0, so SetSpan and TMFCMix, which divide by this
            ' scale, never divide by zero or by a tiny number.
            If Value <= 0.001 Then
                mfOnMdScale = 1.0
            Else
                mfOnMdScale = Value
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property AgitBoostStart() As Single
        Get
            Return mfAgitBoostStart
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' SSPH and SSDO loops store the value unclamped. Other loop types clamp it to 0 to 40,
            ' so 55 becomes 40.
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO Then
                mfAgitBoostStart = Value
            Else
                If Value > 40 Then
                    mfAgitBoostStart = 40
                ElseIf Value < 0 Then
                    mfAgitBoostStart = 0
                Else : mfAgitBoostStart = Value : End If
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property AgitBoostInc() As Single
        Get
            Return mfAgitBoostInc
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' SSPH and SSDO store the value as given; other types clamp it to 0 to 5.
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO Then
                mfAgitBoostInc = Value
            Else
                If Value > 5 Then
                    mfAgitBoostInc = 5
                ElseIf Value < 0 Then
                    mfAgitBoostInc = 0
                Else : mfAgitBoostInc = Value : End If
            End If

            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property mAmp0To20() As Boolean
        Get
            Return mbmAmp020
        End Get
        Set(ByVal Value As Boolean)
            mMutex.WaitOne()
            mbmAmp020 = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property PWMPeriod() As Integer
        Get
            Return miPWMPeriod
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miPWMPeriod = Value
            ' Gas and overlay loops also copy the period into the controller's matching mix
            ' period. Other types keep it only locally.
            If meLpType = LpType.LT_GAS Then
                moController.GasMixPeriod = Value
            ElseIf meLpType = LpType.LT_GASOVLY Then
                moController.GasOvlyMixPeriod = Value
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public ReadOnly Property InputType() As InType
        Get
            Return meInType
        End Get
    End Property

    Public ReadOnly Property OutputTypeA() As OutType
        Get
            Return meOutTypeA
        End Get
    End Property

    Public ReadOnly Property OutputTypeB() As OutType
        Get
            Return meOutTypeB
        End Get
    End Property

    Public ReadOnly Property AuxOutType() As OutType
        Get
            Return meAuxOutType
        End Get
    End Property

    Public ReadOnly Property InputModule() As Integer
        Get
            Return miInpModule
        End Get
    End Property

    Public ReadOnly Property OutputModuleA() As Integer
        Get
            Return miOutAModule
        End Get
    End Property

    Public ReadOnly Property OutputModuleB() As Integer
        Get
            Return miOutBModule
        End Get
    End Property

    Public ReadOnly Property AuxOutputModule() As Integer
        Get
            Return miAuxModule
        End Get
    End Property

    Public ReadOnly Property InputDevice() As Integer
        Get
            Return miInpDev
        End Get
    End Property

    Public ReadOnly Property OutputADevice() As Integer
        Get
            Return miOutADev
        End Get
    End Property

    Public ReadOnly Property OutputBDevice() As Integer
        Get
            Return miOutBDev
        End Get
    End Property

    Public ReadOnly Property AuxOutputDevice() As Integer
        Get
            Return miAuxOutDev
        End Get
    End Property

    Public Property OutputAction() As Action
        Get
            Return meOutAction
        End Get
        Set(ByVal Value As Action)
            mMutex.WaitOne()
            meOutAction = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property AuxOutAction() As Action
        Get
            Return meAuxAction
        End Get
        Set(ByVal Value As Action)
            mMutex.WaitOne()
            meAuxAction = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeFrom() As Integer
        Get
            Return miCascadeFrom
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miCascadeFrom = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeOffset() As Single
        Get
            Return mfCascOffset
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascOffset = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeGain() As Single
        Get
            Return mfCascGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascGain = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeLoLim() As Single
        Get
            Return mfCascLoLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascLoLim = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeHiLim() As Single
        Get
            Return mfCascHiLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascHiLim = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CascadeLinearity() As Single
        Get
            Return mfCascLinearity
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascLinearity = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property InputOffset() As Integer
        Get
            Return miInputOffset
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miInputOffset = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property DecimalPlaces() As Integer
        Get
            Return miDecPlaces
        End Get
        Set(ByVal Value As Integer)
            miDecPlaces = Value
        End Set
    End Property

    Public Property DisplayNumber() As Integer
        Get
            Return miDispNum
        End Get
        Set(ByVal Value As Integer)
            miDispNum = Value
        End Set
    End Property

    Public Property TrendColor() As Integer
        Get
            Return miTrendColor
        End Get
        Set(ByVal Value As Integer)
            miTrendColor = Value
        End Set
    End Property

    Public Property PumpAssign() As Integer
        Get
            Return miPumpAss
        End Get
        Set(ByVal Value As Integer)
            miPumpAss = Value
        End Set
    End Property

    Public Property PumpMode() As Integer
        Get
            Return mPumpMode
        End Get
        Set(ByVal Value As Integer)
            mPumpMode = Value
        End Set
    End Property

    Public Property Prime() As Boolean
        Get
            Return mbPrime
        End Get
        Set(ByVal Value As Boolean)
            mbPrime = Value
        End Set
    End Property

    ''' <summary>
    ''' SetZero also overwrites this value. It is the zero term that SetSpan subtracts from the
    ''' span.
    ''' </summary>
    Public Property ZeroStandard() As Single
        Get
            Return mfCalZero
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCalZero = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property CalSpanGain() As Single
        Get
            Return mfCalGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCalGain = Value
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Property DisplayHighLimit() As Double
        Get
            Return mdDispHiLim
        End Get
        Set(ByVal Value As Double)
            mdDispHiLim = Value
        End Set
    End Property

    Public Property DisplayLowLimit() As Double
        Get
            Return mdDispLoLim
        End Get
        Set(ByVal Value As Double)
            mdDispLoLim = Value
        End Set
    End Property

    Public Property TrendHighLimit() As Double
        Get
            Return mdTrendHiLim
        End Get
        Set(ByVal Value As Double)
            mdTrendHiLim = Value
        End Set
    End Property

    Public Property TrendLowLimit() As Double
        Get
            Return mdTrendLoLim
        End Get
        Set(ByVal Value As Double)
            mdTrendLoLim = Value
        End Set
    End Property

    Public Property ABSHighLimit() As Double
        Get
            Return mdABSHiLim
        End Get
        Set(ByVal Value As Double)
            mdABSHiLim = Value
        End Set
    End Property

    Public Property ABSLowLimit() As Double
        Get
            Return mdABSLoLim
        End Get
        Set(ByVal Value As Double)
            mdABSLoLim = Value
        End Set
    End Property

    Public Property DEVHighLimit() As Double
        Get
            Return mdDEVHiLim
        End Get
        Set(ByVal Value As Double)
            mdDEVHiLim = Value
        End Set
    End Property

    Public Property DEVLowLimit() As Double
        Get
            Return mdDEVLoLim
        End Get
        Set(ByVal Value As Double)
            mdDEVLoLim = Value
        End Set
    End Property

    Public Property PumpCalFlowRate() As Double
        Get
            Return mdPumpFlow
        End Get
        Set(ByVal Value As Double)
            mdPumpFlow = Value
        End Set
    End Property

    Public Property PumpTotalFlowRate() As Double
        Get
            Return mdPumpTot
        End Get
        Set(ByVal Value As Double)
            mdPumpTot = Value
        End Set
    End Property

    ''' <summary>
    ''' Locked read so the caller gets a count from a single moment.
    ''' </summary>
    Public ReadOnly Property RawInput() As Integer
        Get
            Dim RawIn As Integer

            mMutex.WaitOne()
            RawIn = miRawInput
            mMutex.ReleaseMutex()
            Return RawIn
        End Get
    End Property

    Public Property Sensitivity() As Single
        Get
            Return mfSensitivity
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            ' SSPH and SSDO are exempt; other types clamp to 0 to 100, so -5 becomes 0.
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO Then
                mfSensitivity = Value
            Else
                If Value > 100 Then
                    mfSensitivity = 100
                ElseIf Value < 0 Then
                    mfSensitivity = 0
                Else : mfSensitivity = Value : End If
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    Public Sub SetZero(ByVal ZeroStd As Single)

        Try
        ' Calibration is ignored unless EnableCalibration is set, and no lock is taken in that
        ' case.
        If mbEnableCal Then
            mMutex.WaitOne()
            If meLpType = LpType.LT_SSPH Then
                ' SSPH shifts the existing zero by the gap between the wanted reading and
                ' mfCurrVal. For example, zero 0.1, standard 7.0 and current 6.8 give a new zero
                ' of 0.3.
                mfCalZero = mfCalZero + ZeroStd - mfCurrVal
            Else
                mfCalZero = ZeroStd
                ' Other types record the standard together with the raw count seen now. SetSpan
                ' measures later counts from this offset, so SetZero must be called before
                ' SetSpan.
                miInputOffset = miRawInput
            End If
            mMutex.ReleaseMutex()
        End If
            Catch ex As Exception
                If ActivityLog.Logger IsNot Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
                End If
                mMutex.ReleaseMutex()
            End Try
    End Sub

    Public Sub SetSpan(ByVal Span As Single)

        Try
            If mbEnableCal Then
                mMutex.WaitOne()
                ' If the raw count still equals the zero offset, the gain is left unchanged,
                ' because the divisor would be zero.
                If miRawInput <> miInputOffset Then
                    ' A DTMFC input keeps its current gain.
                    If meInType = InType.IT_DTMFC Then
                    ElseIf meLpType = LpType.LT_ANALOG Then
                        ' Analog loops also divide by the on-mode scale. For example, span 10,
                        ' zero 0, raw 3000, offset 1000 and scale 2 give a gain of 10/2000/2,
                        ' which is 0.0025.
                        mfCalGain = (Span - mfCalZero) / (miRawInput - miInputOffset) / mfOnMdScale
                    Else
                        ' Units per bit. For example, span 10, zero 0, raw 3000 and offset 1000
                        ' give a gain of 0.005.
                        mfCalGain = (Span - mfCalZero) / (miRawInput - miInputOffset)
                    End If
                End If
                mMutex.ReleaseMutex()
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
            mMutex.ReleaseMutex()
        End Try
    End Sub

    Public Sub ReleaseInputDevice()
        Dim b As Boolean

        Try
            ' These four types release their input by clearing the fields directly to -1 and
            ' IT_NONE. All other types go through AssignInputDev with IT_NONE.
            If meLpType = LpType.LT_SERIAL Or meLpType = LpType.LT_SSDO Or meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_GSESCALE Then
            miInpModule = -1
            miInpDev = -1
            meInType = InType.IT_NONE
            Else
                ' The Boolean result is not examined; exceptions are only logged.
                b = AssignInputDev(miInpModule, miInpDev, InType.IT_NONE)
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    Public Sub ReleaseOutputDevA()
        Dim b As Boolean

        Try
            ' Passes the current module and channel with OT_NONE. The result is ignored, and any
            ' error is only logged.
            b = AssignOutputDevA(miOutAModule, miOutADev, OutType.OT_NONE)
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    Public Sub ReleaseOutputDevB()
        Dim b As Boolean

        Try
            ' Same pattern as ReleaseOutputDevA, for output B.
            b = AssignOutputDevB(miOutBModule, miOutBDev, OutType.OT_NONE)
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    Public Sub ReleaseAuxOutDev()
        Dim b As Boolean

        Try
            ' Same pattern for the auxiliary output, using its own module and channel fields.
            b = AssignAuxOutDev(miAuxModule, miAuxOutDev, OutType.OT_NONE)
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try

    End Sub

    Friend Sub RunControl()
        Try
            ' Inactive loops return before locking, so their outputs keep whatever values the last
            ' active cycle left.
            If mbActive = False Then Exit Sub

            ' The lock is held across all five steps, so no setter can change gains, limits or the
            ' mode partway through a cycle.
            mMutex.WaitOne()
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run CalcSetpoint")
            End If
            ' The order matters. The setpoint is settled first so Control works against it.
            ' TranslateOutputs then reshapes mfOutPcnt before SendOutputs uses the results.
            CalcSetpoint()
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run ScaleInput")
            End If
            ScaleInput()
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run Control")
            End If
            Control()
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run TranslateOutputs")
            End If
            TranslateOutputs()
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run SendOutputs")
            End If
            SendOutputs()
            mMutex.ReleaseMutex()
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
            mMutex.ReleaseMutex()
        End Try
    End Sub

    Private Sub CalcSetpoint()
        Dim objLoop As clsB310Loop
        Dim fOut As Single

        Try
        'Note: Setpoint cascading only with mfCascEnable set to TRUE
        If ((miCascadeFrom >= 0) And (miCascadeFrom < 32 And mbCascEnable)) Then
            ' The master loop is fetched by index from the controller on every cycle.
            objLoop = moController.Loops(miCascadeFrom)
            ' The master's output percent, shifted by the offset and scaled by the gain, becomes a
            ' fraction clamped to 0..1. For example, master 60%, offset 10 and gain 1 give 0.5.
            fOut = (objLoop.OutPercent - mfCascOffset) * mfCascGain * 0.01
            If fOut > 1 Then fOut = 1
            If fOut < 0 Then fOut = 0

            ' With limits 20 to 40 and a fraction of 0.5, the linear mapping gives 30. The power
            ' mapping with linearity 0.5 gives 20 + 20 × 0.707, which is about 34.14.
            If mbCascLinear Then
                mfSetPt = mfCascLoLim + (mfCascHiLim - mfCascLoLim) * fOut
            Else
                    mfSetPt = mfCascLoLim + (mfCascHiLim - mfCascLoLim) * (fOut ^ mfCascLinearity)
            End If
        End If

        ' A zero setpoint, whether typed in or produced by cascading, skips the absolute limits,
        ' matching the SetPoint setter.
        If mfSetPt = 0 Then Exit Sub

        ' Applies the absolute limits to both cascaded and typed-in setpoints.
        If mfSetPt > mfSPHiLim Then
            mfSetPt = mfSPHiLim
        ElseIf mfSetPt < mfSPLoLim Then
            mfSetPt = mfSPLoLim
            End If
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Splits the controller's total mix flow among air, O2, N2 and CO2. The split comes from the
    ''' controller's pH and DO outputs. This loop then takes the share that matches its own input
    ''' channel as its setpoint and output percent.
    ''' </summary>
    Private Sub TMFCMix()
        Dim fCO2, fN2, fO2, fAir As Single
        Dim iLoop, iVal As Integer
        Dim bAir As Boolean = False
        Dim bN2 As Boolean
        Dim bO2 As Boolean = False
        Dim bCO2 As Boolean = False
        Dim iNumTMFCs As Integer
        Dim fpH As Single
        Dim fDO As Single
        Dim iGasMixMode As Integer


        Try
            iNumTMFCs = moController.GetNumTMFCs()
            fpH = moController.pHOut
            fDO = moController.DOOut
            iGasMixMode = moController.GasMixMode


            'clear gas flag
            For iLoop = 0 To 31
                ' A gas counts only if some analog loop is mapped to it and that loop is in CM_MIX
                ' mode. All 32 loops are scanned, including this one.
                iVal = GetMixLoopGas(iLoop)
                If iVal >= 0 And moController.Loops(iLoop).ControlMode = ContMode.CM_MIX Then
                    Select Case (iVal)
                        Case CarbonDioxide
                            bCO2 = True
                        Case Nitrogen
                            bN2 = True
                        Case Oxygen
                            bO2 = True
                        Case Air
                            bAir = True
                    End Select
                End If
            Next iLoop
            'Compute gas flows
            If (iGasMixMode = 1 Or iGasMixMode = 5) Then
                ' In mix modes 1 and 5, CO2 is the negated pH output, scaled by
                ' CO2Mult/MixTotalFlow when the multiplier is below the total flow. For example,
                ' pH output -50 with multiplier 20 and total 100 gives 10%.
                If moController.CO2Mult < moController.MixTotalFlow Then
                    fCO2 = (-1 * fpH) * (moController.CO2Mult / moController.MixTotalFlow)
                Else
                    fCO2 = -1 * fpH
                End If
                If fCO2 < 0 Then fCO2 = 0
            Else
                fCO2 = 0
            End If
            ' N2 in modes 3, 4 and 5 is what a negative DO output asks for beyond CO2. For
            ' example, DO -20 with CO2 10 gives 10%.
            If (iGasMixMode = 3 Or iGasMixMode = 4 Or iGasMixMode = 5) Then
                fN2 = -1 * fDO - fCO2
                If fN2 < 0 Then fN2 = 0
            Else
                fN2 = 0
            End If
            ' A positive DO output adds a quarter of the CO2 share. For example, DO 30 with CO2 10
            ' gives 32.5%. When DO is not positive, O2 is a quarter of the sum, floored at 0.
            If fDO > 0 Then
                fO2 = fDO + (0.25 * (fCO2))
            Else
                fO2 = 0.25 * (fDO + fCO2)
                If fO2 < 0 Then fO2 = 0
            End If
            ' O2 is trimmed so that CO2 plus O2 does not exceed 100%.
            If fCO2 + fO2 > 100 Then
                fO2 = 100 - fCO2
            End If
            ' Air fills the remainder in modes 1, 4 and 5. With the earlier numbers (CO2 10, N2 0,
            ' O2 32.5), that gives 57.5%.
            If iGasMixMode = 1 Or iGasMixMode = 4 Or iGasMixMode = 5 Then
                fAir = 100 - fCO2 - fN2 - fO2
                If fAir < 0 Then fAir = 0
            Else
                fAir = 0
            End If

            'TMFC Mix
            'Air flow connected to highest loop with Analog input by either
            'pH loop or DO loop selected to cascade from it.
            If miInpDev = 5 And bO2 Then
                ' Each branch converts a percentage to flow and caps it at the on-mode scale. For
                ' example, 57.5% of a total of 100 against a scale of 50 is capped to 50, which is
                ' 100% output.
                mfSetPt = fO2 / 100 * moController.MixTotalFlow
                ' don't allow to go over the full range - could happen if mixtotalflow is decreased
                If mfSetPt > mfOnMdScale Then mfSetPt = mfOnMdScale
                mfOutPcnt = (mfSetPt / mfOnMdScale) * 100
            ElseIf (iNumTMFCs > 2 And miInpDev = 6 And iGasMixMode <> 1 Or iNumTMFCs = 2 And miInpDev = 4 And iGasMixMode = 3) And bN2 Then
                mfSetPt = fN2 / 100 * moController.MixTotalFlow
                If mfSetPt > mfOnMdScale Then mfSetPt = mfOnMdScale
                mfOutPcnt = (mfSetPt / mfOnMdScale) * 100
            ElseIf miInpDev = 4 And iGasMixMode <> 3 And bAir Then
                mfSetPt = fAir / 100 * moController.MixTotalFlow
                If mfSetPt > mfOnMdScale Then mfSetPt = mfOnMdScale
                mfOutPcnt = (mfSetPt / mfOnMdScale) * 100
            ElseIf (miInpDev = 6 And iGasMixMode = 1 And iNumTMFCs = 3 Or miInpDev = 7 And (iGasMixMode = 1 Or iGasMixMode = 5)) And bCO2 Then
                mfSetPt = fCO2 / 100 * moController.MixTotalFlow
                If mfSetPt > mfOnMdScale Then mfSetPt = mfOnMdScale
                mfOutPcnt = (mfSetPt / mfOnMdScale) * 100
            End If

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    Private Sub TranslateOutputs()
        Try
            ' Only loop types other than gas, overlay gas and analog are scaled by OutputMult.
            ' mfOutPcnt is overwritten in place, so OutPercent, and any loop cascading from this
            ' one, sees the scaled value.
            If meLpType <> LpType.LT_GAS And meLpType <> LpType.LT_GASOVLY Then 'not gas channel
                If meLpType <> LpType.LT_ANALOG Then 'not gas analog response
                    mfOutPcnt = mfOutPcnt * mfOutputMult * 0.01
                End If
            End If

            ' Any action not listed leaves both translated outputs unchanged.
            Select Case meOutAction
                Case Action.AC_DIRECT
                    mfTransOutA = mfOutPcnt
                ' Output B acts as an enable signal. It is 100 only when both the output and the
                ' setpoint are nonzero.
                Case Action.AC_DIRECT_W_EN
                    mfTransOutA = mfOutPcnt
                    If mfOutPcnt = 0 Or mfSetPt = 0 Then
                        mfTransOutB = 0
                    Else
                        mfTransOutB = 100
                    End If
                Case Action.AC_REVERSE
                    ' For example, 30% becomes 70%.
                    mfTransOutA = 100 - mfOutPcnt
                Case Action.AC_CENTER_OFF
                    ' Maps -100..100 onto 0..100. For example, -40 becomes 30.
                    mfTransOutA = (mfOutPcnt + 100) * 0.5
                Case Action.AC_2CH_DIRECT
                    ' The sign selects the channel. For example, -40 gives A = 0 and B = 40.
                    If mfOutPcnt >= 0 Then
                        mfTransOutA = mfOutPcnt
                        mfTransOutB = 0
                    Else
                        mfTransOutA = 0
                        mfTransOutB = -1 * mfOutPcnt
                    End If
                Case Action.AC_2CH_COMP
                    ' Both channels go to 0 when the loop is off. Otherwise they move in opposite
                    ' directions. For example, 20 gives A = 60 and B = 40.
                    If meContMode = ContMode.CM_OFF Then
                        mfTransOutA = 0
                        mfTransOutB = 0
                    Else
                        mfTransOutA = (mfOutPcnt + 100) * 0.5
                        mfTransOutB = (100 - mfOutPcnt) * 0.5
                    End If
                Case Action.AC_2CH_OVERLP
                    ' The two channels overlap between -25 and 25. For example, 0 gives A = 20 and
                    ' B = 20, 50 gives A = 60 and B = 0, -50 gives A = 0 and B = 60, and 100 gives
                    ' A = 100.
                    If meContMode = ContMode.CM_OFF Then
                        mfTransOutA = 0
                        mfTransOutB = 0
                    Else
                        If mfOutPcnt >= -25 Then
                            mfTransOutA = (mfOutPcnt + 25) * 0.8
                        Else : mfTransOutA = 0 : End If
                        If mfOutPcnt <= 25 Then
                            mfTransOutB = (25 - mfOutPcnt) * 0.8
                        Else : mfTransOutB = 0 : End If
                    End If
            End Select
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Raises the integral to at least LoLim and never lowers it.
    ''' </summary>
    Friend Sub LimitIntegral(ByVal LoLim As Single)
        If LoLim > mfIntegral Then mfIntegral = LoLim
    End Sub

    Private Sub ComputeDerivative()
        Dim iSampTime As Integer

        Try
            ' The slope is recomputed only on every third call, because the counter cycles 0, 1,
            ' 2. The other two calls keep the previous mfDerivative.
            If miDerCnt = 0 Then
                ' Keeps the running sum current by adding the new normalized error and subtracting
                ' the sample it replaces in the ring.
                mfYSum = mfYSum + mfNormErr - mfYData(miYIndex)
                mfYData(miYIndex) = mfNormErr
                miYIndex = miYIndex + 1
                If miYIndex > 9 Then miYIndex = 0
                ' Updates the weighted sum incrementally from the new sample and the updated plain
                ' sum, so the ten stored samples never need to be re-summed.
                mfXYSum = mfXYSum + (mfNormErr * 10) - mfYSum
                ' Integer division, so an interval of 2500 gives 2.
                iSampTime = moController.ControlTimerInterval \ 1000
                mfDerivative = ((10 * mfXYSum - 45 * mfYSum) * 0.0242424 * mfDGain / iSampTime)
            End If
            ' The counter advances on every call, including the calls that skip the recomputation.
            miDerCnt = miDerCnt + 1
            If miDerCnt >= 3 Then miDerCnt = 0
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the loop to an unassigned, off and inactive state. Modules, channels and the cascade
    ''' source are set to -1, and the multiplier is 100 so TranslateOutputs scaling starts as a
    ''' no-op.
    ''' </summary>
    Public Sub New(ByVal LPNum As Integer, ByVal objController As clsB310Controller)
        Dim a As Integer

        Try
            ' The mutex is created before anything else, because almost every setter locks it.
            mMutex = New System.Threading.Mutex
            moController = objController

            miLpNumber = LPNum
            meLpType = LpType.LT_NONE
            meContMode = ContMode.CM_OFF
            miCascadeFrom = -1
            miInpModule = -1
            miInpDev = -1
            miOutAModule = -1
            miOutBModule = -1
            miOutADev = -1
            miOutBDev = -1
            miAuxModule = -1
            miAuxOutDev = -1
            mbActive = False
            miYIndex = 0
            miDerCnt = 0
            mfYSum = 0
            mfXYSum = 0
            mfPGain = 0.0
            mfIGain = 0.0
            mfDGain = 0.0
            mfDeadBand = 0.0
            ' Starts at 1.0, within the floor that the NormConst setter enforces.
            mfNormConst = 1.0
            mfOutputMult = 100
            mfFilterValue = 0
            mfAgitBoostStart = 8
            mfAgitBoostInc = 0.5
            mbmAmp020 = False
            mdDispHiLim = 100
            mdDispLoLim = 0
            miDecPlaces = 1
            mbCascEnable = False
            ' Default exponent for the power-curve cascade, used when CascLinear is off.
            mfCascLinearity = 0.5
            miDispNum = 0
            miPumpAss = 0
            mdPumpFlow = 0.0
            mdPumpTot = 0.0
            miTrendColor = 0
            mdTrendHiLim = 100.0
            mdTrendLoLim = 0.0
            mdABSLoLim = 0.0
            mdABSHiLim = 100.0
            mdDEVLoLim = 0.0
            mdDEVHiLim = 0.0
            mbABSEnable = False
            mbABSAudible = False
            mbDEVEnable = False
            mbDEVAudible = False
            mbPrime = False
            miSupvShutDn = 0
            For a = 0 To 9
                mfYData(a) = 0.0
            Next a
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps another loop's analog input channel to a gas code, based on the controller's mix mode
    ''' and TMFC count. It returns -1 when that loop is not analog, when its input is channel 3, or
    ''' when the combination is not mapped.
    ''' </summary>
    Public Function GetMixLoopGas(ByVal iLoop As Integer) As Integer
        Dim iInpDev As Integer
        Dim GasMixMode As Integer
        Dim iNumTMFCs As Integer

        iNumTMFCs = moController.GetNumTMFCs()
        GasMixMode = moController.GasMixMode
        If moController.Loops(iLoop).LoopType <> clsB310Loop.LpType.LT_ANALOG Then
            Return -1
        End If
        iInpDev = moController.Loops(iLoop).InputDevice
        If iInpDev = 3 Then
            Return -1
        End If
        ' Mode 5 with more than one TMFC maps inputs 4, 5, 6 and 7 to air, O2, N2 and CO2.
        If GasMixMode = 5 And iNumTMFCs > 1 Then
            If iInpDev = 4 Then
                Return Air
            ElseIf iInpDev = 5 Then
                Return Oxygen
            ElseIf iInpDev = 6 Then
                Return Nitrogen
            ElseIf iInpDev = 7 Then
                Return CarbonDioxide
            Else : Return -1
            End If
        ElseIf GasMixMode = 3 And (iNumTMFCs = 2) Then
            ' Mode 3 with exactly two TMFCs puts N2 on input 4 instead of air.
            If iInpDev = 4 Then
                Return Nitrogen
            ElseIf iInpDev = 5 Then
                Return Oxygen
            Else : Return -1
            End If
        ElseIf GasMixMode = 3 And iNumTMFCs > 2 Then
            If iInpDev = 5 Then
                Return Oxygen
            ElseIf iInpDev = 6 Then
                Return Nitrogen
            Else : Return -1
            End If
        ElseIf GasMixMode = 4 And iNumTMFCs > 1 Then
            If iInpDev = 4 Then
                Return Air
            ElseIf iInpDev = 5 Then
                Return Oxygen
            ElseIf iInpDev = 6 Then
                Return Nitrogen
            Else : Return -1
            End If
        ElseIf GasMixMode = 1 Then
            ' Mode 1 places CO2 on input 6 with three TMFCs and on input 7 with four. Any other
            ' TMFC count returns -1.
            If iNumTMFCs = 3 Then
                If iInpDev = 4 Then
                    Return Air
                ElseIf iInpDev = 5 Then
                    Return Oxygen
                ElseIf iInpDev = 6 Then
                    Return CarbonDioxide
                Else : Return -1
                End If
            ElseIf iNumTMFCs = 4 Then
                If iInpDev = 4 Then
                    Return Air
                ElseIf iInpDev = 5 Then
                    Return Oxygen
                ElseIf iInpDev = 7 Then
                    Return CarbonDioxide
                Else : Return -1
                End If
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Writes without the mutex. SetZero's SSPH branch reads this value.
    ''' </summary>
    Friend Sub OverrideCV(ByVal Value As Single)
        mfCurrVal = Value
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' After disposal, the mutex is set to Nothing, so members that lock it can no longer be used.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The same cleanup runs whether disposing is True or False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If ActivityLog.Logger IsNot Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Disposing clsLoop")
        End If
        If disposing Then
            ' Add code here to dispose any objects owned by this instance
        End If

        ' Release any unmanaged objects here
        mfYData = Nothing
        ' Releases the controller reference, so members that call moController can no longer be
        ' used either.
        moController = Nothing
        If mMutex IsNot Nothing Then mMutex.Close()
        mMutex = Nothing
    End Sub
#End Region

End Class
