Option Strict Off
Option Explicit On

Imports DORVONIA.QUAVOVEXController

''' <summary>
''' A synoptic gauge: the loop's name and mode on top, its value (PV) and setpoint (SP) below.
''' A click anywhere on it raises CtrlClick as well as Click.
''' </summary>
Public Class SynLoop
    Inherits System.Windows.Forms.UserControl

    Private msLpName As String = "Loop"
    Private miLpNum As Integer = -1
    ''' <summary>
    ''' Mode starts at -1 and goes unchanged to ModeText when painting.
    ''' </summary>
    Private miMode As Integer = -1
    ''' <summary>
    ''' PV and SP are held as ready-made text and drawn after a "PV " or "SP " prefix without
    ''' parsing.
    ''' </summary>
    Private msPV As String = "0.0"
    Private msSP As String = "0.0"
    Private miStyle As Integer = 0

    Public Event CtrlClick(ByVal sender As Object)

    Public Property LpName() As String
        Get
            Return msLpName
        End Get
        Set(ByVal Value As String)
            msLpName = Value
        End Set
    End Property

    ''' <summary>
    ''' The loop index the gauge shows, -1 for none.
    ''' </summary>
    Public Property LpNum() As Integer
        Get
            Return miLpNum
        End Get
        Set(ByVal Value As Integer)
            miLpNum = Value
        End Set
    End Property

    Public Property Mode() As Integer
        Get
            Return miMode
        End Get
        Set(ByVal Value As Integer)
            ' A new value appears only on the next repaint, because the setter does not invalidate
            ' the control.
            miMode = Value
        End Set
    End Property

    Public Property PV() As String
        Get
            Return msPV
        End Get
        Set(ByVal Value As String)
            msPV = Value
        End Set
    End Property

    Public Property SP() As String
        Get
            Return msSP
        End Get
        Set(ByVal Value As String)
            msSP = Value
        End Set
    End Property

    Public Property Style() As Integer
        Get
            Return miStyle
        End Get
        Set(ByVal Value As Integer)
            miStyle = Value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        ' CtrlClick passes the gauge itself as sender, so one handler can serve several gauges and
        ' read LpNum from the sender.
        RaiseEvent CtrlClick(Me)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Right As New StringFormat
        ' Far alignment right-aligns the mode and SP text inside rectangles that end 3 pixels
        ' short of the right edge.
        Right.Alignment = StringAlignment.Far
        MyBase.OnPaint(e)
        e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
        e.Graphics.DrawString(msLpName, Font, Brushes.Black, 3, 3)
        ' The top row is 16 high at y 3, so with Width 100 the mode text ends at x 97, matching
        ' the name's 3-pixel left inset.
        e.Graphics.DrawString(ModeText(miMode), Font, Brushes.Blue, New RectangleF(0, 3, Width - 3, 16), Right)
        ' The second row sits at y 23 and ends at y 39, so a Height of at least 40 shows both rows
        ' whole.
        e.Graphics.DrawString("PV " & msPV, Font, Brushes.Black, 3, 23)
        e.Graphics.DrawString("SP " & msSP, Font, Brushes.Black, New RectangleF(0, 23, Width - 3, 16), Right)
    End Sub

End Class
