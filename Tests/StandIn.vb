Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports B310CTRL

''' <summary>
''' Test helper: a control bus on the hardware-module stand-in (stubs/B310Modules).
'''   Using s As New StandIn("unit0=0,1,3")   ' settings lines (";" or newline); waits until Bus(0).Active
'''       s.Bus(0)(0).RTDCount ...            ' the bus as the program uses it
'''       s.SetInput(0, 0, 52, 18)             ' input bytes of unit 0's module slot 0
'''       s.SetSetting("mute.0.0", "1")        ' any settings key (see stubs/B310Modules/README.md)
'''       s.ReadOutputs(0, 0)                  ' output bytes slot 0 of unit 0 was last sent, or Nothing
'''       StandIn.WaitFor(Function() ...)      ' polls a condition, True when met within the time
''' It starts bin/B310Modules.exe under mono on a free loopback port with the settings in a temp
''' folder, sets B310_COM_TCP_BASE so that COM1 leads there, and constructs clsB310ControlBus(1,
''' 38400) with a 250 ms CtrlBusRefreshTime. Dispose disposes the bus, ends the stand-in and
''' deletes the folder. Slots are the bus's module indexes (0 base power ... 8-11 TMFC); units are
''' the ones the settings file gives the modules (a renumber keeps the names).
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Bus As clsB310ControlBus
    Public ReadOnly Folder As String
    Private moProcess As Process
    Private ReadOnly moSettings As New Dictionary(Of String, String)

    Public Sub New(ByVal sSettings As String, Optional ByVal bWaitActive As Boolean = True)
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        Dim liPort As Integer
        loListener.Start()
        liPort = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()
        Folder = Path.Combine(Path.GetTempPath(), "b310standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For Each sLine As String In sSettings.Split(New Char() {ChrW(10), ";"c}, StringSplitOptions.RemoveEmptyEntries)
            moSettings(sLine.Substring(0, sLine.IndexOf("=")).Trim()) = sLine.Substring(sLine.IndexOf("=") + 1).Trim()
        Next
        WriteSettings()
        Dim loStart As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "B310Modules.exe") & """ " & liPort & " """ & Path.Combine(Folder, "settings.txt") & """")
        loStart.UseShellExecute = False
        loStart.RedirectStandardOutput = True
        moProcess = Process.Start(loStart)
        ' The stand-in prints one line once it listens.
        moProcess.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("B310_COM_TCP_BASE", CStr(liPort - 1))
        Bus = New clsB310ControlBus(1, 38400)
        Bus.CtrlBusRefreshTime = 250
        ' Bounded past a second info scan (60 ticks), should a busy machine miss the first.
        If bWaitActive AndAlso Not WaitFor(Function() Bus(0).Active, 25000) Then
            Dispose()
            Throw New TimeoutException("controller 0 did not go active on the stand-in")
        End If
    End Sub

    Public Sub SetSetting(ByVal sKey As String, ByVal sValue As String)
        moSettings(sKey) = sValue
        WriteSettings()
    End Sub

    Public Sub SetInput(ByVal iUnit As Integer, ByVal iSlot As Integer, ByVal ParamArray abValues() As Byte)
        SetSetting("in." & iUnit & "." & iSlot, String.Join(",", abValues))
    End Sub

    Public Function ReadOutputs(ByVal iUnit As Integer, ByVal iSlot As Integer) As Byte()
        Dim sFile As String = Path.Combine(Folder, "outputs.txt")
        Try
            For Each sLine As String In File.ReadAllLines(sFile)
                If sLine.StartsWith(iUnit & "." & iSlot & "=") Then
                    Return Array.ConvertAll(sLine.Substring(sLine.IndexOf("=") + 1).Split(","c), Function(s) CByte(s))
                End If
            Next
        Catch ex As IOException
            ' Not written yet, or being replaced.
        End Try
        Return Nothing
    End Function

    Public Shared Function WaitFor(ByVal oCondition As Func(Of Boolean), Optional ByVal iTimeoutMs As Integer = 10000) As Boolean
        Dim loWatch As Stopwatch = Stopwatch.StartNew()
        Do
            If oCondition() Then Return True
            Threading.Thread.Sleep(50)
        Loop While loWatch.ElapsedMilliseconds < iTimeoutMs
        Return oCondition()
    End Function

    Private Sub WriteSettings()
        Dim sFile As String = Path.Combine(Folder, "settings.txt")
        Dim loLines As New List(Of String)
        For Each loPair As KeyValuePair(Of String, String) In moSettings
            loLines.Add(loPair.Key & "=" & loPair.Value)
        Next
        ' Replaced whole, so the stand-in never reads half a file.
        File.WriteAllLines(sFile & ".tmp", loLines)
        If File.Exists(sFile) Then File.Delete(sFile)
        File.Move(sFile & ".tmp", sFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Bus IsNot Nothing Then Bus.Dispose()
        If moProcess IsNot Nothing Then
            If Not moProcess.HasExited Then moProcess.Kill()
            moProcess.WaitForExit(5000)
            moProcess.Dispose()
            moProcess = Nothing
        End If
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
