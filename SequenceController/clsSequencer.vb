Imports System.IO
Imports B310CTRL

Partial Public Class clsSequencer
    ''' <summary>
    ''' Phase numbers are 1-based, and phase N is stored in mPhases(N - 1). Phase 1 is the idle or
    ''' start phase that Start() moves out of. A value of 0 or less, or one above the phase count,
    ''' makes the tick do nothing.
    ''' </summary>
    Private mPhaseNum As Integer = 1
    ''' <summary>
    ''' Counts time in the same units as the Increment passed to TickNSecond, and is compared
    ''' against each phase's PhaseTime. It goes back to 0 on every phase change.
    ''' </summary>
    Private mPhaseTimer As Integer = 0
    Private mCtrlrObj As clsB310Controller
    Private mPhases() As clsPhase
    Private mOutputs() As clsOutputCtrl
    ''' <summary>
    ''' Counts down by each Increment. For example, with Increment = 1, the first 20 ticks are
    ''' consumed here and leave the phase and outputs untouched.
    ''' </summary>
    Private mInitDelay As Integer = 20  ' First two ticks are head, pause about three seconds after power up before acting on sequences.
    Private mSeqFile As String

    ''' <summary>
    ''' Loads a saved sequence. Both the output list and the phase list must come out of the file,
    ''' otherwise the user is told and construction fails with an exception.
    ''' </summary>
    Sub New(ByVal CtrlrObj As clsB310Controller, ByVal SeqCfgFile As String)
        mCtrlrObj = CtrlrObj
        ReadSeqConfig(SeqCfgFile)
        If mOutputs Is Nothing Or mPhases Is Nothing Then
            MsgBox("The file " & SeqCfgFile & " does not contain valid sequence controller definiton information.", , "Sequence Controller Configuration Utility")
            Throw New ApplicationException("Invalid sequence configuration file.")
        End If 'If

        ' Each output needs the instrument object to drive its hardware, so it is handed over once
        ' the list exists.
        Dim LCV As Integer
        For LCV = 0 To UBound(mOutputs)
            mOutputs(LCV).Ctrlr = mCtrlrObj
        Next 'LCV

    End Sub 'New

    ''' <summary>
    ''' Picks the resume phase as the lowest AbortPhase found. Only array indexes 1 to UBound - 1
    ''' are scanned, which are phases 2 to N-1. For example, with 5 phases, phases 2, 3 and 4 are
    ''' checked. If none is lower, or there are fewer than 3 phases, the sequencer lands on phase N.
    ''' </summary>
    Public Sub PwrUpStart()
        ' Try to figure out which phase is most approprite at start up.
        ' Start by finding the lowest abort phase number, this will be the most appropriate
        ' startup phase number if represents the first abort phase number.
        ' I am making the assumption that the is at least one abort path to tie all the phases together!

        Dim LowestAbort As Integer = UBound(mPhases) + 1 ' Default should provide fail check below.
        Dim LCV As Integer
        For LCV = 1 To UBound(mPhases) - 1
            If mPhases(LCV).AbortPhase < LowestAbort Then
                LowestAbort = mPhases(LCV).AbortPhase
            End If ' If..Then
        Next 'LCV
        mPhaseNum = LowestAbort
    End Sub 'PwrUpStart

    ''' <summary>
    ''' Builds a blank sequence with no file and no instrument. mSeqFile stays Nothing, which VB
    ''' treats as equal to "", so phase changes here are never written to disk.
    ''' </summary>
    Public Sub New(ByVal NumPhases As Integer, ByVal NumDevices As Integer)
        Dim LCV As Integer
        Dim PhaseLCV As Integer

        ReDim mOutputs(NumDevices - 1)
        For LCV = 0 To NumDevices - 1
            mOutputs(LCV) = New clsOutputCtrl
        Next 'LCV

        ReDim mPhases(NumPhases - 1)
        For PhaseLCV = 0 To NumPhases - 1
            mPhases(PhaseLCV) = New clsPhase(NumDevices)
        Next 'PhaseLCV
    End Sub

    Public ReadOnly Property CurrentPhase() As Integer
        Get
            Return mPhaseNum
        End Get
    End Property 'CurrentPhase

    Public ReadOnly Property CurrentPhaseTimer() As Integer
        Get
            Return mPhaseTimer
        End Get
    End Property 'CurrentPhaseTimer

    ''' <summary>
    ''' Output numbers are 1-based, so Output(1) is mOutputs(0). A number outside 1..count returns
    ''' Nothing instead of raising an error.
    ''' </summary>
    Default Public ReadOnly Property Output(ByVal Index As Integer) As clsOutputCtrl
        Get
            If Index < 1 Then
                Return Nothing
            ElseIf Index > UBound(mOutputs) + 1 Then
                Return Nothing
            Else
                Return mOutputs(Index - 1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Phase numbers are 1-based in the same way as Output. A number outside 1..count returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Phase(ByVal Index As Integer) As clsPhase
        Get
            If Index < 1 Then
                Return Nothing
            ElseIf Index > UBound(mPhases) + 1 Then
                Return Nothing
            Else
                Return mPhases(Index - 1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Outputs are released before the lists are dropped so that no device is left stuck under a
    ''' sequencer override while the new file is read.
    ''' </summary>
    Public Sub ReConfig(ByVal SeqCfgFile As String)
        ' Release outputs
        Dim LCV As Integer
        Dim PhaseLCV As Integer

        If Not (mOutputs Is Nothing) Then
            For LCV = 0 To UBound(mOutputs)
                mOutputs(LCV).ReleaseOutput()
                mOutputs(LCV) = Nothing
            Next 'LCV
            mOutputs = Nothing
        End If

        If Not (mPhases Is Nothing) Then
            For PhaseLCV = 0 To UBound(mPhases)
                mPhases(PhaseLCV) = Nothing
            Next 'PhaseLCV
            mPhases = Nothing
        End If

        ReadSeqConfig(SeqCfgFile)
        ' The reloaded outputs need the instrument object too, as in New.
        If Not (mOutputs Is Nothing) Then
            For LCV = 0 To UBound(mOutputs)
                mOutputs(LCV).Ctrlr = mCtrlrObj
            Next 'LCV
        End If
    End Sub 'ReConfig

    ''' <summary>
    ''' Only acts while sitting in phase 1, so repeated calls during a run are ignored. The new
    ''' phase is saved at once, so a restart reads it back from the file.
    ''' </summary>
    Public Sub Start()
        If mPhaseNum = 1 Then
            mPhaseNum = mPhases(0).NextPhase
            mPhaseTimer = 0
            If mSeqFile <> "" Then
                WriteSeqConfig(mSeqFile)
            End If 'If..Then
        End If 'If
    End Sub 'Start

    ''' <summary>
    ''' Jumps to the current phase's AbortPhase. mPhaseNum must be in 1..count here, because it is
    ''' used directly as an index. The jump is saved so that the abort survives a restart.
    ''' </summary>
    Public Sub Abort()
        mPhaseNum = mPhases(mPhaseNum - 1).AbortPhase
        mPhaseTimer = 0
        If mSeqFile <> "" Then
            WriteSeqConfig(mSeqFile)
        End If 'If..Then
    End Sub 'Abort

    ''' <summary>
    ''' The phase trigger is evaluated before the outputs are set, so a phase change made on this
    ''' tick drives the new phase's outputs on the same tick. Any undershoot of mInitDelay below
    ''' zero is not added to the phase timer.
    ''' </summary>
    Public Sub TickNSecond(ByVal Increment As Integer)
        If mInitDelay > 0 Then
            mInitDelay = mInitDelay - Increment
        Else
            mPhaseTimer += Increment
            CheckPhaseTrigger()
            SetPhaseOutputs()
        End If
    End Sub 'TickNSecond

    ''' <summary>
    ''' Evaluates only the current phase, so at most one transition happens per tick. The next
    ''' phase's trigger is first looked at on the following tick.
    ''' </summary>
    Private Sub CheckPhaseTrigger()
        ' Phase start comes when Next phase is triggered.
        ' Where Phase:
        ' + Start: means if we make it here, because we do not!
        ' + Time: Phase time has elapsed
        ' + CVG: Controllod Variable (Loop) Greater than trigger value.
        ' + CVL: Controlled Variable (Loop) Less than trigger value.
        ' + ERRG: Error (SetPoint - InputValue) Greater than trigger value (assume all values positive)
        ' + ERRL: Error (SetPoint - InputValue) Less than trigger value (assume all values positive)
        ' + T_OR_*: Time or any other trigger (Continue to monitor to insure it is not skipped.)
        ' + T_AND_*: Time and any other trigger. (Do not monitor other trigger event until time has elapsed.
        ' When triggered determine:
        '   + Next Phase number.

        Dim OldPhaseNum As Integer = mPhaseNum

        If mPhaseNum <= 0 Then
            ' Not started yet
            Exit Sub
        End If

        If (mPhaseNum - 1) > UBound(mPhases) Then
            ' Not programed for this phase number.
            Exit Sub
        End If

        ' Upper-cased so that the trigger mode in the file may be written in any case.
        Dim TrigType As String = UCase(mPhases(mPhaseNum - 1).TrigMode)
        Dim CtrlVal As Single
        Dim LoopNum As Integer

        Select Case TrigType
            ' Holds here with the timer pinned at 0. Only Start() leaves this phase.
            Case "START"
                mPhaseTimer = 0
            Case "TIME"
                ' Elapsed time is tested with >=, so a PhaseTime of 0 advances on the first tick
                ' after entering the phase.
                If mPhaseTimer >= mPhases(mPhaseNum - 1).PhaseTime Then
                    ' Timer has expired - Phase is being skipped!
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                End If
            Case "CVG"
                ' Controlled variable greater than.
                LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                ' Loop numbers 0..31 are accepted. Anything else advances at once instead of
                ' waiting forever on a loop that cannot be read. Without an instrument, a loop
                ' condition never fires and the phase waits.
                If LoopNum >= 0 And LoopNum < 32 Then
                    If mCtrlrObj Is Nothing Then
                        ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                    Else
                        CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                        If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                            ' Loop condition acheived
                            mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                            mPhaseTimer = 0
                        End If
                    End If
                Else        ' Bad loop specification, phase is skipped.
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                End If
            Case "CVL"
                ' Controlled variable Less than.
                LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                If LoopNum >= 0 And LoopNum < 32 Then
                    If mCtrlrObj Is Nothing Then
                        ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                    Else
                        CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                        If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                            ' Loop condition acheived
                            mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                            mPhaseTimer = 0
                        End If
                    End If
                Else        ' Bad loop specification, phase is skipped.
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                End If
            Case "ERRG"
                ' Error greater than - Most often used to determine end of Dweel cycle.
                LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                If LoopNum >= 0 And LoopNum < 32 Then
                    If mCtrlrObj Is Nothing Then
                        ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                    Else
                        ' Error is SetPoint - CurrValue. For example, SP 100 and CV 95 give 5,
                        ' which meets an ERRG trigger of 5, because the comparison includes
                        ' equality.
                        CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                        If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                            ' Loop condition acheived
                            mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                            mPhaseTimer = 0
                        End If
                    End If
                Else        ' Bad loop specification, phase is skipped.
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                End If
            Case "ERRL"
                ' Error less than.
                LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                If LoopNum >= 0 And LoopNum < 32 Then
                    If mCtrlrObj Is Nothing Then
                        ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                    Else
                        ' Fires once the error has come down to TrigValue or below. For example,
                        ' with SP 100 and a trigger of 2, this happens when CV reaches 98 or
                        ' higher. A CV above SP gives a negative error, which also meets this
                        ' test.
                        CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                        If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                            ' Loop condition acheived
                            mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                            mPhaseTimer = 0
                        End If
                    End If
                Else        ' Bad loop specification, phase is skipped.
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                End If
            Case "T_OR_CVG"
                ' Time or Controlled variable greater than.
                If mPhaseTimer >= mPhases(mPhaseNum - 1).PhaseTime Then
                    ' Timer has expired - Phase is being skipped!
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_OR_CVL"
                ' Time or Controlled variable Less than.
                If mPhaseTimer >= mPhases(mPhaseNum - 1).PhaseTime Then
                    ' Timer has expired - Phase is being skipped!
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_AND_CVG"
                ' Time AND Controlled variable greater than.
                If mPhaseTimer < mPhases(mPhaseNum - 1).PhaseTime Then
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_AND_CVL"
                ' Time AND Controlled variable Less than.
                If mPhaseTimer < mPhases(mPhaseNum - 1).PhaseTime Then
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_OR_ERRL"
                ' Time or Error less than - Most often used to move to next phase when Dweel is close enough to zero.
                If mPhaseTimer >= mPhases(mPhaseNum - 1).PhaseTime Then
                    ' Timer has expired - Phase is being skipped!
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_AND_ERRL"
                ' Time AND Error less than.
                If mPhaseTimer < mPhases(mPhaseNum - 1).PhaseTime Then
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal <= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_OR_ERRG"
                ' Time or Error greater than.
                If mPhaseTimer >= mPhases(mPhaseNum - 1).PhaseTime Then
                    ' Timer has expired - Phase is being skipped!
                    mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                    mPhaseTimer = 0
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            Case "T_AND_ERRG"
                ' Time AND Error greater than.
                If mPhaseTimer < mPhases(mPhaseNum - 1).PhaseTime Then
                Else
                    LoopNum = mPhases(mPhaseNum - 1).TrigLoop
                    If LoopNum >= 0 And LoopNum < 32 Then
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                        Else
                            CtrlVal = mCtrlrObj.Loops(LoopNum).SetPoint - mCtrlrObj.Loops(LoopNum).CurrValue
                            If CtrlVal >= mPhases(mPhaseNum - 1).TrigValue Then
                                ' Loop condition acheived
                                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                                mPhaseTimer = 0
                            End If
                        End If
                    Else        ' Bad loop specification, phase is skipped.
                        mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                        mPhaseTimer = 0
                    End If
                End If
            ' An unrecognised trigger mode advances straight to NextPhase.
            Case Else
                mPhaseNum = mPhases(mPhaseNum - 1).NextPhase
                mPhaseTimer = 0
        End Select
        ' The file is rewritten only when the phase actually changed, so the saved CurrentPhase
        ' tracks the live phase without a write on every tick.
        If mPhaseNum <> OldPhaseNum Then
            If mSeqFile <> "" Then
                WriteSeqConfig(mSeqFile)
            End If 'If..Then
        End If 'If..Then
    End Sub 'CheckPhaseTrigger

    Private Sub SetPhaseOutputs()
        Dim OutPct As Single
        Dim OutMode As String
        Dim LCV As Integer
        Dim LoopNum As Integer

        If mPhaseNum <= 0 Then
            ' No started yet.
            Exit Sub
        End If

        If (mPhaseNum - 1) > UBound(mPhases) Then
            ' Not programed for this phase number.
            Exit Sub
        End If

        For LCV = 0 To UBound(mOutputs)
            ' The phase's default indexer takes a 1-based output number, hence LCV + 1. The same
            ' applies to OutPct.
            OutMode = UCase(mPhases(mPhaseNum - 1)(LCV + 1))
            OutPct = mPhases(mPhaseNum - 1).OutPct(LCV + 1)
            Select Case OutMode
                Case "OFF"
                    mOutputs(LCV).Duty = 0
                    mOutputs(LCV).OverrideOutput()
                Case "ON"
                    ' OutPct is a percentage of the output's Period. For example, Period 10 at 25
                    ' gives a Duty of 2.5.
                    mOutputs(LCV).Duty = mOutputs(LCV).Period * (OutPct / 100.0)
                    mOutputs(LCV).OverrideOutput()
                ' CTRL is on/off control. The full OutPct duty is applied while CtrlSP is above
                ' the loop value, and 0 is applied once the value reaches or passes it. An invalid
                ' loop number or a missing instrument forces the output off.
                Case "CTRL"
                    LoopNum = mOutputs(LCV).CtrlLoop
                    If LoopNum < 0 Or LoopNum >= 32 Then
                        mOutputs(LCV).Duty = 0
                    Else
                        If mCtrlrObj Is Nothing Then
                            ' May be used without instrument from within QUAVOVEX Elements configuration utility.
                            mOutputs(LCV).Duty = 0
                        Else
                            If mOutputs(LCV).CtrlSP > mCtrlrObj.Loops(LoopNum).CurrValue Then
                                mOutputs(LCV).Duty = mOutputs(LCV).Period * (OutPct / 100.0)
                            Else
                                mOutputs(LCV).Duty = 0
                            End If
                        End If
                    End If
                    mOutputs(LCV).OverrideOutput()
                ' DEF hands the output back from the sequencer override instead of setting a duty.
                Case "DEF"
                    mOutputs(LCV).ReleaseOutput()
                ' An unknown mode leaves the output exactly as it was on the previous tick.
                Case Else
                    ' Output signal not changed.
            End Select
        Next 'LCV

    End Sub 'SetPhaseOutputs

    Public Sub WriteSeqConfig(ByVal SeqCfgFile As String)
        ' Write the seqenece configuration information to the given XML file.
        ' Take care to create the directory and overwrite the existing file,
        ' when it exists. 

        ' First, does directory exist, if not create it.
        Dim Dirname As String
        ' The folder is only worked out when the file is missing. The loop leaves J at the
        ' position of the last backslash, and Left keeps the path up to and including it.
        If Not File.Exists(SeqCfgFile) Then
            ' Just in case this is new installation.
            Dirname = ""
            Dim I As Integer = InStr(SeqCfgFile, "\")
            Dim J As Object = 1
            Do Until I <= 0
                J = I     'Save value
                I = InStr(J + 1, SeqCfgFile, "\")
            Loop
            Dirname = Left(SeqCfgFile, J)
            Directory.CreateDirectory(Dirname)
        End If 'If..Then

        ' Second open and overwrite the current settings.
        Dim writer As System.Xml.XmlTextWriter
        Try
            ' Opening XmlTextWriter on a file name creates the file or truncates an existing one.
            ' If opening fails, the user is shown the error and nothing is written, while the
            ' in-memory state is kept.
            writer = New System.Xml.XmlTextWriter(SeqCfgFile, System.Text.Encoding.UTF8)
        Catch exx As Exception
            MsgBox(exx.ToString)
            Exit Sub
        End Try
        writer.Formatting = System.Xml.Formatting.Indented 'Make this more readable
        writer.WriteStartDocument() 'Start doc prolog
        writer.WriteStartElement("SEQUENCE_CONTROLLER_CONFIG") 'Begin our document by starting a root element
        ' Sections are written in a fixed order: system info, outputs, phases, then status. Each
        ' list writes its count item before its entries.
        WriteSysCfg(writer)
        WriteOutputList(writer)
        WritePhaseList(writer)
        WriteCurrPhase(writer)
        writer.WriteEndElement() 'END root element
        writer.WriteEndDocument() 'End doc
        writer.Close() 'Flush the writer cache
    End Sub 'WriteSeqConfig

    ''' <summary>
    ''' Values reach this as String. Numbers and dates passed by callers are converted by VB's
    ''' implicit conversion, so their text follows the current culture.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As System.Xml.XmlTextWriter, _
                           ByVal key As String, _
                           ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub 'AddXMLItem

    Private Sub WriteSysCfg(ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartElement("SYSCONFIG")
        writer.WriteComment("QUAVOVEX Sequence controller generated configuration file.")
        AddXMLItem(writer, "date", Now())
        AddXMLItem(writer, "version", "1.00")
        writer.WriteEndElement()
    End Sub 'WriteSysCfg

    Private Sub WriteOutputList(ByVal writer As System.Xml.XmlTextWriter)
        ' The count is written before the device entries, as the comment placed in the file
        ' requires.
        Dim LastOut As Integer = UBound(mOutputs) + 1

        writer.WriteStartElement("OUTPUTLIST")
        writer.WriteComment("List Output devices used by the sequence controller")
        writer.WriteComment("Number of outputs must be first")
        AddXMLItem(writer, "NumOutputs", LastOut)

        Dim LCV As Integer
        For LCV = 0 To LastOut - 1
            WriteOutputDevice(writer, LCV)
        Next 'LCV

        writer.WriteEndElement()

    End Sub 'WriteOutputList

    Private Sub WriteOutputDevice(ByVal writer As System.Xml.XmlTextWriter, _
                                  ByVal I As Integer)
        Dim OutDev As clsOutputCtrl = mOutputs(I)
        ' Element names are numbered from 1 (Output1, Output2 and so on), matching the public
        ' output numbering.
        writer.WriteStartElement("Output" & I + 1)
        AddXMLItem(writer, "OutName", OutDev.Name)
        AddXMLItem(writer, "Module", OutDev.OutMod)
        AddXMLItem(writer, "Device", OutDev.OutDev)
        AddXMLItem(writer, "CtrlLp", OutDev.CtrlLoop)
        AddXMLItem(writer, "CtrlSP", OutDev.CtrlSP)
        AddXMLItem(writer, "Period", OutDev.Period)
        writer.WriteEndElement()
    End Sub 'WriteOutputDevice

    Private Sub WritePhaseList(ByVal writer As System.Xml.XmlTextWriter)
        Dim LastPhase As Integer = UBound(mPhases) + 1

        writer.WriteStartElement("PHASELIST")
        writer.WriteComment("List each phase defined for the sequence controller")
        writer.WriteComment("Number of phase must be first")
        AddXMLItem(writer, "NumPhases", LastPhase.ToString)

        Dim LCV As Integer
        For LCV = 0 To LastPhase - 1
            WritePhaseInfo(writer, LCV)
        Next 'LCV

        writer.WriteEndElement()
    End Sub 'WritePhaseList()

    Private Sub WritePhaseInfo(ByVal writer As System.Xml.XmlTextWriter, ByVal I As Integer)
        Dim PhaseObj As clsPhase = mPhases(I)

        ' Element names are numbered from 1 (Phase1, Phase2 and so on), matching phase numbers.
        writer.WriteStartElement("Phase" & I + 1)
        AddXMLItem(writer, "PhaseName", PhaseObj.Name)
        AddXMLItem(writer, "PhaseTime", PhaseObj.PhaseTime)
        AddXMLItem(writer, "TriggerLoop", PhaseObj.TrigLoop)
        AddXMLItem(writer, "TriggerValue", PhaseObj.TrigValue)
        AddXMLItem(writer, "TriggerMode", PhaseObj.TrigMode)
        AddXMLItem(writer, "NextPhase", PhaseObj.NextPhase)
        AddXMLItem(writer, "AbortPhase", PhaseObj.AbortPhase)
        WriteOutputPattern(writer, PhaseObj)
        writer.WriteEndElement()
    End Sub 'WritePhaseInfo

    Private Sub WriteOutputPattern(ByVal writer As System.Xml.XmlTextWriter, ByVal ph As clsPhase)
        writer.WriteStartElement("OutputPattern")

        Dim LCV As Integer
        ' One OutMode/OutPct pair is written per sequencer output. Every phase must therefore hold
        ' at least as many entries as there are outputs, which AddOutputs keeps in step.
        For LCV = 1 To UBound(mOutputs) + 1
            AddXMLItem(writer, _
                "OutMode" & LCV, _
                 ph(LCV))
            AddXMLItem(writer, _
                "OutPct" & LCV, _
                 ph.OutPct(LCV))
        Next 'LCV

        writer.WriteEndElement()
    End Sub 'WriteOutputPattern

    Private Sub WriteCurrPhase(ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartElement("STATUS")
        writer.WriteComment("Storage for current phase number.")
        AddXMLItem(writer, "CurrentPhase", mPhaseNum)
        writer.WriteEndElement()
    End Sub 'WriteCurrPhase

    ''' <summary>
    ''' Returns the first phase whose name matches, or Nothing if none does.
    ''' </summary>
    Public Function GetPhaseByName(ByVal Name As String) As clsPhase
        GetPhaseByName = Nothing
        Dim LCV As Integer
        For LCV = 0 To UBound(mPhases)
            If mPhases(LCV).Name = Name Then
                GetPhaseByName = mPhases(LCV)
                Exit For
            End If 'If..Then
        Next 'LCV
    End Function 'GetPhaseByName

    ''' <summary>
    ''' Returns the first output whose name matches, or Nothing if none does.
    ''' </summary>
    Public Function GetOutDevByName(ByVal Name As String) As clsOutputCtrl
        GetOutDevByName = Nothing
        Dim LCV As Integer
        For LCV = 0 To UBound(mOutputs)
            If mOutputs(LCV).Name = Name Then
                GetOutDevByName = mOutputs(LCV)
                Exit For
            End If 'If..Then
        Next 'LCV
    End Function 'GetOutDevByName

    Public Sub CancelMaintMode()
        Dim LCV As Integer
        For LCV = 0 To UBound(mOutputs)
            mOutputs(LCV).MaintMode = 0
        Next 'LCV
    End Sub 'CancelMaintMode

    ''' <summary>
    ''' True as soon as any output has a MaintMode above 0.
    ''' </summary>
    Public Function IsMaintMode() As Boolean
        Dim LCV As Integer
        For LCV = 0 To UBound(mOutputs)
            If mOutputs(LCV).MaintMode > 0 Then
                Return True
            End If
        Next 'LCV
        Return False
    End Function 'IsMaintMode

    ''' <summary>
    ''' Only grows the list, and existing outputs are kept by ReDim Preserve. For example, with 4
    ''' outputs and LastDevNum 6, indexes 4 and 5 are created. Every phase is widened to the same
    ''' count.
    ''' </summary>
    Public Sub AddOutputs(ByVal LastDevNum As Integer)
        ' Increase the number if output devices as needed for LastDevNum.
        Dim LCV As Integer
        Dim PhaseLCV As Integer
        Dim lastIndex As Integer = UBound(mOutputs) + 1
        If LastDevNum > lastIndex Then
            ReDim Preserve mOutputs(LastDevNum - 1)
            For LCV = lastIndex To LastDevNum - 1
                mOutputs(LCV) = New clsOutputCtrl
            Next 'LCV

            For PhaseLCV = 0 To UBound(mPhases)
                mPhases(PhaseLCV).AddOutputs(LastDevNum)
            Next 'PhaseLCV
        End If
    End Sub 'AddOutputs

    ''' <summary>
    ''' Only grows the list. New phases are sized to the current output count, so their output
    ''' patterns line up with mOutputs.
    ''' </summary>
    Public Sub AddPhases(ByVal LastPhaseNum As Integer)
        ' Increase the number if phases as needed for LastPhaseNum.
        Dim LCV As Integer
        Dim lastIndex As Integer = UBound(mPhases) + 1
        If LastPhaseNum > lastIndex Then
            ReDim Preserve mPhases(LastPhaseNum - 1)
            For LCV = lastIndex To LastPhaseNum - 1
                mPhases(LCV) = New clsPhase(UBound(mOutputs) + 1)
            Next 'LCV
        End If
    End Sub 'AddPhases

    Public ReadOnly Property GetNumOutputs() As Integer
        Get
            Return UBound(mOutputs) + 1
        End Get
    End Property 'GetNumOutputs

    Public ReadOnly Property GetNumPhases() As Integer
        Get
            Return UBound(mPhases) + 1
        End Get
    End Property 'GetNumPhases

End Class 'clsSequencer
