Option Strict Off
Option Explicit On

''' <summary>
''' A synoptic pump: green when Mode is 1 (running), grey otherwise. A click raises CtrlClick.
''' </summary>
Public Class SynPump
    Inherits System.Windows.Forms.UserControl

    Private miMode As Integer = 0

    Public Event CtrlClick(ByVal sender As Object)

    Public Property Mode() As Integer
        Get
            Return miMode
        End Get
        Set(ByVal Value As Integer)
            miMode = Value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        ' CtrlClick carries only the sender and is raised after the base Click handling.
        RaiseEvent CtrlClick(Me)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If miMode = 1 Then
            ' The circle is Height-3 across, 4 from the left and 1 from the top, so with Height 20
            ' it spans x 4 to 21 and needs Width of at least Height+2.
            e.Graphics.FillEllipse(Brushes.LimeGreen, 4, 1, Height - 3, Height - 3)
        Else
            e.Graphics.FillEllipse(Brushes.LightGray, 4, 1, Height - 3, Height - 3)
        End If
        e.Graphics.DrawEllipse(Pens.Black, 4, 1, Height - 3, Height - 3)
    End Sub

End Class
