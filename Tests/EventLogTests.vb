' Tests the event logger's FILE output against a temporary file that each test deletes in its
' Finally block. The first test logs events of several levels to several targets, changing
' FilterLevel part way through, then checks which messages reached the file. The second test
' pre-fills the file past the size limit and checks that the first half is cut off before the new
' event is added. Each test reads the file back whole with File.ReadAllText.
Imports System.IO
Imports B310CTRL

''' <summary>
''' The event log every part writes to: filter level, FILE target and the size cut.
''' </summary>
Public Class EventLogTests

    <Fact>
    Public Sub WritesOnlyFileEventsAtOrAboveTheFilterLevel()
        Dim lsFile As String = Path.GetTempFileName()
        Try
            Dim loLog As New clsQUAVOVEXEventLogger(lsFile, "Test log ")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "info at default level")
            ' From here on, the test expects WARNING and ERR events to reach the file and DEBUG
            ' events to be filtered out.
            loLog.FilterLevel = clsQUAVOVEXEventLogger.LogType.WARNING
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.WARNING, clsQUAVOVEXEventLogger.LogTargets.FILE, "warning to file")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.ALL, "error to all")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "debug filtered")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.CONSOLE, "console only")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE Or clsQUAVOVEXEventLogger.LogTargets.CONSOLE, "combined target")
            loLog.FilterLevel = clsQUAVOVEXEventLogger.LogType.ERR

            Dim lsText As String = File.ReadAllText(lsFile)
            Assert.StartsWith("Test log ", lsText)
            Assert.Contains("WARNING: ", lsText)
            Assert.Contains("warning to file", lsText)
            Assert.Contains("ERROR: ", lsText)
            Assert.Contains("error to all", lsText)
            Assert.DoesNotContain("info at default level", lsText)
            Assert.DoesNotContain("debug filtered", lsText)
            Assert.DoesNotContain("console only", lsText)
            Assert.DoesNotContain("combined target", lsText)
        Finally
            File.Delete(lsFile)
        End Try
    End Sub

    <Fact>
    Public Sub DropsTheFirstHalfOnceTheLogPassesItsSizeLimit()
        Dim lsFile As String = Path.GetTempFileName()
        Try
            ' Six million characters, the first half 'a' and the second 'b'. After one logged
            ' event, the file should hold only the 'b' half, the truncation notice and the new
            ' line, so its length stays between 3,000,000 and 3,100,000.
            File.WriteAllText(lsFile, New String("a"c, 3000000) & New String("b"c, 3000000))
            Dim loLog As New clsQUAVOVEXEventLogger(lsFile, "Test log ")
            loLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "after the cut")

            Dim lsText As String = File.ReadAllText(lsFile)
            Assert.InRange(lsText.Length, 3000000, 3100000)
            Assert.StartsWith("bbb", lsText)
            Assert.Contains("Event Log reached size limit and was truncated.", lsText)
            Assert.EndsWith("after the cut" & Environment.NewLine, lsText)
        Finally
            File.Delete(lsFile)
        End Try
    End Sub

End Class
