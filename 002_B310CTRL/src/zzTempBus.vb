' TEMPORARY: removed when clsB310ControlBus's real part lands
Partial Public Class clsB310ControlBus
    Sub OpenComm()
    End Sub
    Sub SetUnitID()
    End Sub
    Sub GetModInfo()
    End Sub
    Sub GetInputs()
    End Sub
    Sub SetOutputs()
    End Sub
End Class
