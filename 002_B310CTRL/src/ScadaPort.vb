Option Strict On
Option Explicit On 
Imports System.Threading

''' -----------------------------------------------------------------------------
''' Project	 : B310CTRL
''' Module	 : ScadaPort
''' 
''' -----------------------------------------------------------------------------
Module ScadaPort
    Friend mSCADAPort As clsSCADAPort
    Friend mEdgePortMutex As Mutex = Nothing

End Module
