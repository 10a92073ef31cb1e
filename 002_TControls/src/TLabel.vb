' A label that draws itself into its parent TForm's shared off-screen bitmap rather than straight
' to the screen. Each property setter stores its value and then calls Render, which repaints the
' label's rectangle of that buffer. Render first draws the matching region of the background
' image, or a BackColor fill, and then draws the text at an aligned offset. OnPaint only copies
' that rectangle from the buffer to the screen, and background painting is suppressed so nothing
' draws over it. The parent must be a TForm, and SuspendRender lets callers batch several changes
' into one render.
Imports System.Windows.Forms

Public Class TLabel
    Inherits System.Windows.Forms.Control

    Dim bg As PictureBox
    Dim dontrender As Boolean = False
    Dim txtalign As ContentAlignment

    Public Property SuspendRender() As Boolean
        Get
            SuspendRender = dontrender
        End Get
        Set(ByVal Value As Boolean)
            dontrender = Value
            If dontrender = False Then
                Render()
                Me.Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Render takes the region of bg.Image that lies at this label's Bounds, so the image is
    ''' treated as covering the parent's whole coordinate space.
    ''' </summary>
    Public Property BackImage() As TPictureBox
        Get
            BackImage = bg
        End Get
        Set(ByVal Value As TPictureBox)
            bg = Value
            Me.Invalidate()
            Render()
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            TextAlign = txtalign
        End Get
        Set(ByVal Value As ContentAlignment)
            txtalign = Value
            Me.Invalidate()
            Render()
        End Set
    End Property

    Public Overloads Property Text() As String
        Get
            Text = MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Overloads Property ForeColor() As Color
        Get
            ForeColor = MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    ''' <summary>
    ''' Moving re-renders at the new bounds but does not invalidate, unlike the other setters.
    ''' </summary>
    Public Overloads Property Location() As Point
        Get
            Location = MyBase.Location
        End Get
        Set(ByVal Value As Point)
            MyBase.Location = Value
            Render()
        End Set
    End Property
    ''' <summary>
    ''' Untyped, so it is Object; Render therefore converts it with CInt.
    ''' </summary>
    Public Overloads Property Left()
        Get
            Left = MyBase.Left
        End Get
        Set(ByVal Value)
            MyBase.Left = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    ''' <summary>
    ''' Returns at once with no parent or while suspended; the cast throws if the parent is not a
    ''' TForm.
    ''' </summary>
    Private Sub Render()
        If Parent Is Nothing Then Exit Sub
        If dontrender = True Then Exit Sub
        Dim gr As Graphics = CType(Parent, TForm).gGx
        Dim b As Boolean = True
        If bg Is Nothing = False Then
            If bg.Image Is Nothing = False Then
                ' Copies the source region equal to Me.Bounds to the same spot; e.g. Bounds
                ' (10,20,50,15) copies source pixels x 10 to 59 and y 20 to 34 to (10,20).
                gr.DrawImage(bg.Image, Me.Bounds.Left, Me.Bounds.Top, Me.Bounds, GraphicsUnit.Pixel)
                b = False
            End If
        End If
        If b Then
            Using br As New SolidBrush(BackColor)
                gr.FillRectangle(br, CInt(Left), Top, Width, Height)
            End Using
        End If
        Dim p As Point
        Dim s As Size
        ' The background is always refreshed, but text is drawn only while the label is visible.
        If Text Is Nothing = False And Visible = True Then
            Dim f As SizeF = gr.MeasureString(Text, Font)
            s = New System.Drawing.Size(CInt(f.Width()), CInt(f.Height()))
            ' p is an offset inside the label; adding Bounds.Left/Top turns it into buffer
            ' coordinates.
            p = GetLocationFromContentAlignment(txtalign, s)
            Using br As New SolidBrush(ForeColor)
                gr.DrawString(Text, Font, br, Me.Bounds.Left + p.X, Me.Bounds.Top + p.Y)
            End Using
        End If
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The clip rectangle is in control coordinates, so it is shifted by Bounds to read the
        ' same pixels from the form buffer; e.g. clip (0,0,40,10) on a label at Left 10 reads
        ' buffer (10, Top, 40, 10).
        Dim gBuf As Bitmap = CType(Parent, TForm).gBuf
        If CType(Parent, TForm).SuspendPaint = True Then Exit Sub
        e.Graphics.DrawImage(gBuf, e.ClipRectangle, _
            New Rectangle(Me.Bounds.Left + e.ClipRectangle.Left, Me.Bounds.Top + e.ClipRectangle.Top, _
            e.ClipRectangle.Width, e.ClipRectangle.Height), _
            GraphicsUnit.Pixel)
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' ignore render from any other process
    End Sub
    ''' <summary>
    ''' Only X is set and Y stays 0; any alignment except the three top ones falls through to (0,0)
    ''' with no margin. With Width 100 and text 40 wide: TopLeft gives 2, TopRight gives 100-40-2 =
    ''' 58, and TopCenter gives 50-20 = 30, using floating division rounded on assignment.
    ''' </summary>
    Private Function GetLocationFromContentAlignment(ByVal alignment As ContentAlignment, ByVal sizeContent As Size) As Point
        Dim pAlignmentStart As New Point(0, 0)
        Dim margin As Byte = 2

        Select Case alignment
            Case ContentAlignment.TopLeft
                pAlignmentStart.X = pAlignmentStart.X + margin
            Case ContentAlignment.TopRight
                pAlignmentStart.X = pAlignmentStart.X + (Width - sizeContent.Width - margin)
            Case ContentAlignment.TopCenter
                pAlignmentStart.X = pAlignmentStart.X + (Width / 2 - sizeContent.Width / 2)
        End Select
        Return pAlignmentStart
    End Function
End Class
