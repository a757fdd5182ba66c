Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports WinForms = System.Windows.Forms

Public Class FormsTests

    ''' <summary>
    ''' A gradient gives the image many colours: in Photo(120, 80), pixel (60, 40) gets red
    ''' 60*255\120 = 127, green 40*255\80 = 127 and blue 100*255\200 = 127.
    ''' </summary>
    Private Shared Function Photo(ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                bmp.SetPixel(x, y, Color.FromArgb(x * 255 \ w, y * 255 \ h, (x + y) * 255 \ (w + h)))
            Next
        Next
        Return bmp
    End Function

    Private Shared Function White(ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Counts matching pixels over the full height in columns x0 through x1 - 1, so (150, 300) is
    ''' the right half of a 300-wide image; copying into a new Bitmap lets any Image be read with
    ''' GetPixel.
    ''' </summary>
    Private Shared Function CountPixels(ByVal img As Image, ByVal x0 As Integer, ByVal x1 As Integer, ByVal test As Func(Of Color, Boolean)) As Integer
        Dim bmp As New Bitmap(img)
        Dim n As Integer = 0
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = x0 To x1 - 1
                If test(bmp.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    ' frmMain loads with its sample text drawn into the preview, and its About box opens.
    <Fact>
    Public Sub MainFormShowsPreviewAndAbout()
        Using form As New frmMain
            form.Show()
            Assert.StartsWith("uMark Lite ", form.Text)
            ' Showing the form runs its load, which must have drawn the preview into its own image
            ' rather than reusing the sample picture's.
            Assert.NotNull(form.pbTextPreview.Image)
            Assert.NotSame(form.pbSample.Image, form.pbTextPreview.Image)
            Using about As New frmAbout
                about.Show()
                Assert.True(about.Visible)
            End Using
            form.Close()
        End Using
    End Sub

    ' A batch from frmAddFiles marks each file and writes it to the output folder.
    <Fact>
    Public Sub BatchFromAddFilesWritesMarkedFiles()
        ' A random folder under the temp path keeps each run's inputs and outputs apart; it is
        ' deleted with everything in it at the end.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim outDir As String = Path.Combine(dir, "out")
        Directory.CreateDirectory(outDir)
        Dim names() As String = {"a.jpg", "b.gif", "c.bmp"}
        Dim formats() As ImageFormat = {ImageFormat.Jpeg, ImageFormat.Gif, ImageFormat.Bmp}
        For i As Integer = 0 To 2
            Using bmp As Bitmap = Photo(120, 80)
                bmp.Save(Path.Combine(dir, names(i)), formats(i))
            End Using
        Next
        ' The batch reads its settings from the shared Main fields, so each one it relies on is
        ' set here, whatever earlier tests left.
        Main.WatermarkText = "Sample"
        Main.FontName = "Verdana"
        Main.FontSize = 12
        Main.TextOpacity = 50
        Main.TextAlign = ContentAlignment.MiddleCenter
        Main.AddTextMark = True
        Main.AddLogoMark = False
        Dim rowsSaved As Boolean = False
        Using add As New frmAddFiles
            ' The timer answers the batch's closing message.
            Dim closer As New WinForms.Timer With {.Interval = 100}
            AddHandler closer.Tick,
                Sub()
                    ' ToList takes a snapshot, since closing a form while walking OpenForms would
                    ' change the collection mid-loop.
                    For Each f As WinForms.Form In WinForms.Application.OpenForms.Cast(Of WinForms.Form).ToList()
                        If f Is add Then Continue For
                        ' Another open form means the batch's closing message is up, so by then
                        ' every row must already show image index 1.
                        rowsSaved = add.lvImages.Items.Cast(Of WinForms.ListViewItem).All(Function(r) r.ImageIndex = 1)
                        f.Close()
                    Next
                End Sub
            add.Show()
            For Each name As String In names
                add.lvImages.Items.Add(Path.Combine(dir, name), 0)
            Next
            add.txtOutputDirectory.Text = outDir
            closer.Start()
            ' PerformClick runs the whole batch on this thread; the message box's modal loop keeps
            ' pumping messages, which lets the timer tick and close it.
            add.btnStart.PerformClick()
            closer.Stop()
        End Using

        Assert.True(rowsSaved)
        For Each name As String In names
            ' Image.FromFile keeps the file locked until disposal, so each image is released
            ' before the folder is deleted.
            Using marked As Image = Image.FromFile(Path.Combine(outDir, name))
                Assert.Equal(New Size(120, 80), marked.Size)
            End Using
        Next
        Using gif As Image = Image.FromFile(Path.Combine(outDir, "b.gif"))
            Assert.Equal(PixelFormat.Format8bppIndexed, gif.PixelFormat)
        End Using
        ' The lossless BMP shows the marks.
        Using src As New Bitmap(Path.Combine(dir, "c.bmp")), marked As New Bitmap(Path.Combine(outDir, "c.bmp"))
            ' Index i walks the image row by row: x = i Mod 120 and y = i \ 120, so i = 250 is
            ' pixel (10, 2); Any stops at the first changed pixel.
            Assert.True(Enumerable.Range(0, 120 * 80).Any(Function(i) marked.GetPixel(i Mod 120, i \ 120) <> src.GetPixel(i Mod 120, i \ 120)))
        End Using
        Directory.Delete(dir, True)
    End Sub

    ' A timer that closes every open form but keep (a message box or a dialog), as Cancel would.
    Private Shared Function Closer(ByVal keep As WinForms.Form) As WinForms.Timer
        ' The timer starts itself, and the caller stops it once the blocking call returns, so it
        ' closes no forms during later tests.
        Dim t As New WinForms.Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each f As WinForms.Form In WinForms.Application.OpenForms.Cast(Of WinForms.Form).ToList()
                    If f IsNot keep Then f.Close()
                Next
            End Sub
        t.Start()
        Return t
    End Function

    ' Raises a control's event the way the framework does on a key press or focus change.
    Private Shared Sub Raise(ByVal c As WinForms.Control, ByVal name As String, ByVal e As EventArgs)
        ' Control's protected On methods are looked up by name as non-public instance methods and
        ' invoked with e as the only argument, which runs the handlers the form attached.
        GetType(WinForms.Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ' Enter on non-numeric text, or leaving the box at 0, redraws the preview instead of throwing.
    <Fact>
    Public Sub FontSizeBoxTakesBadTextAndZero()
        Using form As New frmMain
            form.Show()
            form.cmbFontSize.Text = "abc"
            ' ChrW(13) is the character the Enter key sends.
            Raise(form.cmbFontSize, "OnKeyPress", New WinForms.KeyPressEventArgs(ChrW(13)))
            Assert.True(IsNumeric(form.cmbFontSize.Text))
            form.cmbFontSize.Text = "0"
            Raise(form.cmbFontSize, "OnLostFocus", EventArgs.Empty)
            Assert.True(CInt(form.cmbFontSize.Text) > 0)
            form.Close()
        End Using
    End Sub

    ' The colour pickers share one dialog; cancelling keeps the colour the label had.
    <Fact>
    Public Sub CancelledColourPickersKeepTheirColours()
        Using form As New frmMain
            form.Show()
            form.chkAddText.Checked = True
            ' Red and Blue differ from the dialog's Lime, so a label that took the dialog's colour
            ' after a cancel would fail the checks below.
            form.lblTextColor.BackColor = Color.Red
            form.lblShadowColor.BackColor = Color.Blue
            ' The colour picked last in the shared dialog.
            form.ColorDialog1.Color = Color.Lime
            Dim t As WinForms.Timer = Closer(form)
            ' Each click blocks until its dialog is gone, so the timer is started before them.
            form.btnTextColor.PerformClick()
            form.btnShadowColor.PerformClick()
            t.Stop()
            Assert.Equal(Color.Red, form.lblTextColor.BackColor)
            Assert.Equal(Color.Blue, form.lblShadowColor.BackColor)
            form.Close()
        End Using
    End Sub

    ' A logo file that is gone stops the batch with a message and the arrow cursor back.
    <Fact>
    Public Sub BatchWithAMissingLogoStopsWithAMessage()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Using bmp As Bitmap = Photo(40, 30)
            bmp.Save(Path.Combine(dir, "a.bmp"), ImageFormat.Bmp)
        End Using
        ' Only the logo mark is on, and its path names a file that is never created.
        Main.AddTextMark = False
        Main.AddLogoMark = True
        Main.LogoPath = Path.Combine(dir, "gone.bmp")
        Using add As New frmAddFiles
            add.Show()
            add.lvImages.Items.Add(Path.Combine(dir, "a.bmp"), 0)
            add.txtOutputDirectory.Text = dir
            Dim t As WinForms.Timer = Closer(add)
            add.btnStart.PerformClick()
            t.Stop()
            ' Once the message is closed, the cursor must be the arrow again and the row must keep
            ' image index 0, the value it was added with.
            Assert.Equal(WinForms.Cursors.Arrow, add.Cursor)
            Assert.Equal(0, add.lvImages.Items(0).ImageIndex)
        End Using
        ' The shared setting is turned off again so later batches do not look for the missing
        ' logo.
        Main.AddLogoMark = False
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub AddTextDrawsAtTheAlignedSideAndLessAtLowerOpacity()
        Main.WatermarkText = "WWWW"
        Main.FontName = "Verdana"
        Main.FontSize = 16
        Main.IsBold = True
        Main.TextColor = Color.Red
        ' With no shadow, only the red text itself can pass isRed.
        Main.ShowShadow = False
        Main.TextAlign = ContentAlignment.MiddleRight
        Main.TextOpacity = 100
        Dim isRed As Func(Of Color, Boolean) = Function(c) c.R > 200 And c.G < 80 And c.B < 80
        Dim full As Image = Main.AddText(White(300, 100))
        Dim right As Integer = CountPixels(full, 150, 300, isRed)
        Assert.True(right > 50)
        ' Right alignment must leave the left half, columns 0 to 149, with no red at all.
        Assert.Equal(0, CountPixels(full, 0, 150, isRed))
        ' If the text is blended with the white background at 30%, its green comes out near 0.7 *
        ' 255, about 179, far above isRed's limit of 80, so fewer pixels count.
        Main.TextOpacity = 30
        Assert.True(CountPixels(Main.AddText(White(300, 100)), 150, 300, isRed) < right)
    End Sub

    <Fact>
    Public Sub AddLogoPlacesTheLogoAndKeysOutTheTransparentColour()
        Dim logo As New Bitmap(20, 20)
        Using g As Graphics = Graphics.FromImage(logo)
            g.Clear(Color.Blue)
            ' The logo is blue, with a magenta square covering logo pixels 5 to 14 in each
            ' direction.
            g.FillRectangle(Brushes.Magenta, 5, 5, 10, 10)
        End Using
        Main.LogoAlign = ContentAlignment.BottomLeft
        Main.LogoOpacity = 100
        Main.IsTransparent = True
        Main.TransparentColor = Color.Magenta
        Dim marked As Bitmap = Main.AddLogo(White(200, 100), logo)
        ' The logo sits 5 pixels in from the bottom-left corner: 5..24 across, 75..94 down.
        Assert.Equal(Color.Blue.ToArgb(), marked.GetPixel(7, 77).ToArgb())
        ' Logo pixel (10, 10) lies in the magenta square, which is keyed out, so the white
        ' background shows.
        Assert.Equal(Color.White.ToArgb(), marked.GetPixel(15, 85).ToArgb())
        Assert.Equal(Color.White.ToArgb(), marked.GetPixel(7, 20).ToArgb())
    End Sub

    <Fact>
    Public Sub AdduMarkChangesTheImage()
        Dim src As Bitmap = Photo(120, 80)
        ' AdduMark uses whatever shared Main settings are current; wrapping its result in a new
        ' Bitmap allows GetPixel.
        Dim marked As New Bitmap(Main.AdduMark(src))
        Dim changed As Integer = 0
        For y As Integer = 0 To 79
            For x As Integer = 0 To 119
                If marked.GetPixel(x, y) <> src.GetPixel(x, y) Then changed += 1
            Next
        Next
        Assert.True(changed > 10)
    End Sub

    <Fact>
    Public Sub QuantizeGivesAnEightBitImageOfAtMostTheColoursAsked()
        ' A 128 by 128 gradient has thousands of colours, far more than an 8-bit palette holds, so
        ' the quantizer has to merge them.
        Dim src As Bitmap = Photo(128, 128)
        Dim q As Bitmap = New uMarkLib.OctreeQuantizer(255, 8).Quantize(src)
        Assert.Equal(PixelFormat.Format8bppIndexed, q.PixelFormat)
        Dim colours As New HashSet(Of Integer)
        Dim err As Long = 0
        For y As Integer = 0 To 127
            For x As Integer = 0 To 127
                Dim a As Color = q.GetPixel(x, y)
                Dim b As Color = src.GetPixel(x, y)
                colours.Add(a.ToArgb())
                ' CInt widens before subtracting, so a negative difference survives for Math.Abs.
                err += Math.Abs(CInt(a.R) - b.R) + Math.Abs(CInt(a.G) - b.G) + Math.Abs(CInt(a.B) - b.B)
            Next
        Next
        Assert.InRange(colours.Count, 2, 255)
        ' Mean error per channel: err divided by 128 * 128 * 3 = 49152 channel values must be
        ' under 8.
        Assert.True(err / (128 * 128 * 3) < 8, "mean error " & err / (128 * 128 * 3))
    End Sub

End Class
