Partial Public Class clsSequencer

    ''' <summary>
    ''' Reads back a file written by WriteSeqConfig: the output list, the phase list with each
    ''' phase's output pattern, and the current phase. The file name is kept in mSeqFile so that
    ''' Start, Abort and phase changes save back to it. A list whose count is missing or below 1
    ''' stays Nothing, which New reports as an invalid file.
    ''' </summary>
    Sub ReadSeqConfig(ByVal SeqCfgFile As String)
        Dim reader As System.Xml.XmlTextReader = Nothing
        Dim OutIdx As Integer = 0
        Dim PhaseIdx As Integer = 0

        mSeqFile = SeqCfgFile
        Try
            reader = New System.Xml.XmlTextReader(SeqCfgFile)
            Do While reader.Read()
                If reader.NodeType = System.Xml.XmlNodeType.Element Then
                    ' Output1.. and Phase1.. are numbered from 1, as WriteOutputDevice and
                    ' WritePhaseInfo name them. OutputPattern does not match "Output#*".
                    If reader.Name Like "Output#*" Then
                        OutIdx = CInt(Mid(reader.Name, 7)) - 1
                    ElseIf reader.Name Like "Phase#*" Then
                        PhaseIdx = CInt(Mid(reader.Name, 6)) - 1
                    ElseIf reader.Name = "item" Then
                        ReadXMLItem(reader.GetAttribute("key"), reader.GetAttribute("value"), OutIdx, PhaseIdx)
                    End If
                End If
            Loop
        Catch exx As Exception
            MsgBox(exx.ToString)
        End Try
        If Not reader Is Nothing Then
            reader.Close()
        End If
    End Sub 'ReadSeqConfig

    ''' <summary>
    ''' Stores one item written by AddXMLItem. Numbers were written as text in the current culture,
    ''' so they are read back with CInt and CSng, which use the same culture. Keys not used by the
    ''' sequencer (date, version) are skipped.
    ''' </summary>
    Private Sub ReadXMLItem(ByVal key As String, ByVal value As String, _
                            ByVal OutIdx As Integer, ByVal PhaseIdx As Integer)
        Dim LCV As Integer
        Select Case key
            Case "NumOutputs"
                If CInt(value) > 0 Then
                    ReDim mOutputs(CInt(value) - 1)
                    For LCV = 0 To UBound(mOutputs)
                        mOutputs(LCV) = New clsOutputCtrl
                    Next 'LCV
                End If
            Case "OutName"
                mOutputs(OutIdx).Name = value
            Case "Module"
                mOutputs(OutIdx).OutMod = CInt(value)
            Case "Device"
                mOutputs(OutIdx).OutDev = CInt(value)
            Case "CtrlLp"
                mOutputs(OutIdx).CtrlLoop = CInt(value)
            Case "CtrlSP"
                mOutputs(OutIdx).CtrlSP = CSng(value)
            Case "Period"
                mOutputs(OutIdx).Period = CInt(value)
            Case "NumPhases"
                If CInt(value) > 0 Then
                    ' Each phase holds one pattern entry per output, as in New(NumPhases, NumDevices).
                    ReDim mPhases(CInt(value) - 1)
                    For LCV = 0 To UBound(mPhases)
                        If mOutputs Is Nothing Then
                            mPhases(LCV) = New clsPhase(0)
                        Else
                            mPhases(LCV) = New clsPhase(UBound(mOutputs) + 1)
                        End If
                    Next 'LCV
                End If
            Case "PhaseName"
                mPhases(PhaseIdx).Name = value
            Case "PhaseTime"
                mPhases(PhaseIdx).PhaseTime = CInt(value)
            Case "TriggerLoop"
                mPhases(PhaseIdx).TrigLoop = CInt(value)
            Case "TriggerValue"
                mPhases(PhaseIdx).TrigValue = CSng(value)
            Case "TriggerMode"
                mPhases(PhaseIdx).TrigMode = value
            Case "NextPhase"
                mPhases(PhaseIdx).NextPhase = CInt(value)
            Case "AbortPhase"
                mPhases(PhaseIdx).AbortPhase = CInt(value)
            Case "CurrentPhase"
                mPhaseNum = CInt(value)
            Case Else
                ' OutModeN / OutPctN of the phase's OutputPattern, N numbered from 1.
                If key Like "OutMode#*" Then
                    mPhases(PhaseIdx)(CInt(Mid(key, 8))) = value
                ElseIf key Like "OutPct#*" Then
                    mPhases(PhaseIdx).OutPct(CInt(Mid(key, 7))) = CSng(value)
                End If
        End Select
    End Sub 'ReadXMLItem

End Class 'clsSequencer
