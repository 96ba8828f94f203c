' TEMPORARY: removed when ScadaPort's Save calls land in ScadaPort.vb
Partial Module ScadaPort
    Sub SaveDBValue(a As Object, b As Integer, c As String, d As String, e As Boolean)
    End Sub
    Sub SaveControlIniValue(a As Object, c As String, d As String)
    End Sub
    Sub SaveCalibrationValue(a As Object, b As String, c As String, d As String)
    End Sub
End Module
