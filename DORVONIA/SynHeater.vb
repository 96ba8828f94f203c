Option Strict Off
Option Explicit On

''' <summary>
''' The synoptic heater pad under the vessel: red when Mode is 1 (heating), grey otherwise.
''' </summary>
Public Class SynHeater
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Any Mode other than 1 draws the pad grey, and the default 0 does too.
    ''' </summary>
    Private miMode As Integer = 0

    Public Property Mode() As Integer
        Get
            Return miMode
        End Get
        Set(ByVal Value As Integer)
            miMode = Value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If miMode = 1 Then
            ' The pad is the bottom 12 pixels: with Height 40 it starts at y 28, and the outline
            ' at Width-1 stays inside the control.
            e.Graphics.FillRectangle(Brushes.OrangeRed, 0, Height - 12, Width - 1, 11)
        Else
            e.Graphics.FillRectangle(Brushes.LightGray, 0, Height - 12, Width - 1, 11)
        End If
        e.Graphics.DrawRectangle(Pens.Black, 0, Height - 12, Width - 1, 11)
    End Sub

End Class
