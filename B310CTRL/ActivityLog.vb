' Exposes one shared event logger to all code in this assembly.
Option Explicit On
Option Strict On
Friend Module ActivityLog

    ''' <summary>
    ''' Stays Nothing until assigned, so it must be set before use.
    ''' </summary>
    Public Logger As clsQUAVOVEXEventLogger

End Module
