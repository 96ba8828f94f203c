Imports System.IO
Imports B310CTRL
Imports SequenceController

''' <summary>
''' Sequence files (WriteSeqConfig / ReadSeqConfig) and sequences run on a controller.
''' </summary>
Public Class SequencerTests

    ''' <summary>
    ''' Outputs V-1, V-2 (CTRL on loop 0 below 30) and P-5A on the Digital I/O module (slot 4),
    ''' SPWM channels 0..2, periods 1000..3000. Phases: 1 Idle START (V-1 OFF), 2 Fill TIME 5
    ''' (V-1 ON 25 %, V-2 CTRL 50 %, P-5A ON 100 %), 3 Heat CVG loop 0 &gt;= 30 (all DEF),
    ''' 4 Dwell ERRL SP - CV &lt;= 2 (V-2 CTRL 50 %), 5 Cool T_AND_CVL 2 s and CV &lt;= 10,
    ''' 6 Wait T_OR_ERRG 100 s or SP - CV &gt;= 20.25, 7 Drain TIME 1. Abort phases 1,7,7,6,6,7,1.
    ''' </summary>
    Private Shared Function BuildSequence() As clsSequencer
        Dim seq As New clsSequencer(5, 2)
        seq.AddPhases(7)
        seq.AddOutputs(3)
        Dim names() As String = {"V-1", "V-2", "P-5A"}
        For i As Integer = 1 To 3
            seq(i).Name = names(i - 1)
            seq(i).OutMod = 4
            seq(i).OutDev = i - 1
            seq(i).Period = 1000 * i
        Next
        seq(2).CtrlLoop = 0
        seq(2).CtrlSP = 30
        Dim ph()() As Object = { _
            New Object() {"Idle", "START", -1, -1, 0, 2, 1}, _
            New Object() {"Fill", "TIME", 5, -1, 0, 3, 7}, _
            New Object() {"Heat", "CVG", -1, 0, 30, 4, 7}, _
            New Object() {"Dwell", "ERRL", -1, 0, 2, 5, 6}, _
            New Object() {"Cool", "T_AND_CVL", 2, 0, 10, 6, 6}, _
            New Object() {"Wait", "T_OR_ERRG", 100, 0, 20.25, 1, 7}, _
            New Object() {"Drain", "TIME", 1, -1, 0, 1, 1}}
        For p As Integer = 1 To 7
            Dim v() As Object = ph(p - 1)
            With seq.Phase(p)
                .Name = v(0) : .TrigMode = v(1) : .PhaseTime = v(2) : .TrigLoop = v(3)
                .TrigValue = v(4) : .NextPhase = v(5) : .AbortPhase = v(6)
            End With
        Next
        seq.Phase(1)(1) = "OFF"
        seq.Phase(2)(1) = "ON" : seq.Phase(2).OutPct(1) = 25
        seq.Phase(2)(2) = "CTRL" : seq.Phase(2).OutPct(2) = 50
        seq.Phase(2)(3) = "ON" : seq.Phase(2).OutPct(3) = 100
        seq.Phase(4)(2) = "CTRL" : seq.Phase(4).OutPct(2) = 50
        Return seq
    End Function

    Private Shared Function NewFile() As String
        Return Path.Combine(Path.GetTempPath(), "seq" & Guid.NewGuid().ToString("N") & ".xml")
    End Function

    ''' <summary>The file text without its date item, which changes from write to write.</summary>
    Private Shared Function FileText(ByVal f As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(f), "key=""date"" value=""[^""]*""", "")
    End Function

    ''' <summary>The phase a restart would read back from the file.</summary>
    Private Shared Function SavedPhase(ByVal f As String) As Integer
        Return New clsSequencer(Nothing, f).CurrentPhase
    End Function

    <Fact>
    Public Sub SequenceFile_RoundTrip_And_FileWithoutSequence()
        Dim f1 As String = NewFile(), f2 As String = NewFile(), f3 As String = NewFile()
        Try
            BuildSequence().WriteSeqConfig(f1)
            Dim seq As New clsSequencer(Nothing, f1)
            Assert.Equal(3, seq.GetNumOutputs)
            Assert.Equal(7, seq.GetNumPhases)
            Assert.Equal("P-5A", seq(3).Name)
            Assert.Equal(30.0F, seq(2).CtrlSP)
            Assert.Equal(3000, seq(3).Period)
            Assert.Equal("T_OR_ERRG", seq.Phase(6).TrigMode)
            Assert.Equal(20.25F, seq.Phase(6).TrigValue)
            Assert.Equal("CTRL", seq.Phase(2)(2))
            Assert.Equal(50.0F, seq.Phase(2).OutPct(2))
            Assert.Equal("Def", seq.Phase(1)(2))
            Assert.Equal(1, seq.CurrentPhase)
            ' Written again, the loaded sequence gives the same file.
            seq.WriteSeqConfig(f2)
            Assert.Equal(FileText(f1), FileText(f2))
            ' The resume phase is the lowest abort phase of phases 2 to N-1 (Drain's 1 is not looked at).
            seq.PwrUpStart()
            Assert.Equal(6, seq.CurrentPhase)

            ' A file without output and phase lists leaves them unset, which New refuses.
            File.WriteAllText(f3, "<SEQUENCE_CONTROLLER_CONFIG><STATUS><item key=""CurrentPhase"" value=""3"" /></STATUS></SEQUENCE_CONTROLLER_CONFIG>")
            seq.ReConfig(f3)
            Assert.Equal(3, seq.CurrentPhase)
            Assert.ThrowsAny(Of Exception)(Function() seq.GetNumOutputs)
            Assert.ThrowsAny(Of Exception)(Function() seq.GetNumPhases)
        Finally
            File.Delete(f1) : File.Delete(f2) : File.Delete(f3)
        End Try
    End Sub

    ''' <summary>
    ''' The sequence loaded onto unit 0 of the stand-in, with loop 0 reading the base power RTD
    ''' (CV = count / 100, SP 40) and the Digital I/O inputs making it unit type 2.
    ''' </summary>
    <Fact>
    Public Sub SequenceRunsOnController()
        Dim f As String = NewFile()
        Try
            Using s As New StandIn("unit0=0,4;in.0.0=208,7;in.0.4=0,0,1")
                Dim c As clsB310Controller = s.Bus(0)
                Dim m4 As clsB310HdwModule = c.HdwModules(4)
                Dim lp As clsB310Loop = c.Loops(0)
                lp.LoopType = clsB310Loop.LpType.LT_TEMP
                lp.CalSpanGain = 0.01F
                lp.SPHighLimit = 100
                lp.SetPoint = 40
                lp.ControlMode = clsB310Loop.ContMode.CM_MANUAL
                Assert.True(lp.AssignInputDev(0, 0, clsB310Loop.InType.IT_RTD))
                lp.Active = True
                Assert.True(StandIn.WaitFor(Function() Math.Abs(lp.CurrValue - 20) < 0.01 And c.UnitType = 2))

                BuildSequence().WriteSeqConfig(f)
                Dim seq As New clsSequencer(c, f)
                ' The power-up delay takes the first 20 s and leaves the outputs untouched.
                seq.TickNSecond(20)
                Assert.True(Single.IsNaN(m4.GetSPWMOutPct(0)))
                seq.TickNSecond(1)
                Assert.Equal(1, seq.CurrentPhase)
                Assert.Equal(0, seq.CurrentPhaseTimer)
                Assert.Equal(0.0F, m4.GetSPWMOutPct(0))              ' Idle: V-1 OFF

                seq.Start()
                Assert.Equal(2, SavedPhase(f))
                seq.TickNSecond(1)                                     ' Fill, 1 of 5 s
                Assert.Equal(2, seq.CurrentPhase)
                Assert.Equal(25.0F, m4.GetSPWMOutPct(0))             ' ON 25 %
                Assert.Equal(50.0F, m4.GetSPWMOutPct(1))             ' CTRL: CV 20 below 30
                Assert.Equal(100.0F, m4.GetSPWMOutPct(2))
                m4.SetSPWM(0, 1000, 500)                               ' overridden: ignored
                Assert.Equal(25.0F, m4.GetSPWMOutPct(0))
                Assert.True(StandIn.WaitFor(Function() s.ReadOutputs(0, 4) IsNot Nothing AndAlso s.ReadOutputs(0, 4)(2) = 250))
                seq.TickNSecond(4)                                     ' TIME -> Heat, all DEF
                Assert.Equal(3, seq.CurrentPhase)
                Assert.Equal(3, SavedPhase(f))
                m4.SetSPWM(0, 1000, 500)                               ' released: taken
                Assert.Equal(50.0F, m4.GetSPWMOutPct(0))

                seq.TickNSecond(5)                                     ' CVG: CV 20 < 30 holds
                Assert.Equal(3, seq.CurrentPhase)
                s.SetInput(0, 0, 172, 13)                              ' CV 35
                Assert.True(StandIn.WaitFor(Function() Math.Abs(lp.CurrValue - 35) < 0.01))
                seq.TickNSecond(1)
                Assert.Equal(4, seq.CurrentPhase)                      ' Dwell
                Assert.Equal(0.0F, m4.GetSPWMOutPct(1))              ' CTRL: CV 35 not below 30
                seq.TickNSecond(1)                                     ' ERRL: 40 - 35 > 2 holds
                Assert.Equal(4, seq.CurrentPhase)
                lp.SetPoint = 36
                seq.TickNSecond(1)
                Assert.Equal(5, seq.CurrentPhase)                      ' Cool

                s.SetInput(0, 0, 32, 3)                                ' CV 8
                Assert.True(StandIn.WaitFor(Function() Math.Abs(lp.CurrValue - 8) < 0.01))
                seq.TickNSecond(1)                                     ' T_AND: CV met, 1 of 2 s
                Assert.Equal(5, seq.CurrentPhase)
                seq.TickNSecond(1)
                Assert.Equal(6, seq.CurrentPhase)                      ' Wait
                lp.SetPoint = 20
                seq.TickNSecond(1)                                     ' T_OR: 20 - 8 < 20.25, 2 of 100 s
                Assert.Equal(6, seq.CurrentPhase)
                lp.SetPoint = 30
                seq.TickNSecond(1)
                Assert.Equal(1, seq.CurrentPhase)
                Assert.Equal(1, SavedPhase(f))

                seq.Start()
                seq.TickNSecond(1)
                seq.Abort()                                            ' Fill aborts to Drain
                Assert.Equal(7, seq.CurrentPhase)
                Assert.Equal(0, seq.CurrentPhaseTimer)
                Assert.Equal(7, SavedPhase(f))
                seq.TickNSecond(1)
                Assert.Equal(1, seq.CurrentPhase)

                ' Maintenance: the temperature loop switched off holds P-5A off (duty 0).
                c.PauseControlThread = True
                Threading.Thread.Sleep(100)
                c.SeqCtrlr = seq
                seq.Start()
                lp.ControlMode = clsB310Loop.ContMode.CM_OFF
                Assert.True(seq.IsMaintMode())
                Assert.Equal(0.0F, m4.GetSPWMOutPct(2))
                seq.TickNSecond(1)                                     ' Fill: P-5A ON held off
                Assert.Equal(0.0F, m4.GetSPWMOutPct(2))
                Assert.Equal(25.0F, m4.GetSPWMOutPct(0))
                lp.ControlMode = clsB310Loop.ContMode.CM_MANUAL
                seq.TickNSecond(1)
                Assert.Equal(100.0F, m4.GetSPWMOutPct(2))

                ' The controller's control pass ticks it on (Fill's 5 s run out).
                c.PauseControlThread = False
                Assert.True(StandIn.WaitFor(Function() seq.CurrentPhase = 3))
                c.SeqCtrlr = Nothing

                ' Reloaded from its file, the sequence drives the module again.
                seq.Abort()                                            ' Heat aborts to Drain
                seq.TickNSecond(1)                                     ' -> Idle: V-1 OFF
                seq.ReConfig(f)
                seq.Start()
                seq.TickNSecond(1)                                     ' Fill: V-1 ON 25 %
                Assert.Equal(2, seq.CurrentPhase)
                Assert.Equal(25.0F, m4.GetSPWMOutPct(0))

                ' Maintenance of an output on a module index the controller lacks sends nothing.
                seq(1).OutMod = 12
                seq(1).MaintMode = 1
                Assert.True(seq.IsMaintMode())
            End Using
        Finally
            File.Delete(f)
        End Try
    End Sub

End Class
