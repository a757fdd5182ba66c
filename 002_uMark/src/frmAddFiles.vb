' Collects a list of image paths, then writes a watermarked copy of each into one output folder.
' The Add button adds files from the file dialog, capped at 50 rows. The Start button loads the
' logo once and then runs each image through the marking steps in Main. The text and logo steps
' depend on Main's flags, and the final step always runs. The result is saved under the source
' file name in the output folder, and each row's icon and colour report the outcome. A failed row
' keeps its error text in Tag, and double-clicking the row shows it.
Option Explicit On 

Imports System
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Bitmap
Imports System.IO
Imports uMarkLib
Public Class frmAddFiles

    Public Sub New()
        MyBase.New()

        'Required by the Windows Form Designer
        InitializeComponent()

    End Sub

    Private Declare Function SendMessage Lib "user32" Alias _
"SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As IntPtr, ByVal _
wParam As IntPtr, ByVal lParam As Object) As IntPtr

    ''' <summary>
    ''' The 50-row cap is checked before the dialog opens and again for each chosen file; with 48
    ''' rows and 5 files picked, 2 are added, then the message shows and the rest are dropped.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        If lvImages.Items.Count >= 50 Then
            MsgBox("You can process only 50 images at a time with uMark Lite", vbInformation)
            Exit Sub
        End If

        If OpenFileDialog1.ShowDialog = DialogResult.Cancel Then
            Exit Sub
        ElseIf OpenFileDialog1.FileNames.Length = 0 Then
            Exit Sub
        End If


        For i As Integer = 0 To OpenFileDialog1.FileNames.Length - 1

            If lvImages.Items.Count < 50 Then
                ' Image index 0 marks a row as pending; Start later switches it to 1 for success
                ' or 2 for failure.
                lvImages.Items.Add(OpenFileDialog1.FileNames(i), 0)
            Else
                MsgBox("You can process only 50 images at a time with uMark Lite", vbInformation)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' An empty selected path leaves the current output directory text as it is.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        FolderBrowserDialog1.ShowDialog(Me)

        If FolderBrowserDialog1.SelectedPath = "" Then
            Exit Sub
        Else
            txtOutputDirectory.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
        lvImages.Items.Clear()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        For Each x As System.Windows.Forms.ListViewItem In lvImages.Items
            If x.Selected = True Then
                x.Remove()
            End If

        Next

    End Sub

    ''' <summary>
    ''' Each early exit puts the arrow cursor back, since the wait cursor is set before validation.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        If lvImages.Items.Count = 0 Then
            MsgBox("Please add some images to apply watermark", MsgBoxStyle.Exclamation)
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If
        If txtOutputDirectory.Text = "" Then
            MsgBox("Please select a directory where watermarked images will be saved", MsgBoxStyle.Exclamation)
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If

        Dim img As Image
        ' This flag is set only by the row-level Catch blocks, and it decides which message
        ' appears at the end.
        Dim bError As Boolean
        Dim imgLogo As Image
        ' The logo is loaded once and reused for every image. Loading it is outside the per-row
        ' Try; a logo that can't be loaded stops the batch before any row.
        If Main.AddLogoMark Then
            Try
                imgLogo = Image.FromFile(Main.LogoPath)
            Catch ex As Exception
                MsgBox("Please select a logo to be added as watermark", MsgBoxStyle.Exclamation)
                Me.Cursor = System.Windows.Forms.Cursors.Arrow
                Exit Sub
            End Try
        End If

        ' Each row has its own Try, so a bad file marks that row as failed and the loop continues
        ' with the next one.
        For Each x As System.Windows.Forms.ListViewItem In lvImages.Items

            Try
                img = Image.FromFile(x.Text)
                ' Each step draws on a copy, so the image it replaces is disposed; this also
                ' closes the source file before the marked copy is saved.
                Dim prev As Image

                If Main.AddTextMark = True Then
                    prev = img
                    img = Main.AddText(img)
                    prev.Dispose()
                End If

                If Main.AddLogoMark Then
                    prev = img
                    img = Main.AddLogo(img, imgLogo)
                    prev.Dispose()
                End If

                'Add uMark
                prev = img
                img = Main.AdduMark(img)
                prev.Dispose()

                'Saving image
                Select Case LCase(Path.GetExtension(x.Text))
                    Case ".bmp"
                        img.Save(Path.Combine(txtOutputDirectory.Text, Path.GetFileName(x.Text)), System.Drawing.Imaging.ImageFormat.Bmp)
                    Case ".gif"
                        ' GIF stores indexed colour, so the marked image goes through the
                        ' quantizer first, and its output is what gets saved.
                        Dim q As New OctreeQuantizer(255, 8)
                        prev = img
                        img = q.Quantize(img)
                        prev.Dispose()
                        img.Save(Path.Combine(txtOutputDirectory.Text, Path.GetFileName(x.Text)), System.Drawing.Imaging.ImageFormat.Gif)
                    Case ".jpg"
                        img.Save(Path.Combine(txtOutputDirectory.Text, Path.GetFileName(x.Text)), System.Drawing.Imaging.ImageFormat.Jpeg)
                    Case ".jpeg"
                        img.Save(Path.Combine(txtOutputDirectory.Text, Path.GetFileName(x.Text)), System.Drawing.Imaging.ImageFormat.Jpeg)

                End Select
                img.Dispose()
                ' Application.DoEvents lets the list repaint during the loop, so the status icon
                ' of each row shows as soon as that row finishes.
                x.ImageIndex = 1
                System.Windows.Forms.Application.DoEvents()

            Catch ex As FileNotFoundException
                x.ImageIndex = 2
                x.BackColor = System.Drawing.Color.LightCoral
                x.Tag = "File not found"
                System.Windows.Forms.Application.DoEvents()
                bError = True
            Catch ex As Exception
                x.ImageIndex = 2
                x.BackColor = System.Drawing.Color.LightCoral
                x.Tag = ex.ToString
                System.Windows.Forms.Application.DoEvents()
                bError = True
            End Try

        Next
        ' The logo was loaded only under this same flag, so it is disposed under the same check.
        If Main.AddLogoMark Then imgLogo.Dispose()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow

        If bError = False Then
            MsgBox("Done!", MsgBoxStyle.Information)
        Else
            MsgBox("Done but there were some errors. Please double click the highlighted row/s to know the cause of the error.", MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' Rows that succeeded never get a Tag, and a missing Tag compares equal to an empty string, so
    ''' double-clicking them shows nothing.
    ''' </summary>
    Private Sub lvImages_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvImages.DoubleClick

        If lvImages.SelectedItems(0).Tag <> "" Then
            MsgBox(lvImages.SelectedItems(0).Tag)

        End If

    End Sub

End Class
