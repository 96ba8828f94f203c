Partial Public Class clsSequencer
    Sub ReadSeqConfig(f As String)
    End Sub
End Class
