Option Strict On
Option Explicit On 
Imports System.Threading
Imports System.IO
Imports System.Globalization
Imports System.Configuration

''' -----------------------------------------------------------------------------
''' Project	 : B310CTRL
''' Module	 : ScadaPort
''' 
''' -----------------------------------------------------------------------------
Module ScadaPort
    ''' <summary>
    ''' Shared port object for the module's callers; nothing in this module assigns it.
    ''' </summary>
    Friend mSCADAPort As clsSCADAPort
    Friend mEdgePortMutex As Mutex = Nothing

    ''' <summary>
    ''' One lock covers all three Save methods. Each INI write reads the whole file and then
    ''' rewrites it, so two writes must never interleave. The lock also guards mDBBatch.
    ''' </summary>
    Private mSaveLock As New Object
    ''' <summary>
    ''' Pending {section, key, value} triples. The batch is not tied to one controller: every queued
    ''' entry is written to the board.ini of the controller passed on the call with LastOfBatch
    ''' True.
    ''' </summary>
    Private mDBBatch As New List(Of String())

    ''' <summary>
    ''' Stores a loop field in section [Loop&lt;LoopIndex&gt;] of the unit's board.ini. Values are
    ''' collected until a call with LastOfBatch True, which writes the whole batch at once.
    ''' </summary>
    Friend Sub SaveDBValue(ByVal Controller As clsB310Controller, ByVal LoopIndex As Integer, ByVal Field As String, ByVal Value As Object, ByVal LastOfBatch As Boolean)
        Try
            SyncLock mSaveLock
                ' LoopIndex 3 gives section "Loop3". The invariant culture writes 1.5 as "1.5" on
                ' every machine, never "1,5".
                mDBBatch.Add(New String() {"Loop" & CStr(LoopIndex), Field, Convert.ToString(Value, CultureInfo.InvariantCulture)})
                If LastOfBatch Then
                    ' The Finally clears the batch even when the write throws. A failed batch is
                    ' dropped rather than carried into the next one, and the exception goes on to
                    ' the outer Catch.
                    Try
                        WriteIniValues(UnitFile(Controller, "board.ini"), mDBBatch)
                    Finally
                        mDBBatch.Clear()
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            ' Errors are only logged, never rethrown, so a caller cannot tell that a save failed.
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores a key in the [Control] section of the unit's board.ini.
    ''' </summary>
    Friend Sub SaveControlIniValue(ByVal Controller As clsB310Controller, ByVal Key As String, ByVal Value As Object)
        Try
            SyncLock mSaveLock
                ' Written at once as a one-entry list. Entries already queued in mDBBatch are not
                ' flushed here.
                WriteIniValues(UnitFile(Controller, "board.ini"), New List(Of String()) From {New String() {"Control", Key, Convert.ToString(Value, CultureInfo.InvariantCulture)}})
            End SyncLock
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores a key in section [Section] of the unit's calibration.ini.
    ''' </summary>
    Friend Sub SaveCalibrationValue(ByVal Controller As clsB310Controller, ByVal Section As String, ByVal Key As String, ByVal Value As Object)
        Try
            SyncLock mSaveLock
                WriteIniValues(UnitFile(Controller, "calibration.ini"), New List(Of String()) From {New String() {Section, Key, Convert.ToString(Value, CultureInfo.InvariantCulture)}})
            End SyncLock
        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString() & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' &lt;SettingsFolder&gt;/Unit&lt;N&gt;/FileName; SettingsFolder is the appSetting of that name, "Settings" by default.
    ''' </summary>
    Private Function UnitFile(ByVal Controller As clsB310Controller, ByVal FileName As String) As String
        ' AppSettings returns Nothing for a missing key. A relative folder resolves against the
        ' working directory, so with no setting, controller 2 maps to Settings\Unit2\board.ini.
        Dim sFolder As String = ConfigurationManager.AppSettings("SettingsFolder")
        If String.IsNullOrEmpty(sFolder) Then sFolder = "Settings"
        Return Path.Combine(Path.Combine(sFolder, "Unit" & CStr(Controller.ControllerNumber)), FileName)
    End Function

    ''' <summary>
    ''' Sets each {Section, Key, Value} in the INI file, keeping all other lines. Missing folder,
    ''' file, section or key are created.
    ''' </summary>
    Private Sub WriteIniValues(ByVal FileName As String, ByVal Values As List(Of String()))
        ' The whole file is held in memory and rewritten in full on every call.
        Dim Lines As New List(Of String)
        If File.Exists(FileName) Then
            Lines.AddRange(File.ReadAllLines(FileName))
        Else
            Dim sDir As String = Path.GetDirectoryName(FileName)
            ' GetDirectoryName gives "" for a bare file name, and no folder is created in that
            ' case.
            If sDir <> "" Then Directory.CreateDirectory(sDir)
        End If
        For Each Entry As String() In Values
            ' Each entry rescans the current Lines. A section or key added by an earlier entry of
            ' the same batch is therefore found by later entries, with no duplicates.
            Dim iSection As Integer = -1
            Dim iInsert As Integer = 0
            Dim bDone As Boolean = False
            For i As Integer = 0 To Lines.Count - 1
                Dim sLine As String = Lines(i).Trim()
                If sLine.StartsWith("[") Then
                    ' Scanning stops at the first header after the matched section. Only the first
                    ' section of that name is searched, and the key is never looked for in a later
                    ' duplicate.
                    If iSection >= 0 Then Exit For
                    If String.Equals(sLine, "[" & Entry(0) & "]", StringComparison.OrdinalIgnoreCase) Then
                        iSection = i
                        iInsert = i + 1
                    End If
                ElseIf iSection >= 0 Then
                    ' iInsert follows the last non-blank line of the section, so a new key goes
                    ' before trailing blank lines. For "[Loop1]", "a=1", "", "[Loop2]", the insert
                    ' index is 2, just before the blank line.
                    If sLine <> "" Then iInsert = i + 1
                    Dim iEq As Integer = sLine.IndexOf("="c)
                    ' iEq > 0 skips lines with no "=" and lines starting with "=". Keys are
                    ' trimmed and compared ignoring case.
                    If iEq > 0 AndAlso String.Equals(sLine.Substring(0, iEq).Trim(), Entry(1), StringComparison.OrdinalIgnoreCase) Then
                        ' Only the first matching key is replaced. The line is rebuilt from the
                        ' key spelling passed in, so the old casing and spacing around "=" are
                        ' lost.
                        Lines(i) = Entry(1) & "=" & Entry(2)
                        bDone = True
                        Exit For
                    End If
                End If
            Next
            If Not bDone Then
                If iSection < 0 Then
                    ' A missing section is appended at the end of the file, followed by its one
                    ' key.
                    Lines.Add("[" & Entry(0) & "]")
                    Lines.Add(Entry(1) & "=" & Entry(2))
                Else
                    Lines.Insert(iInsert, Entry(1) & "=" & Entry(2))
                End If
            End If
        Next
        ' File.WriteAllLines uses UTF-8 by default, so the file is rewritten in UTF-8 whatever
        ' encoding it was read in.
        File.WriteAllLines(FileName, Lines.ToArray())
    End Sub

End Module
