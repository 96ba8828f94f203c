Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Configuration
Imports B310CTRL

''' <summary>
''' The program's shared state that the screens read: the event log, the control bus, each unit's
''' settings (UnitIni) and its loops (goLoops), and the start's reading of a unit's settings.
''' </summary>
Public Module QUAVOVEXController

    ''' <summary>
    ''' The [Control] values of a unit's board.ini that the screens use.
    ''' </summary>
    Public Structure UnitIniValues
        Public NumTMFCs As Integer
        Public GasMixMode As Integer
    End Structure

    Public goLogger As clsQUAVOVEXEventLogger
    Public goCtrlBus As clsB310ControlBus
    Public UnitIni(3) As UnitIniValues
    ''' <summary>
    ''' goLoops(unit, loop) is loop 0-31 of controller 0-3, filled by SetupUnit.
    ''' </summary>
    Public goLoops(3, 31) As clsB310Loop

    ''' <summary>
    ''' &lt;SettingsFolder&gt;/Unit&lt;N&gt;/FileName; SettingsFolder is the appSetting of that name,
    ''' "Settings" (under the working folder) by default.
    ''' </summary>
    Private Function UnitFile(ByVal Unit As Integer, ByVal FileName As String) As String
        Dim Folder As String = ConfigurationManager.AppSettings("SettingsFolder")
        If Folder = "" Then Folder = "Settings"
        Return Path.Combine(Path.Combine(Folder, "Unit" & Unit), FileName)
    End Function

    ''' <summary>
    ''' Reads a plain INI file into "Section|Key" entries, names compared without case. A missing
    ''' file gives no entries.
    ''' </summary>
    Private Function ReadIni(ByVal FileName As String) As Dictionary(Of String, String)
        Dim Ini As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Section As String = ""
        Dim Ln As String
        Dim Eq As Integer

        If Not File.Exists(FileName) Then Return Ini
        For Each Ln In File.ReadAllLines(FileName)
            Ln = Trim(Ln)
            Eq = InStr(Ln, "=")
            If Ln.StartsWith("[") And Ln.EndsWith("]") Then
                Section = Mid(Ln, 2, Len(Ln) - 2)
            ElseIf Eq > 1 Then
                Ini(Section & "|" & Trim(Left(Ln, Eq - 1))) = Trim(Mid(Ln, Eq + 1))
            End If
        Next
        Return Ini
    End Function

    ''' <summary>
    ''' The text of a key, or DefaultValue when it is missing.
    ''' </summary>
    Private Function IniValue(ByVal Ini As Dictionary(Of String, String), ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Ini.ContainsKey(Section & "|" & Key) Then Return Ini(Section & "|" & Key)
        Return DefaultValue
    End Function

    ''' <summary>
    ''' A number in invariant form (Val), or DefaultValue when the key is missing.
    ''' </summary>
    Private Function IniNum(ByVal Ini As Dictionary(Of String, String), ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Double) As Double
        If Ini.ContainsKey(Section & "|" & Key) Then Return Val(Ini(Section & "|" & Key))
        Return DefaultValue
    End Function

    ''' <summary>
    ''' The program's start: the event log, the control bus on the COM port and baud rate of unit
    ''' 0's board.ini [Control], then unit 0 from its settings.
    ''' </summary>
    Public Sub StartController()
        Dim Board As Dictionary(Of String, String)

        goLogger = New clsQUAVOVEXEventLogger(ConfigurationManager.AppSettings("LogFile"), "DORVONIA started ")
        Board = ReadIni(UnitFile(0, "board.ini"))
        goCtrlBus = New clsB310ControlBus(IniNum(Board, "Control", "CommPort", 1), IniNum(Board, "Control", "Baudrate", 19200))
        SetupUnit(goCtrlBus(0))
    End Sub

    ''' <summary>
    ''' Sets up a unit from its settings: UnitIni from board.ini [Control]; each loop with a
    ''' [Loop&lt;i&gt;] section gets its definition, channels, limits, setpoint, gains and the
    ''' fields the SCADA Save calls write back, then calibration.ini; then the SCADA port, the
    ''' Modbus address and, when SequenceFile names one, the sequencer. A key that is missing keeps
    ''' the loop's own value.
    ''' </summary>
    Public Sub SetupUnit(ByVal Ctrlr As clsB310Controller)
        Dim Unit As Integer = Ctrlr.ControllerNumber
        Dim Board As Dictionary(Of String, String)
        Dim Cal As Dictionary(Of String, String)
        Dim Lp As clsB310Loop
        Dim Sec As String
        Dim SeqFile As String
        Dim i As Integer

        Try
            Board = ReadIni(UnitFile(Unit, "board.ini"))
            Cal = ReadIni(UnitFile(Unit, "calibration.ini"))
            UnitIni(Unit).NumTMFCs = IniNum(Board, "Control", "NumTMFCs", 1)
            UnitIni(Unit).GasMixMode = IniNum(Board, "Control", "GasMixMode", 0)
            Ctrlr.GasMixMode = UnitIni(Unit).GasMixMode

            For i = 0 To 31
                Lp = Ctrlr.Loops(i)
                goLoops(Unit, i) = Lp
                Sec = "Loop" & i
                If Board.ContainsKey(Sec & "|Name") Then
                    Lp.LpName = IniValue(Board, Sec, "Name", "")
                    Lp.LoopType = IniNum(Board, Sec, "Type", Lp.LoopType)
                    Lp.DecimalPlaces = IniNum(Board, Sec, "DecimalPlaces", Lp.DecimalPlaces)
                    Lp.OnModeScale = IniNum(Board, Sec, "OnModeScale", Lp.OnModeScale)
                    If IniNum(Board, Sec, "InputType", 0) <> 0 Then
                        If Not Lp.AssignInputDev(IniNum(Board, Sec, "InputModule", -1), IniNum(Board, Sec, "InputDevice", -1), IniNum(Board, Sec, "InputType", 0)) Then LogError("Loop " & i & ": input channel not assigned")
                    End If
                    If IniNum(Board, Sec, "OutputTypeA", 0) <> 0 Then
                        If Not Lp.AssignOutputDevA(IniNum(Board, Sec, "OutputModuleA", -1), IniNum(Board, Sec, "OutputADevice", -1), IniNum(Board, Sec, "OutputTypeA", 0)) Then LogError("Loop " & i & ": output A channel not assigned")
                    End If
                    If IniNum(Board, Sec, "OutputTypeB", 0) <> 0 Then
                        If Not Lp.AssignOutputDevB(IniNum(Board, Sec, "OutputModuleB", -1), IniNum(Board, Sec, "OutputBDevice", -1), IniNum(Board, Sec, "OutputTypeB", 0)) Then LogError("Loop " & i & ": output B channel not assigned")
                    End If
                    If IniNum(Board, Sec, "AuxOutType", 0) <> 0 Then
                        If Not Lp.AssignAuxOutDev(IniNum(Board, Sec, "AuxOutputModule", -1), IniNum(Board, Sec, "AuxOutputDevice", -1), IniNum(Board, Sec, "AuxOutType", 0)) Then LogError("Loop " & i & ": aux output channel not assigned")
                        Lp.AuxOutAction = IniNum(Board, Sec, "AuxOutAction", Lp.AuxOutAction)
                    End If
                    ' The limits come before the setpoint, which the SetPoint setter clamps to them.
                    Lp.SPHighLimit = IniNum(Board, Sec, "SetpointHighLimit", Lp.SPHighLimit)
                    Lp.SPLowLimit = IniNum(Board, Sec, "SetpointLowLimit", Lp.SPLowLimit)
                    Lp.SetPoint = IniNum(Board, Sec, "Setpoint", Lp.SetPoint)
                    Lp.ABSHighLimit = IniNum(Board, Sec, "ABSHigh", Lp.ABSHighLimit)
                    Lp.ABSLowLimit = IniNum(Board, Sec, "ABSLow", Lp.ABSLowLimit)
                    Lp.PGain = IniNum(Board, Sec, "PGain", Lp.PGain)
                    Lp.IGain = IniNum(Board, Sec, "IGain", Lp.IGain)
                    Lp.DGain = IniNum(Board, Sec, "DGain", Lp.DGain)
                    Lp.DeadBand = IniNum(Board, Sec, "Deadband", Lp.DeadBand)
                    Lp.NormConst = IniNum(Board, Sec, "NormConst", Lp.NormConst)
                    Lp.FilterBand = IniNum(Board, Sec, "FilterBand", Lp.FilterBand)
                    Lp.FilterGain = IniNum(Board, Sec, "FilterGain", Lp.FilterGain)
                    Lp.OutputMult = IniNum(Board, Sec, "OutputMult", Lp.OutputMult)
                    Lp.OutputAction = IniNum(Board, Sec, "OutputAction", Lp.OutputAction)
                    Lp.PWMPeriod = IniNum(Board, Sec, "PWMPeriod", Lp.PWMPeriod)
                    Lp.PumpAssign = IniNum(Board, Sec, "PumpAsgn", Lp.PumpAssign)
                    Lp.CascadeFrom = IniNum(Board, Sec, "CascadeFrom", Lp.CascadeFrom)
                    Lp.CascadeEnable = CBool(IniValue(Board, Sec, "CascadeEnable", CStr(Lp.CascadeEnable)))
                    Lp.CascLinear = CBool(IniValue(Board, Sec, "CascadeLinear", CStr(Lp.CascLinear)))
                    Lp.CascadeOffset = IniNum(Board, Sec, "CascadeOffset", Lp.CascadeOffset)
                    Lp.CascadeGain = IniNum(Board, Sec, "CascadeGain", Lp.CascadeGain)
                    Lp.CascadeLoLim = IniNum(Board, Sec, "CascadeLowLimit", Lp.CascadeLoLim)
                    Lp.CascadeHiLim = IniNum(Board, Sec, "CascadeHighLimit", Lp.CascadeHiLim)
                    Lp.PumpCalFlowRate = IniNum(Board, Sec, "CalFlowRate", Lp.PumpCalFlowRate)
                    Lp.PumpTotalFlowRate = IniNum(Board, Sec, "TotalFlowRate", Lp.PumpTotalFlowRate)
                    If Lp.LoopType = clsB310Loop.LpType.LT_AGIT Then
                        Lp.CascadeLinearity = IniNum(Board, "Control", "DOAgitCascLinearity", Lp.CascadeLinearity)
                        Lp.CascadeLinearity = IniNum(Cal, "CONTROLLER", "DOAgitCascLinearity", Lp.CascadeLinearity)
                    End If
                    ' calibration.ini has a section per loop name.
                    Lp.InputOffset = IniNum(Cal, Lp.LpName, "InputOffset", Lp.InputOffset)
                    Lp.ZeroStandard = IniNum(Cal, Lp.LpName, "ZeroStandard", Lp.ZeroStandard)
                    Lp.CalSpanGain = IniNum(Cal, Lp.LpName, "CalSpanGain", Lp.CalSpanGain)
                    Lp.PumpCalFlowRate = IniNum(Cal, Lp.LpName, "CalFlowRate", Lp.PumpCalFlowRate)
                    Lp.ControlMode = IniNum(Board, Sec, "ControlMode", Lp.ControlMode)
                    Lp.Active = True
                End If
            Next i

            ' The connection comes last: setting it builds the link with the mode and ports set.
            With Ctrlr.SCADAPortObj
                .SCADAMode = IniValue(Board, "Control", "SCADAMode", "Off")
                .SCADATCPPort = IniNum(Board, "Control", "SCADATCPPort", .SCADATCPPort)
                .SCADACommPort = IniNum(Board, "Control", "SCADACommPort", .SCADACommPort)
                .SCADAConnection = IniValue(Board, "Control", "SCADAConnection", "")
            End With
            Ctrlr.ModbusAddress = IniNum(Board, "Control", "ModbusAddress", Ctrlr.ModbusAddress)

            SeqFile = IniValue(Board, "Control", "SequenceFile", "")
            If SeqFile <> "" Then
                Ctrlr.SeqCtrlr = New SequenceController.clsSequencer(Ctrlr, Path.Combine(Path.GetDirectoryName(UnitFile(Unit, "board.ini")), SeqFile))
            End If
        Catch ex As Exception
            LogError(ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The value in Text with loop LpNum's DecimalPlaces; Text as it is when it is no number.
    ''' </summary>
    Public Function FormatDecimal(ByVal Unit As Integer, ByVal LpNum As Integer, ByVal Text As String) As String
        Try
            Return CDbl(Text).ToString("F" & goLoops(Unit, LpNum).DecimalPlaces)
        Catch ex As Exception
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' A control mode as the screens show it: the ContMode name without "CM_", nothing for -1.
    ''' </summary>
    Public Function ModeText(ByVal Mode As Integer) As String
        If Mode < 0 Then Return ""
        Return Replace(CType(Mode, clsB310Loop.ContMode).ToString, "CM_", "")
    End Function

    ''' <summary>
    ''' Places a screen over the main window, below its loop strip, and keeps it above that window.
    ''' </summary>
    Public Sub PositionScreen(ByVal frm As Form)
        frm.StartPosition = FormStartPosition.Manual
        frm.Owner = MainForm
        frm.Location = MainForm.PointToScreen(New Point(0, MainForm.lblGauge.Height))
    End Sub

    Private Sub LogError(ByVal Text As String)
        If goLogger IsNot Nothing Then goLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Text)
    End Sub

End Module
