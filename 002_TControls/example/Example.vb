''' <summary>
''' Shows the library: a TForm holding a TLabel, a TPictureBox with a text and an image loaded
''' with LoadIImage, and a MaskedBox that takes a date.
''' </summary>
Module Example
    Sub Main()
        Dim form As New TForm()
        form.Text = "TControls example"
        form.ClientSize = New Size(240, 320)

        ' Each control renders into the form's buffer once it has the form as parent.
        Dim label As New TLabel()
        form.Controls.Add(label)
        label.Bounds = New Rectangle(10, 10, 220, 24)
        label.BackColor = Color.Navy
        label.ForeColor = Color.White
        label.TextAlign = ContentAlignment.TopCenter
        ' A label draws its text only while it is visible, so the text is set once the form shows.
        AddHandler form.Shown, Sub() label.Text = "TLabel"

        Dim picture As New TPictureBox()
        form.Controls.Add(picture)
        picture.Bounds = New Rectangle(10, 50, 220, 120)
        picture.BackColor = Color.DarkSlateGray
        picture.IImage2Alignment = TPictureBox.TAlignment.MiddleCenter
        picture.IImage2 = picture.LoadIImage(System.IO.Path.Combine(Application.StartupPath, "picture.png"))
        picture.TextAlignment = TPictureBox.TAlignment.BottomCenter
        picture.Text = "TPictureBox"

        Dim masked As New MaskedBox()
        form.Controls.Add(masked)
        masked.Bounds = New Rectangle(10, 190, 220, 24)
        masked.Mask = "##.##.####"

        Application.Run(form)
    End Sub
End Module
