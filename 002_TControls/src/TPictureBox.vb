' A PictureBox that paints from an off-screen bitmap instead of drawing its own background. By
' default it copies its rectangle from the parent TForm's shared buffer; when BlitBackground is
' set, it copies from its own lBuf instead. It holds up to three IImage layers and two text
' strings, each with its own location, alignment, scale and rounded flags or font, color and
' visibility. Most setters store the value and then call Invalidate and Render. The parent must be
' a TForm, and the base PictureBox then draws Image on top of the copied background.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Drawing

Partial Public Class TPictureBox
    Inherits PictureBox
    ''' <summary>
    ''' Alignment choices shared by the image and text layers; none is 0, so it is the default for
    ''' every align field.
    ''' </summary>
    Enum TAlignment
        none = 0
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Dim bg As TPictureBox
    Dim dontrender As Boolean = False
    ''' <summary>
    ''' When true, OnPaint copies from lBuf instead of the form's gBuf.
    ''' </summary>
    Dim blitbg As Boolean = False
    ''' <summary>
    ''' Private bitmap and its Graphics; Dispose releases both only when lBuf is set, so lGx must be
    ''' non-null whenever lBuf is.
    ''' </summary>
    Dim lBuf As Bitmap
    Dim lGx As Graphics

    ''' <summary>
    ''' Exposed read-only through IImage and IImageSize, unlike the second and third layers, which
    ''' have setters.
    ''' </summary>
    Dim iimg As IImage
    Dim iimgloc As Point
    Dim iimgalign As TAlignment
    ''' <summary>
    ''' Scales start at 1. Setting any Scale or Rounded property only stores the value without
    ''' rendering, so the change appears only after another setter or SuspendRender triggers Render.
    ''' </summary>
    Dim iimgscale As Double = 1
    Dim iimground As Boolean = False
    Dim iimgsize As Size

    Dim iimg2 As IImage
    Dim iimg2loc As Point
    Dim iimg2align As TAlignment
    Dim iimg2scale As Double = 1
    Dim iimg2round As Boolean = False

    Dim iimg3 As IImage
    Dim iimg3loc As Point
    Dim iimg3align As TAlignment
    Dim iimg3scale As Double = 1
    Dim iimg3round As Boolean = False

    ''' <summary>
    ''' itext starts empty but itext2 starts as Nothing, so code reading Text2 must allow for
    ''' Nothing.
    ''' </summary>
    Dim itext As String = ""
    ''' <summary>
    ''' Like the scales, visibility flags are stored without triggering a re-render.
    ''' </summary>
    Dim itextvisible As Boolean = True
    Dim itextfont As Font
    Dim itextforecolor As Color = Color.White
    Dim itextloc As Point
    Dim itextalign As TAlignment
    Dim itext2 As String
    Dim itext2visible As Boolean = True
    Dim itext2font As Font
    Dim itext2forecolor As Color = Color.White
    Dim itext2loc As Point
    Dim itext2align As TAlignment

    ''' <summary>
    ''' Invalidate only queues a repaint, so calling it after Render here gives the same painted
    ''' result as the other setters' order.
    ''' </summary>
    Public Property BackImage() As TPictureBox
        Get
            BackImage = bg
        End Get
        Set(ByVal Value As TPictureBox)
            bg = Value
            Render()
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Changing this flag triggers no repaint; the new source is used from the next paint onward.
    ''' </summary>
    Public Property BlitBackground() As Boolean
        Get
            BlitBackground = blitbg
        End Get
        Set(ByVal Value As Boolean)
            blitbg = Value
        End Set
    End Property
    ''' <summary>
    ''' Clearing the flag invalidates and renders, while setting it only records it.
    ''' </summary>
    Public Property SuspendRender() As Boolean
        Get
            SuspendRender = dontrender
        End Get
        Set(ByVal Value As Boolean)
            dontrender = Value
            If dontrender = False Then
                Me.Invalidate()
                Render()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shadows the base Image so that assigning an image also re-renders; OnPaint lets the base
    ''' class draw it.
    ''' </summary>
    Public Overloads Property Image() As Image
        Get
            Image = MyBase.Image
        End Get
        Set(ByVal Value As Image)
            MyBase.Image = Value
            Render()
            Me.Invalidate()
        End Set
    End Property
    Public ReadOnly Property IImage() As IImage
        Get
            IImage = iimg
        End Get
    End Property
    Public Property IImageLocation() As Point
        Get
            IImageLocation = iimgloc
        End Get
        Set(ByVal Value As Point)
            iimgloc = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImageAlignment() As TAlignment
        Get
            IImageAlignment = iimgalign
        End Get
        Set(ByVal Value As TAlignment)
            iimgalign = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImageScale() As Double
        Get
            IImageScale = iimgscale
        End Get
        Set(ByVal Value As Double)
            iimgscale = Value
        End Set
    End Property
    Public Property IImageRounded() As Boolean
        Get
            IImageRounded = iimground
        End Get
        Set(ByVal Value As Boolean)
            iimground = Value
        End Set
    End Property
    Public ReadOnly Property IImageSize() As Size
        Get
            IImageSize = iimgsize
        End Get
    End Property

    Public Property IImage2() As IImage
        Get
            IImage2 = iimg2
        End Get
        Set(ByVal Value As IImage)
            iimg2 = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage2Location() As Point
        Get
            IImage2Location = iimg2loc
        End Get
        Set(ByVal Value As Point)
            iimg2loc = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage2Alignment() As TAlignment
        Get
            IImage2Alignment = iimg2align
        End Get
        Set(ByVal Value As TAlignment)
            iimg2align = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage2Scale() As Double
        Get
            IImage2Scale = iimg2scale
        End Get
        Set(ByVal Value As Double)
            iimg2scale = Value
        End Set
    End Property
    Public Property IImage2Rounded() As Boolean
        Get
            IImage2Rounded = iimg2round
        End Get
        Set(ByVal Value As Boolean)
            iimg2round = Value
        End Set
    End Property

    Public Property IImage3() As IImage
        Get
            IImage3 = iimg3
        End Get
        Set(ByVal Value As IImage)
            iimg3 = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage3Location() As Point
        Get
            IImage3Location = iimg3loc
        End Get
        Set(ByVal Value As Point)
            iimg3loc = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage3Alignment() As TAlignment
        Get
            IImage3Alignment = iimg3align
        End Get
        Set(ByVal Value As TAlignment)
            iimg3align = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property IImage3Scale() As Double
        Get
            IImage3Scale = iimg3scale
        End Get
        Set(ByVal Value As Double)
            iimg3scale = Value
        End Set
    End Property
    Public Property IImage3Rounded() As Boolean
        Get
            IImage3Rounded = iimg3round
        End Get
        Set(ByVal Value As Boolean)
            iimg3round = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the text in a private field only; the base control's text is not changed by this
    ''' setter.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Text = itext
        End Get
        Set(ByVal Value As String)
            itext = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property TextVisible() As Boolean
        Get
            TextVisible = itextvisible
        End Get
        Set(ByVal Value As Boolean)
            itextvisible = Value
        End Set
    End Property
    Public Property TextFont() As Font
        Get
            TextFont = itextfont
        End Get
        Set(ByVal Value As Font)
            itextfont = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property TextForeColor() As Color
        Get
            TextForeColor = itextforecolor
        End Get
        Set(ByVal Value As Color)
            itextforecolor = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property TextLocation() As Point
        Get
            TextLocation = itextloc
        End Get
        Set(ByVal Value As Point)
            itextloc = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property TextAlignment() As TAlignment
        Get
            TextAlignment = itextalign
        End Get
        Set(ByVal Value As TAlignment)
            itextalign = Value
            Me.Invalidate()
            Render()
        End Set
    End Property

    Public Property Text2() As String
        Get
            Text2 = itext2
        End Get
        Set(ByVal Value As String)
            itext2 = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property Text2Visible() As Boolean
        Get
            Text2Visible = itext2visible
        End Get
        Set(ByVal Value As Boolean)
            itext2visible = Value
        End Set
    End Property
    Public Property Text2Font() As Font
        Get
            Text2Font = itext2font
        End Get
        Set(ByVal Value As Font)
            itext2font = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property Text2ForeColor() As Color
        Get
            Text2ForeColor = itext2forecolor
        End Get
        Set(ByVal Value As Color)
            itext2forecolor = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property Text2Location() As Point
        Get
            Text2Location = itext2loc
        End Get
        Set(ByVal Value As Point)
            itext2loc = Value
            Me.Invalidate()
            Render()
        End Set
    End Property
    Public Property Text2Alignment() As TAlignment
        Get
            Text2Alignment = itext2align
        End Get
        Set(ByVal Value As TAlignment)
            itext2align = Value
            Me.Invalidate()
            Render()
        End Set
    End Property


    ''' <summary>
    ''' The cast to TForm happens before the SuspendPaint check, so it runs even while painting is
    ''' suspended.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim gBuf As Bitmap = CType(Parent, TForm).gBuf
        If CType(Parent, TForm).SuspendPaint = True Then Exit Sub

        If blitbg = False Then
            ' Shifts the clip rectangle by Bounds to read the same pixels from the form buffer;
            ' e.g. clip (5,0,20,10) on a control at (100,40) reads buffer (105,40,20,10).
            e.Graphics.DrawImage(gBuf, e.ClipRectangle, _
                New Rectangle(Me.Bounds.Left + e.ClipRectangle.Left, Me.Bounds.Top + e.ClipRectangle.Top, _
                e.ClipRectangle.Width, e.ClipRectangle.Height), _
                GraphicsUnit.Pixel)
        Else
            ' lBuf is read in control coordinates, so the clip rectangle serves unchanged as the
            ' source.
            e.Graphics.DrawImage(lBuf, e.ClipRectangle, _
                e.ClipRectangle, GraphicsUnit.Pixel)
        End If
        ' The base OnPaint runs only when there is an Image, drawing it over the copied
        ' background; with no Image, the base class's Paint event is not raised.
        If Image Is Nothing = False Then
            MyBase.OnPaint(e)
        End If
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' ignore render from any other process
    End Sub

    ''' <summary>
    ''' The private buffer is released whatever disposing is, and the fields are set to Nothing so a
    ''' second call skips it.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If lBuf Is Nothing = False Then
            lGx.Dispose()
            lGx = Nothing
            lBuf.Dispose()
            lBuf = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' With no As clause the function returns Object. The loaded image is returned to the caller
    ''' and not stored in any layer.
    ''' </summary>
    Public Function LoadIImage(ByVal fname As String)
        Dim imgInternal As IImage = Nothing
        
        Dim imgFactory As IImagingFactory
        imgFactory = ImagingFactory.GetImaging

        imgFactory.CreateImageFromFile(fname, imgInternal)
        LoadIImage = imgInternal
    End Function
End Class
