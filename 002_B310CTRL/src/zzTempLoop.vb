' TEMPORARY: removed when clsB310Loop's real part lands
Partial Public Class clsB310Loop
    Function AssignInputDev(a As Integer, b As Integer, c As InType) As Boolean
    End Function
    Function AssignOutputDevA(a As Integer, b As Integer, c As OutType) As Boolean
    End Function
    Function AssignOutputDevB(a As Integer, b As Integer, c As OutType) As Boolean
    End Function
    Function AssignAuxOutDev(a As Integer, b As Integer, c As OutType) As Boolean
    End Function
    Sub ScaleInput()
    End Sub
    Sub Control()
    End Sub
    Sub SendOutputs()
    End Sub
End Class
