Option Strict Off
Option Explicit On

Namespace My

    ''' <summary>
    ''' The program's start: StartController sets the controller going before the main window
    ''' opens; closing the main window ends the program and disposes the control bus.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DORVONIA.MainForm
        End Sub

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            StartController()
        End Sub

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
            If goCtrlBus IsNot Nothing Then goCtrlBus.Dispose()
        End Sub

    End Class

End Namespace
