Option Strict On
Option Explicit On 

Imports B310CTRL

Public Class clsPhase
    Inherits System.Object

    Private mName As String = ""            'Phase name.
    Private mPhaseTime As Integer = -1      'Phase time (secs). (-1 = steady state)
    Private mTrigLoop As Integer = -1       '(reserved: loop to trigger this phase)
    Private mTrigValue As Single = 0        'Trigger value
    Private mTrigMode As String = ""        'Trigger mode (Zero/Rise/Drop/"")
    Private mNextPhase As Integer = 0       'Index of followup phase.
    Private mAbortPhase As Integer = 0      'Index of phase to jump to if aborted.

    'Array of output control modes 
    Private mOutModes() As String
    Private mOutPcts() As Single            'Array of output percentages.

    Property Name() As String               'Phase name
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Property PhaseTime() As Integer         'Phase time (secs). (-1 = steady state)
        Get
            PhaseTime = mPhaseTime
        End Get
        Set(ByVal Value As Integer)
            mPhaseTime = Value
        End Set
    End Property

    Property TrigLoop() As Integer          '(reserved: loop to trigger this phase)
        Get
            TrigLoop = mTrigLoop
        End Get
        Set(ByVal Value As Integer)
            mTrigLoop = Value
        End Set
    End Property

    Property TrigValue() As Single          'Trigger Value
        Get
            TrigValue = mTrigValue
        End Get
        Set(ByVal Value As Single)
            mTrigValue = Value
        End Set
    End Property

    Property NextPhase() As Integer        'Index of followup phase.
        Get
            NextPhase = mNextPhase
        End Get
        Set(ByVal Value As Integer)
            mNextPhase = Value
        End Set
    End Property

    Property AbortPhase() As Integer       'Index of abort followup phase.
        Get
            AbortPhase = mAbortPhase
        End Get
        Set(ByVal Value As Integer)
            mAbortPhase = Value
        End Set
    End Property

    Property TrigMode() As String           'Trigger mode (Zero/Rise/Drop/"")
        Get
            TrigMode = mTrigMode
        End Get
        Set(ByVal Value As String)
            mTrigMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Index runs from 1, so OutMode(1) reads mOutModes(0). Any index outside 1 to the output
    ''' count, 0 included, reads as "No Output" rather than throwing.
    ''' </summary>
    Default Property OutMode(ByVal Index As Integer) As String    'Output control mode
        Get                                             'Returns the output control mode
            Try                                         '  Index from 1-n
                OutMode = mOutModes(Index - 1)
            Catch ex As Exception
                OutMode = "No Output"
            End Try
        End Get
        Set(ByVal Value As String) 'Sets the output control mode
            ' A write outside 1 to the output count is dropped without error; call AddOutputs
            ' first to widen the array.
            Try                             '  Index from 1-n
                mOutModes(Index - 1) = Value
            Catch ex As Exception
            End Try
        End Set
    End Property
    Property OutPct(ByVal Index As Integer) As Single    'Output percentage
        Get                                             'Returns Output percentage
            ' An out-of-range index reads as 0 percent, so a missing output is indistinguishable
            ' from one set to 0.
            Try                                         '  Index from 1-n
                OutPct = mOutPcts(Index - 1)
            Catch ex As Exception
                OutPct = 0
            End Try
        End Get
        Set(ByVal Value As Single) 'Sets output percentage
            ' Out-of-range writes are silently ignored, the same as for OutMode.
            Try                             '  Index from 1-n
                mOutPcts(Index - 1) = Value
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Every output starts as "Def" at 0 percent. NumOutputs = 0 gives empty arrays, so every
    ''' OutMode read returns "No Output".
    ''' </summary>
    Sub New(ByVal NumOutputs As Integer)
        Dim I As Integer

        ReDim mOutModes(NumOutputs - 1)      'Allocate array for output modes
        ReDim mOutPcts(NumOutputs - 1)       'Allocate array for output pcts

        For I = 0 To NumOutputs - 1         'Set default modes to follow control loop
            mOutModes(I) = "Def"
            mOutPcts(I) = 0
        Next 'I
    End Sub

    ''' <summary>
    ''' Only ever grows the arrays and keeps existing entries. LastOutNum is a 1-based output
    ''' number. With 4 outputs, AddOutputs(6) fills indexes 4 and 5, so OutMode(5) and OutMode(6)
    ''' become "Def" at 0. A LastOutNum of 4 or less changes nothing.
    ''' </summary>
    Sub AddOutputs(ByVal LastOutNum As Integer)
        Dim I As Integer
        Dim MaxIdx As Integer

        MaxIdx = UBound(mOutModes) + 1
        If LastOutNum > MaxIdx Then
            ReDim Preserve mOutModes(LastOutNum - 1)
            ReDim Preserve mOutPcts(LastOutNum - 1)
            For I = MaxIdx To LastOutNum - 1
                mOutModes(I) = "Def"
                mOutPcts(I) = 0
            Next
        End If
    End Sub
End Class 'clsPhase

Public Class clsOutputCtrl
    'clsOutputCtrl encapsulates a control loop for controlling a SPWM signal.
    Inherits System.Object

    Dim moCtrlr As clsB310Controller
    Dim mName As String             'control point name
    Dim mCtrlLoop As Integer        'B310 control loop index (-1=no loop)
    Dim mCtrlSP As Single           'Control loop setpoint.
    Dim mOutMod As Integer          'B310 output module #
    Dim mOutDev As Integer          'B310 output device #
    Dim mCtrlMode As String         'Output control mode (Def/Override?)
    Dim mCurrPhase As Integer       'Index of current phase done

    Dim mCurrOutState As String     'Current output state (Set by S/W)

    Dim mPeriod As Integer          'SWPM Period override.
    Dim mDuty As Integer            'SWPM Duty cycle override
    Dim mMaintMode As Integer       'Maintenance mode

    Sub ReleaseOutput()
        'Release output from control by the sequence
        Dim oModule As clsB310HdwModule

        ' While any maintenance mode is set, the sequence cannot touch the output, and OutState
        ' keeps its previous value.
        If mMaintMode <> 0 Then Exit Sub    'Hands off in maint mode
        If mOutMod < 0 Then Exit Sub
        If mOutDev < 0 Then Exit Sub

        ' State is recorded before the controller and module are checked, so OutState can say
        ' "Def" even when no hardware call was made.
        mCurrOutState = "Def"
        If Not moCtrlr Is Nothing Then
            oModule = moCtrlr.HdwModules(mOutMod)
            If Not oModule Is Nothing Then
                oModule.ReleaseSPWM(mOutDev)
            End If
        End If

    End Sub

    Sub OverrideOutput()
        Dim oModule As clsB310HdwModule

        If mMaintMode <> 0 Then Exit Sub    'Hands off in maint mode
        If mOutMod < 0 Then Exit Sub
        If mOutDev < 0 Then Exit Sub

        ' OutState becomes "Ovr" even if no controller or module is present.
        mCurrOutState = "Ovr"
        If Not moCtrlr Is Nothing Then
            oModule = moCtrlr.HdwModules(mOutMod)
            If Not oModule Is Nothing Then
                ' Sends the Period and Duty held at this moment. Changing them later does not
                ' reach the hardware until this runs again.
                oModule.OverrideSPWM(mOutDev, mPeriod, mDuty)
            End If
        End If

    End Sub

    Sub New()
        mMaintMode = 0
        mOutMod = -1
        mCtrlLoop = -1
        mOutDev = -1
        mCtrlMode = "Def"
        ' Phases are numbered from 1 here, matching the 1-based output indexes in clsPhase.
        mCurrPhase = 1
        mCurrOutState = "Def"
        ' Default override is Period 10000 with Duty 0, so an override before Duty is set gives
        ' zero duty.
        mPeriod = 10000
        mDuty = 0

        moCtrlr = Nothing
    End Sub

    Property Ctrlr() As clsB310Controller
        Get
            Ctrlr = moCtrlr
        End Get
        Set(ByVal Value As clsB310Controller)
            moCtrlr = Value
        End Set
    End Property
    Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property
    Property CtrlLoop() As Integer
        Get
            CtrlLoop = mCtrlLoop
        End Get
        Set(ByVal Value As Integer)
            mCtrlLoop = Value
        End Set
    End Property
    Property OutMod() As Integer
        Get
            OutMod = mOutMod
        End Get
        Set(ByVal Value As Integer)
            mOutMod = Value
        End Set
    End Property
    Property OutDev() As Integer
        Get
            OutDev = mOutDev
        End Get
        Set(ByVal Value As Integer)
            mOutDev = Value
        End Set
    End Property
    Property CtrlMode() As String
        Get
            CtrlMode = mCtrlMode
        End Get
        Set(ByVal Value As String)
            mCtrlMode = Value
        End Set
    End Property
    Property CtrlSP() As Single
        Get
            CtrlSP = mCtrlSP
        End Get
        Set(ByVal Value As Single)
            mCtrlSP = Value
        End Set
    End Property
    Property Period() As Integer
        Get
            Period = mPeriod
        End Get
        Set(ByVal Value As Integer)
            mPeriod = Value
        End Set
    End Property
    Property MaintMode() As Integer
        Get
            MaintMode = mMaintMode
        End Get
        Set(ByVal Value As Integer)
            mMaintMode = Value
            ' Mode 1 overrides with duty 0, and mode 2 with duty equal to the period (full duty).
            ' Both bypass the maintenance guard in OverrideOutput and leave OutState unchanged.
            ' Any other value, 0 included, sends nothing to the hardware. The last maintenance
            ' override stays in force until ReleaseOutput or OverrideOutput runs.
            If mMaintMode = 1 Then          'Maint mode #1 = ON
                If mOutMod >= 0 And mOutDev >= 0 Then
                    If Not moCtrlr Is Nothing AndAlso Not moCtrlr.HdwModules(mOutMod) Is Nothing Then
                        With moCtrlr.HdwModules(mOutMod)
                            .OverrideSPWM(mOutDev, mPeriod, 0)
                        End With
                    End If
                End If
            ElseIf mMaintMode = 2 Then      'Maint mode #2 = OFF
                If mOutMod >= 0 And mOutDev >= 0 Then
                    If Not moCtrlr Is Nothing AndAlso Not moCtrlr.HdwModules(mOutMod) Is Nothing Then
                        With moCtrlr.HdwModules(mOutMod)
                            .OverrideSPWM(mOutDev, mPeriod, mPeriod)
                        End With
                    End If
                End If
            End If
        End Set
    End Property
    Friend Property Duty() As Integer
        Get
            Duty = mDuty
        End Get
        Set(ByVal Value As Integer)
            mDuty = Value
        End Set
    End Property
    Friend Property CurrentPhase() As Integer
        Get
            CurrentPhase = mCurrPhase
        End Get
        Set(ByVal Value As Integer)
            mCurrPhase = Value
        End Set
    End Property
    Friend ReadOnly Property OutState() As String
        Get
            OutState = mCurrOutState
        End Get
    End Property

End Class 'clsOutputCtrl
