Public Class BuildTests
    <Fact>
    Public Sub LibraryLoads()
        Assert.Equal("B310CTRL", GetType(B310CTRL.clsB310Loop).Assembly.GetName().Name)
    End Sub
End Class
