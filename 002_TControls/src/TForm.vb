Imports System

''' <summary>
''' Form that owns a screen-sized back buffer. Child TLabel and TPictureBox controls draw into it
''' and copy their own area back from it when painting.
''' </summary>
Public Class TForm
    Inherits System.Windows.Forms.Form
    Public gGx As Graphics
    Public gBuf As Bitmap
    Private prevpaint As Boolean = False

    Public Property SuspendPaint() As Boolean
        Get
            SuspendPaint = prevpaint
        End Get
        Set(ByVal Value As Boolean)
            prevpaint = Value
        End Set
    End Property
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' While SuspendPaint is true, the form skips both its own paint and its background paint.
        If prevpaint = False Then MyBase.OnPaint(e)
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If prevpaint = False Then MyBase.OnPaintBackground(e)
    End Sub

    Public Sub New()
        gBuf = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        gGx = Graphics.FromImage(gBuf)
    End Sub
    ''' <summary>
    ''' Replaces the buffer with a new blank one at the current screen size, releasing the old one.
    ''' Children must render again to refill it.
    ''' </summary>
    Public Sub ReInit()
        gGx.Dispose()
        gBuf.Dispose()
        gBuf = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        gGx = Graphics.FromImage(gBuf)
    End Sub
End Class
