Imports Microsoft.Drawing

Partial Public Class TPictureBox
    ''' <summary>
    ''' Draws the background (BackImage's picture under the same bounds, else BackColor), the three
    ''' image slots and then the two texts. The target is the form's buffer in form coordinates, or
    ''' lBuf in the control's own coordinates while BlitBackground is set. Nothing is drawn without
    ''' a parent or while rendering is suspended.
    ''' </summary>
    Private Sub Render()
        If Parent Is Nothing Then Exit Sub
        If dontrender = True Then Exit Sub
        Dim gr As Graphics
        Dim origin As Point
        If blitbg Then
            If lBuf Is Nothing OrElse lBuf.Width <> Width OrElse lBuf.Height <> Height Then
                If lBuf Is Nothing = False Then
                    lGx.Dispose()
                    lBuf.Dispose()
                End If
                lBuf = New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1))
                lGx = Graphics.FromImage(lBuf)
            End If
            gr = lGx
            origin = New Point(0, 0)
        Else
            gr = CType(Parent, TForm).gGx
            origin = Me.Location
        End If
        Dim area As New Rectangle(origin, Me.Size)
        If bg Is Nothing = False AndAlso bg.Image Is Nothing = False Then
            gr.DrawImage(bg.Image, area, Me.Bounds, GraphicsUnit.Pixel)
        Else
            Using br As New SolidBrush(BackColor)
                gr.FillRectangle(br, area)
            End Using
        End If
        iimgsize = RenderIImage(gr, area, iimg, iimgloc, iimgalign, iimgscale, iimground)
        RenderIImage(gr, area, iimg2, iimg2loc, iimg2align, iimg2scale, iimg2round)
        RenderIImage(gr, area, iimg3, iimg3loc, iimg3align, iimg3scale, iimg3round)
        RenderText(gr, area, itext, itextvisible, itextfont, itextforecolor, itextloc, itextalign)
        RenderText(gr, area, itext2, itext2visible, itext2font, itext2forecolor, itext2loc, itext2align)
    End Sub

    ''' <summary>
    ''' Draws one slot at its scaled size and returns that size. Scaled sizes are cut to whole
    ''' pixels, or rounded to the nearest pixel when the slot's rounding flag is set.
    ''' </summary>
    Private Function RenderIImage(ByVal gr As Graphics, ByVal area As Rectangle, ByVal img As IImage, ByVal loc As Point, _
            ByVal align As TAlignment, ByVal scale As Double, ByVal round As Boolean) As Size
        If img Is Nothing Then Return Size.Empty
        Dim info As New ImageInfo
        img.GetImageInfo(info)
        Dim w As Double = info.Width * scale
        Dim h As Double = info.Height * scale
        Dim s As Size
        If round Then
            s = New Size(CInt(Math.Round(w)), CInt(Math.Round(h)))
        Else
            s = New Size(CInt(Math.Floor(w)), CInt(Math.Floor(h)))
        End If
        img.Draw(gr, New Rectangle(AlignedLocation(area, s, loc, align), s))
        Return s
    End Function

    Private Sub RenderText(ByVal gr As Graphics, ByVal area As Rectangle, ByVal txt As String, ByVal isVisible As Boolean, _
            ByVal fnt As Font, ByVal clr As Color, ByVal loc As Point, ByVal align As TAlignment)
        If String.IsNullOrEmpty(txt) Or isVisible = False Then Exit Sub
        If fnt Is Nothing Then fnt = Me.Font
        Dim f As SizeF = gr.MeasureString(txt, fnt)
        Dim p As Point = AlignedLocation(area, New Size(CInt(f.Width), CInt(f.Height)), loc, align)
        Using br As New SolidBrush(clr)
            gr.DrawString(txt, fnt, br, p.X, p.Y)
        End Using
    End Sub

    ''' <summary>
    ''' Places content of the given size in the 3x3 grid of the area and then shifts it by loc;
    ''' none places it at loc from the area's top-left corner. For example, MiddleCenter of a 20x10
    ''' image in a 100x50 area gives (40,20) plus loc.
    ''' </summary>
    Private Function AlignedLocation(ByVal area As Rectangle, ByVal content As Size, ByVal loc As Point, ByVal align As TAlignment) As Point
        Dim x As Integer = area.Left + loc.X
        Dim y As Integer = area.Top + loc.Y
        If align <> TAlignment.none Then
            Dim column As Integer = (align - 1) Mod 3
            Dim row As Integer = (align - 1) \ 3
            x += column * (area.Width - content.Width) \ 2
            y += row * (area.Height - content.Height) \ 2
        End If
        Return New Point(x, y)
    End Function
End Class
