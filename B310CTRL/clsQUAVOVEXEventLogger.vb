Option Strict On
Option Explicit On

Imports System.Threading
Imports System.IO

Public Class clsQUAVOVEXEventLogger

#Region " Implementation "

    Public Enum LogTargets
        NONE = 0
        FILE = 1
        DATABASE = 2
        SERVER_EVENT_LOG = 4
        CONSOLE = 8
        ALL = 255
    End Enum

    Public Enum LogType
        NONE = 0
        CRITICAL = 1
        ERR = 2
        WARNING = 4
        INFO = 8
        DEBUG = 16
        OTHER = 32
        ALL = 255
    End Enum

#End Region

#Region " Data "

    Private msDefaultLogFile As String = "C:\QUAVOVEXEventLog.log"
    Private msLogFile As String = ""
    Private msLogHeader As String
    Private miFilterLevel As LogType
    Private mMutex As Mutex

#End Region

#Region " Constructor/Destructor "

    Public Sub New(ByVal LogFile As String, ByVal LogHeader As String)

        Dim ES As StreamWriter

        'Do Some Literal Initializations
        msLogFile = LogFile
        msLogHeader = LogHeader
        ' This is the default severity until FilterLevel is set.
        miFilterLevel = LogType.ERR

        'Need a Default Logfile Argument
        If msLogFile = "" Then
            msLogFile = msDefaultLogFile
        End If

        'Create a New File if We Have to
        Dim FI As New FileInfo(msLogFile)

        'Write Out the Header for the Log.
        If FI.Exists Then
            ES = FI.AppendText
        Else
            ES = New StreamWriter(msLogFile)
        End If

        If Not ES Is Nothing Then
            ' The header is written on every construction, with the time appended directly and no
            ' separator.
            ES.WriteLine(msLogHeader & DateAndTime.Now)
            ES.Close()
        End If

        'Create a new Mutex;
        mMutex = New Mutex

        'Set the ActivityLogger
        ActivityLog.Logger = Me
    End Sub

#End Region

#Region " Properties "

    Public Property FilterLevel() As LogType
        Get
            FilterLevel = miFilterLevel
        End Get

        Set(ByVal Value As LogType)
            miFilterLevel = Value
        End Set
    End Property

#End Region

#Region " New Interface "
    ''' <summary>
    ''' The target must equal FILE or ALL exactly, so a combined value such as FILE Or CONSOLE is
    ''' not written.
    ''' </summary>
    Public Sub LogEvent(ByVal EvType As LogType, ByVal EvTarget As LogTargets, _
                        ByVal Ev As String)
        'Overloaded Version that Deals with a Type and Target.
        Dim LogHD As String
        Dim Rd As StreamReader = Nothing
        Dim ES As StreamWriter = Nothing


        'Check the Type Against the FilterLevel
        If EvType > miFilterLevel Then
            ' Lower values are more severe, so with the default ERR only NONE, CRITICAL and ERR
            ' events are written; ALL (255) passes only when the filter is ALL.
            Exit Sub
        End If

        'Check the Targets, Is This for the File we Care About?
        If (EvTarget = LogTargets.FILE) Or (EvTarget = LogTargets.ALL) Then
            'So we Care About This to log to File
            Try
                If Not mMutex Is Nothing Then
                    'Start with the Log Type in String Format
                    Select Case (EvType)
                        Case LogType.NONE
                            LogHD = "NONE: "
                        Case LogType.CRITICAL
                            LogHD = "CRITICAL: "
                        Case LogType.ERR
                            LogHD = "ERROR: "
                        Case LogType.WARNING
                            LogHD = "WARNING: "
                        Case LogType.DEBUG
                            LogHD = "DEBUG: "
                        Case LogType.INFO
                            LogHD = "INFO: "
                        Case LogType.ALL
                            LogHD = "ALL: "
                        Case LogType.OTHER
                            LogHD = "OTHER: "
                    End Select

                    ' The mutex is unnamed, so it serializes writers within this process only.
                    mMutex.WaitOne()
                    'If the log has grown too large, drop its first half
                    'To make space.
                    Dim FI As New FileInfo(msLogFile)
                    If Not FI.Exists Then
                        ES = FI.CreateText
                    ElseIf FI.Length > 5120000 Then
                        Rd = FI.OpenText()
                        Dim Ln As String
                        Ln = Rd.ReadToEnd()
                        ' Mid is 1-based, so a 10-character log keeps characters 5 to 10. The cut
                        ' can fall inside a line.
                        Ln = Mid(Ln, Len(Ln) \ 2)
                        Rd.Close()
                        ' The whole kept half is held in memory before the file is deleted and
                        ' recreated.
                        FI.Delete()
                        ES = FI.CreateText
                        ES.Write(Ln)
                        ES.WriteLine("CRITICAL: " & DateAndTime.Now & " Event Log reached size limit and was truncated.")
                    Else
                        ES = FI.AppendText
                    End If
                    If Not ES Is Nothing Then
                        'Build up the event entry
                        LogHD &= DateAndTime.Now
                        LogHD &= "  " & Ev
                        'Write it out.
                        ES.WriteLine(LogHD)
                        ES.Close()
                    End If
                    FI = Nothing
                    mMutex.ReleaseMutex()
                End If
            Catch ex As Exception
                ' A failed read or write still lets go of the file (Close releases it even
                ' when its last flush throws).
                Try
                    If Not Rd Is Nothing Then Rd.Close()
                    If Not ES Is Nothing Then ES.Close()
                Catch ex2 As Exception
                End Try
                'We Want to avoid the possible case of a mutex being 
                'locked permanently.
                Try
                    ' If the failure came before WaitOne, this mutex is not owned and ReleaseMutex
                    ' throws, so that exception is swallowed too.
                    mMutex.ReleaseMutex()
                Catch ex2 As Exception
                End Try
            End Try
        End If

    End Sub

#End Region


End Class
