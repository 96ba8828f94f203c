Imports B310CTRL
Imports SequenceController

''' <summary>
''' Example: loads a sequence file onto unit 0 of the control bus (COM1), starts it and lets the
''' controller's control pass tick it once a second, printing the phase and the outputs' SPWM
''' duty on the hardware module. The sequence saves its current phase back to the file.
''' Usage: SeqExample.exe [sequence file] [seconds]
''' </summary>
Module SeqExample

    Function Main(ByVal args() As String) As Integer
        Dim SeqFile As String = "SeqExample.xml"
        Dim Seconds As Integer = 32
        If args.Length > 0 Then SeqFile = args(0)
        If args.Length > 1 Then Seconds = CInt(args(1))

        Dim Bus As New clsB310ControlBus(1, 9600)
        Try
            Dim LCV As Integer
            For LCV = 1 To 100
                If Bus(0).Active Then Exit For
                System.Threading.Thread.Sleep(100)
            Next 'LCV
            If Not Bus(0).Active Then
                Console.WriteLine("Unit 0 did not answer on the control bus.")
                Return 1
            End If

            Dim Seq As New clsSequencer(Bus(0), SeqFile)
            Console.WriteLine("Loaded " & SeqFile & ": " & Seq.GetNumPhases & " phases, " & Seq.GetNumOutputs & " outputs, phase " & Seq.CurrentPhase)
            Bus(0).SeqCtrlr = Seq
            Seq.Start()
            ' The sequencer waits 20 seconds of ticks after power up before it acts on phases.
            For LCV = 1 To Seconds
                System.Threading.Thread.Sleep(1000)
                Dim Line As String = LCV & "s  phase " & Seq.CurrentPhase
                If Not Seq.Phase(Seq.CurrentPhase) Is Nothing Then
                    Line &= " " & Seq.Phase(Seq.CurrentPhase).Name
                End If
                Line &= "  timer " & Seq.CurrentPhaseTimer
                Dim OutNum As Integer
                Dim Pct As Single
                For OutNum = 1 To Seq.GetNumOutputs
                    ' A channel never written has period 0, which gives NaN.
                    Pct = Bus(0).HdwModules(Seq(OutNum).OutMod).GetSPWMOutPct(Seq(OutNum).OutDev)
                    If Single.IsNaN(Pct) Then Pct = 0
                    Line &= "  " & Seq(OutNum).Name & " " & Format(Pct, "0") & "%"
                Next 'OutNum
                Console.WriteLine(Line)
            Next 'LCV
            Bus(0).SeqCtrlr = Nothing
        Finally
            Bus.Dispose()
        End Try
        Return 0
    End Function

End Module
