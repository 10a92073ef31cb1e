' Windows Forms objects are made on one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes and disposes an instance for each test, so every test gets a fresh shown form;
''' checks read its gBuf in form coordinates or a Painted bitmap in control coordinates.
''' </summary>
Public Class TControlsTests
    Implements IDisposable

    Private ReadOnly form As New TForm()

    Public Sub New()
        form.ClientSize = New Size(240, 320)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>Runs a control's own paint into a bitmap the size of the control.</summary>
    Private Shared Function Painted(ByVal c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' OnPaint is protected, hence reflection; the clip rectangle covers the whole control,
            ' so its full paint lands in the bitmap.
            Dim paint As Reflection.MethodInfo = c.GetType().GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            paint.Invoke(c, New Object() {New PaintEventArgs(g, New Rectangle(0, 0, c.Width, c.Height))})
        End Using
        Return bmp
    End Function

    Private Shared Function HasColor(ByVal bmp As Bitmap, ByVal area As Rectangle, ByVal c As Color) As Boolean
        ' Right and Bottom are exclusive; ARGB values are compared because a pixel read back is
        ' never Equal to a named Color such as Color.Red.
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If bmp.GetPixel(x, y).ToArgb() = c.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    Private Shared Function ImageFile(ByVal c As Color, ByVal size As Integer) As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "tcontrols-" & c.Name & size & ".png")
        Using bmp As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(c)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub LabelRendersIntoFormBufferAndPaintsFromIt()
        Dim label As New TLabel()
        form.Controls.Add(label)
        label.Bounds = New Rectangle(10, 30, 100, 20)
        label.BackColor = Color.Red
        label.ForeColor = Color.White
        label.TextAlign = ContentAlignment.TopRight
        label.Text = "WWW"

        ' (12,48) is the label's bottom-left pixel (2,18), away from the top-right text, so it
        ' holds the back colour.
        Assert.Equal(Color.Red.ToArgb(), form.gBuf.GetPixel(12, 48).ToArgb())
        ' Top-right text must leave white in the label's right 40 pixels (form x 70 to 109) and
        ' none in its left half.
        Assert.True(HasColor(form.gBuf, New Rectangle(70, 30, 40, 20), Color.White))
        Assert.False(HasColor(form.gBuf, New Rectangle(10, 30, 50, 20), Color.White))
        Dim shown As Bitmap = Painted(label)
        ' The label's own paint shows the buffer shifted by its location: (2,18) here is (12,48)
        ' in the form.
        Assert.Equal(Color.Red.ToArgb(), shown.GetPixel(2, 18).ToArgb())
        Assert.True(HasColor(shown, New Rectangle(60, 0, 40, 20), Color.White))
    End Sub

    <Fact>
    Public Sub PictureBoxRendersBackgroundImageAndTextIntoFormBuffer()
        Dim pb As New TPictureBox()
        form.Controls.Add(pb)
        pb.Bounds = New Rectangle(20, 40, 100, 60)
        pb.BackColor = Color.Blue
        pb.IImage2Alignment = TPictureBox.TAlignment.BottomRight
        pb.IImage2 = pb.LoadIImage(ImageFile(Color.Red, 10))
        pb.TextForeColor = Color.White
        pb.TextAlignment = TPictureBox.TAlignment.TopLeft
        pb.Text = "WW"

        ' BottomRight puts the 10x10 image at x 110 to 119 and y 90 to 99 (20+100-10, 40+60-10);
        ' the checks take its two corners, a pixel just outside it, and background to its left.
        Assert.Equal(Color.Blue.ToArgb(), form.gBuf.GetPixel(60, 95).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), form.gBuf.GetPixel(110, 90).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), form.gBuf.GetPixel(119, 99).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), form.gBuf.GetPixel(109, 89).ToArgb())
        Assert.True(HasColor(form.gBuf, New Rectangle(20, 40, 30, 20), Color.White))
        Assert.Equal(Color.Red.ToArgb(), Painted(pb).GetPixel(95, 55).ToArgb())
    End Sub

    <Fact>
    Public Sub PictureBoxScalesAlignsAndShiftsImageByLocation()
        Dim pb As New TPictureBox()
        form.Controls.Add(pb)
        pb.Bounds = New Rectangle(0, 0, 100, 60)
        pb.BackColor = Color.Black
        pb.IImage3Scale = 2
        pb.IImage3Location = New Point(5, -5)
        pb.IImage3Alignment = TPictureBox.TAlignment.MiddleCenter
        pb.IImage3 = pb.LoadIImage(ImageFile(Color.Lime, 10))

        ' 20x20 centred in 100x60 is (40,20), shifted by (5,-5) to (45,15).
        Assert.Equal(Color.Lime.ToArgb(), form.gBuf.GetPixel(46, 16).ToArgb())
        ' Scaled by 2 the image is 20x20, so from (45,15) it spans x 45 to 64 and y 15 to 34.
        Assert.Equal(Color.Lime.ToArgb(), form.gBuf.GetPixel(62, 32).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), form.gBuf.GetPixel(43, 15).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), form.gBuf.GetPixel(66, 36).ToArgb())

        ' With none it sits at the area's top-left plus (5,-5), spanning x 5 to 24 and y -5 to 14
        ' with its top row cut off.
        pb.IImage3Alignment = TPictureBox.TAlignment.none
        Assert.Equal(Color.Lime.ToArgb(), form.gBuf.GetPixel(6, 1).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), form.gBuf.GetPixel(6, 20).ToArgb())
    End Sub

    <Fact>
    Public Sub PictureBoxTakesBackImageUnderItsBoundsAndBlitsFromOwnBuffer()
        Dim back As New TPictureBox()
        form.Controls.Add(back)
        back.Bounds = New Rectangle(0, 0, 240, 320)
        Dim yellow As New Bitmap(240, 320)
        Using g As Graphics = Graphics.FromImage(yellow)
            g.Clear(Color.Yellow)
            g.FillRectangle(Brushes.Green, 50, 50, 10, 10)
        End Using
        back.Image = yellow

        Dim pb As New TPictureBox()
        form.Controls.Add(pb)
        pb.Bounds = New Rectangle(40, 40, 30, 30)
        ' The box renders into its own buffer from (0,0), copying the back image under its bounds
        ' (40,40,30,30), so the green square at 50 to 59 shows at 10 to 19.
        pb.BlitBackground = True
        pb.BackImage = back

        Dim shown As Bitmap = Painted(pb)
        Assert.Equal(Color.Yellow.ToArgb(), shown.GetPixel(5, 5).ToArgb())
        Assert.Equal(Color.Green.ToArgb(), shown.GetPixel(12, 12).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), shown.GetPixel(25, 25).ToArgb())
    End Sub

    ''' <summary>
    ''' Calls the protected OnKeyPress directly, so these characters never pass through the window.
    ''' </summary>
    Private Class TypedMaskedBox
        Inherits MaskedBox
        Public Sub Type(ByVal keys As String)
            For Each c As Char In keys
                OnKeyPress(New KeyPressEventArgs(c))
            Next
        End Sub

        ''' <summary>A key as the window gets it, such as Delete, which sends no key press.</summary>
        Public Sub Press(ByVal key As Keys)
            ' &H100 is the Win32 WM_KEYDOWN message with the key code as wParam; reading Handle
            ' creates the window, and WndProc raises OnKeyDown from the message.
            Dim m As Message = Message.Create(Handle, &H100, New IntPtr(key), IntPtr.Zero)
            WndProc(m)
        End Sub
    End Class

    <Fact>
    Public Sub MaskedBoxFillsPlacesSkipsLiteralsAndBacksUp()
        Dim box As New TypedMaskedBox()
        form.Controls.Add(box)
        box.Mask = "##.##.####"
        Assert.Equal("__.__.____", box.Text)
        Assert.Equal(0, box.SelectionStart)

        ' 'x' fails the digit place and is dropped; after '2' fills place 1 the caret skips '.' to
        ' 3, and '3' leaves it at 4.
        box.Type("1x23")
        Assert.Equal("12.3_.____", box.Text)
        Assert.Equal(4, box.SelectionStart)

        box.SelectionStart = 0
        box.Press(Keys.Delete)
        Assert.Equal("12.3_.____", box.Text)

        ' Backspace works from the box's own place, still 4, not from the caret set to 0: it
        ' clears 3, then skips '.' and clears 1.
        box.Type(ControlChars.Back & ControlChars.Back)
        Assert.Equal("1_.__.____", box.Text)
        Assert.Equal(1, box.SelectionStart)

        ' Once place 9 is filled the caret equals the mask's length 10, so the last three digits
        ' are ignored.
        box.Type("2345678901")
        Assert.Equal("12.34.5678", box.Text)
    End Sub

    <Fact>
    Public Sub MenuItemTagReadsBackAsString()
        Dim item As New TMenuItem()
        item.Tag = 42
        Assert.Equal("42", item.Tag)
    End Sub

    <Fact>
    Public Sub PowerBroadcastKeepsItsByteLayout()
        ' Message and Flags must show in the first eight bytes and survive raw writes from byte 8
        ' on; SystemPowerState must read the bytes written from 12 as given.
        Dim pb As New PowerBroadcast(15)
        pb.Message = TPlatform.PowerEventType.PBT_RESUME
        pb.Flags = TPlatform.PowerState.POWER_STATE_ON
        Assert.Equal(New Byte() {2, 0, 0, 0, 0, 0, 1, 0}, pb.Data.Take(8).ToArray())
        BitConverter.GetBytes(3).CopyTo(pb.Data, 8)
        pb.Data(12) = 7 : pb.Data(13) = 8 : pb.Data(14) = 9 : pb.Data(15) = 10

        Assert.Equal(TPlatform.PowerEventType.PBT_RESUME, pb.Message)
        Assert.Equal(TPlatform.PowerState.POWER_STATE_ON, pb.Flags)
        Assert.Equal(New Byte() {7, 8, 9, 0}, pb.SystemPowerState)
    End Sub

    <Fact>
    Public Sub LocalDateTimeKeepsSetTimeWithoutTouchingTheClock()
        ' The value read must lie within two seconds of the one set while the UTC clock still
        ' reads a later year, so the machine clock is left as it was.
        LocalDateTime.SetDateTime(New Date(2001, 2, 3, 4, 5, 6))
        Dim read As Date = LocalDateTime.GetDateTime()
        Assert.InRange(read, New Date(2001, 2, 3, 4, 5, 6), New Date(2001, 2, 3, 4, 5, 8))
        Assert.True(Date.UtcNow.Year > 2001)
    End Sub

    <Fact>
    Public Sub PlatformMessageQueueOpensReadsNothingAndCloses()
        ' A fresh named queue must give a non-zero handle, read nothing with a zero timeout, and
        ' close with CloseHandle's non-zero success result.
        Dim options As New TPlatform.MSGQUEUEOPTIONS()
        options.Initialize()
        Assert.Equal(20, options.dwSize)
        Dim queue As Integer = TPlatform.CreateMsgQueue("TControlsTests", options)
        Assert.NotEqual(0, queue)
        Dim buffer(99) As Byte, read As Integer, flags As Integer
        Assert.False(TPlatform.ReadMsgQueue(queue, buffer, 100, read, 0, flags))
        Assert.NotEqual(0, TPlatform.CloseHandle(New IntPtr(queue)))
    End Sub
End Class
