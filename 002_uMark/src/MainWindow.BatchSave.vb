' Runs the batch that renders each checked image in lstImages with its effects and saves it as an
' image or PDF page. Optionally, it also rewrites the output's metadata with an external
' command-line tool. btnStartWatermarking_Click collects the output options, fills in per-folder
' output directories and releases resetevent so that ProcessWaterMarks can loop. That loop hands
' each item to ProcessListItem on the UI thread, which works out the target size and file name and
' calls SaveImageOfControl. The shared fields CurrentImage, SuccessiveFailed, FailedImages,
' SaveError, doc and PDFFileStream carry state between these calls and are reset at the start of
' each run.
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Threading
Imports System.ComponentModel
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Quotes a value for a Windows command line under the usual argument-parsing rules.
    ''' Backslashes that precede a double quote are doubled and the quote becomes \", so a"b becomes
    ''' a\"b and x\" becomes x\\\". Callers wrap the result in double quotes.
    ''' </summary>
    Private Function EscapeArgument(Value As String) As String
        Dim Escaped As String = System.Text.RegularExpressions.Regex.Replace(Value, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled, so c:\dir\ becomes c:\dir\\. This stops them from
        ' escaping the closing quote that callers append.
        Return System.Text.RegularExpressions.Regex.Replace(Escaped, "(\\+)$", "$1$1")
    End Function

    ''' <summary>
    ''' Renders controlToConvert at Width by Height, encodes it and writes it to fileName, adding a
    ''' page to a PDF when the extension is .pdf. It can then rewrite the metadata. It returns False
    ''' and leaves the message in SaveError when any step throws, and True otherwise.
    ''' </summary>
    Private Function SaveImageOfControl(controlToConvert As Grid, fileName As String, Quality As Integer, OriginalFileName As String, Width As Integer, Height As Integer) As Boolean
        Dim OriginalExtension As String
        Dim NewExtension As String
        Dim TempFileName As String

        Try
            ' Cleared here so that ProcessListItem can tell from an empty SaveError that this save
            ' reported no error.
            SaveError = ""

            OriginalExtension = Path.GetExtension(OriginalFileName).Trim.ToLower
            NewExtension = Path.GetExtension(fileName).Trim.ToLower
            TempFileName = fileName
            ' A PDF page is built from a picture, so the render first goes to a temporary path
            ' with a png name, derived from a fresh temp file name. The placeholder file that
            ' GetTempFileName creates is deleted right away.
            If NewExtension = ".pdf" Then
                Dim TempFile As String = Path.GetTempFileName
                TempFileName = TempFile.Replace("tmp", "png")
                File.Delete(TempFile)
            End If
            ' A HEIC source makes the encoder and the metadata step below treat the output as
            ' JPEG. ProcessListItem also maps a .heic output extension to .jpg.
            If OriginalExtension = ".heic" Then
                NewExtension = ".jpg"
            End If
            Using w As FileStream = New FileStream(TempFileName, FileMode.Create)
                Dim img As RenderTargetBitmap = getImageFromControl(controlToConvert, Path.GetExtension(fileName), Quality, OriginalFileName, Width, Height)
                GetImageEncoder(NewExtension, Quality, img).Save(w)
                ' The bitmap is cleared and a collection is forced after every image, so that
                ' large renders do not pile up in memory across a long batch.
                img.Clear()
                img = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Using
            If NewExtension = ".pdf" Then
                Try
                    Dim PDfName As String = OutputFormat.OutputPath & "\" & "WatermarkedPhotos.pdf"

                    ' In combined mode, one file collects every page. The first counted image
                    ' (CurrentImage 0) creates the file, and each later image reopens it, appends
                    ' a page, saves and closes it again.
                    If OutputFormat.CombineToSinglePDF Then
                        If CurrentImage = 0 Then
                            doc = New PdfDocument
                            PDFFileStream = New FileStream(PDfName, FileMode.Create)
                        Else
                            PDFFileStream = New FileStream(PDfName, FileMode.Open)
                            doc = PdfSharp.Pdf.IO.PdfReader.Open(PDFFileStream)
                        End If
                    Else
                        ' Separate files are numbered from 1 by CurrentImage, which counts checked
                        ' items in the current run. The third checked item therefore produces
                        ' WatermarkedPhotos-3.pdf.
                        PDfName = OutputFormat.OutputPath & "\WatermarkedPhotos-" & (CurrentImage + 1).ToString & ".pdf"
                        PDFFileStream = New FileStream(PDfName, FileMode.Create)
                        doc = New PdfDocument
                    End If
                    Dim img1 As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(TempFileName)
                    Dim page As New PdfSharp.Pdf.PdfPage
                    ' Page size is set in PDF points straight from the pixel size, so one pixel
                    ' maps to one point. The image is drawn across the whole page.
                    page.Width = Width
                    page.Height = Height
                    doc.Pages.Add(page)
                    Dim xgr As XGraphics = XGraphics.FromPdfPage(page)
                    xgr.DrawImage(img1, 0, 0, Width, Height)
                    doc.Save(PDFFileStream)
                    doc.Close()
                    PDFFileStream.Close()
                    PDFFileStream = Nothing
                    img1.Dispose()
                    File.Delete(TempFileName)
                Catch ex As Exception
                    ' A PDF failure closes the stream and returns False at once, so the metadata
                    ' step is never reached for this image.
                    If PDFFileStream IsNot Nothing Then PDFFileStream.Close()
                    PDFFileStream = Nothing
                    SaveError = ex.Message
                    Return False
                End Try

            End If
            ' Mode 3 (exclude all metadata) never starts the tool. Modes 0, 1 and 2 clear every tag
            ' in the output and copy tags back from the source: all of them for modes 0 and 2 (2
            ' without the location), only the listed rights and creator tags for mode 1.
            If OutputFormat.ExifDataToInclude <> 3 Then
                ' Metadata is only rewritten when both the source and the output are JPEG or TIFF.
                ' A PDF output never passes this test, so TempFileName equals fileName whenever
                ' the tool runs.
                If OriginalExtension = ".jpg" Or OriginalExtension = ".jpeg" Or OriginalExtension = ".tif" Or OriginalExtension = ".tiff" Then
                    If NewExtension = ".jpg" Or NewExtension = ".jpeg" Or NewExtension = ".tif" Or NewExtension = ".tiff" Then
                        ' The tool is looked for beside the application's executable.
                        Dim Exifpath As String = AppDomain.CurrentDomain.BaseDirectory + "exift.x"
                        Dim MetaDataApp As String = ""
                        If OutputFormat.ExifDataToInclude = 0 Then
                            ' Orientation is reset to 1 with -n because the saved image comes from
                            ' the rendered control rather than from the source pixels. A copied
                            ' rotation tag could otherwise turn it a second time.
                            MetaDataApp = " -overwrite_original -all= -tagsFromFile  """ & OriginalFileName & """ " &
                      "-Orientation=1 -n "
                        ElseIf OutputFormat.ExifDataToInclude = 2 Then
                            MetaDataApp = " -overwrite_original -all= -tagsFromFile  """ & OriginalFileName & """ " &
                     "-Orientation=1 -n -geotag= "
                        ElseIf OutputFormat.ExifDataToInclude = 1 Then
                            MetaDataApp = " -overwrite_original -all= -tagsFromFile  """ & OriginalFileName & """ " &
                             "-Artist -Copyright -by-line -by-linetitle "
                            MetaDataApp = MetaDataApp + " -CopyrightNotice -AuthorsPosition -Webstatement -Creator -Rights -Usageterms -CreatorCountry "
                            MetaDataApp = MetaDataApp + " -CreatorCity -CreatorWorkEmail -CreatorPostalCode -CreatorWorkTelephone -CreatorRegion -CreatorAddress "
                            MetaDataApp = MetaDataApp + " -CopyrightStatus -Orientation=1 -n "
                        End If
                        If OutputFormat.ExifDataToInclude <> 3 Then
                            If Not CopyrightData Is Nothing Then
                                If CopyrightData.Enabled Then
                                    If Not String.IsNullOrEmpty(CopyrightData.CopyrightText) Then
                                        MetaDataApp = MetaDataApp & " -Copyright=""" & EscapeArgument(CopyrightData.CopyrightText) & """"
                                        MetaDataApp = MetaDataApp & " -Copyrightnotice=""" & EscapeArgument(CopyrightData.CopyrightText) & """"
                                    End If
                                    If Not String.IsNullOrEmpty(CopyrightData.Creator) Then
                                        MetaDataApp = MetaDataApp & " -Creator=""" & EscapeArgument(CopyrightData.Creator) & """"
                                        MetaDataApp = MetaDataApp & " -Artist=""" & EscapeArgument(CopyrightData.Creator) & """"
                                        MetaDataApp = MetaDataApp & " -by-line=""" & EscapeArgument(CopyrightData.Creator) & """"
                                        MetaDataApp = MetaDataApp & " -Rights=""" & EscapeArgument(CopyrightData.Creator) & """"
                                    End If
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorJobTitle) Then
                                        MetaDataApp = MetaDataApp & " -by-linetitle=""" & EscapeArgument(CopyrightData.CreatorJobTitle) & """"
                                        MetaDataApp = MetaDataApp & " -AuthorsPosition=""" & EscapeArgument(CopyrightData.CreatorJobTitle) & """"
                                    End If
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorWebsite) Then MetaDataApp = MetaDataApp & " -CreatorWorkURL=""" & EscapeArgument(CopyrightData.CreatorWebsite) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CopyrightURL) Then MetaDataApp = MetaDataApp & " -WebStatement=""" & EscapeArgument(CopyrightData.CopyrightURL) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.RightsUsageTerms) Then MetaDataApp = MetaDataApp & " -UsageTerms=""" & EscapeArgument(CopyrightData.RightsUsageTerms) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorCountry) Then MetaDataApp = MetaDataApp & " -CreatorCountry=""" & EscapeArgument(CopyrightData.CreatorCountry) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorCity) Then MetaDataApp = MetaDataApp & " -CreatorCity=""" & EscapeArgument(CopyrightData.CreatorCity) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorEmail) Then MetaDataApp = MetaDataApp & " -CreatorWorkEmail=""" & EscapeArgument(CopyrightData.CreatorEmail) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorPostalCode) Then MetaDataApp = MetaDataApp & " -CreatorPostalCode=""" & EscapeArgument(CopyrightData.CreatorPostalCode) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorPhone) Then MetaDataApp = MetaDataApp & " -CreatorPhone=""" & EscapeArgument(CopyrightData.CreatorPhone) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorState) Then MetaDataApp = MetaDataApp & " -CreatorRegion=""" & EscapeArgument(CopyrightData.CreatorState) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CreatorAddress) Then MetaDataApp = MetaDataApp & " -CreatorAddress=""" & EscapeArgument(CopyrightData.CreatorAddress) & """"
                                    If Not String.IsNullOrEmpty(CopyrightData.CopyrightTextStatus) Then
                                        Dim ISCopyrighted As String
                                        ISCopyrighted = CopyrightData.CopyrightTextStatus

                                        ' The status is kept as localized display text. The three
                                        ' known phrases map to the codes CS-PRO, CS-PUB and
                                        ' CS-UNK, and any other text is passed through unchanged.
                                        If ISCopyrighted = Phrases("351") Then
                                            ISCopyrighted = "CS-PRO"
                                        ElseIf ISCopyrighted = Phrases("353") Then
                                            ISCopyrighted = "CS-PUB"
                                        ElseIf ISCopyrighted = Phrases("352") Then
                                            ISCopyrighted = "CS-UNK"
                                        End If


                                        MetaDataApp = MetaDataApp & " -CopyrightStatus=""" & EscapeArgument(ISCopyrighted) & """"
                                        ISCopyrighted = Nothing
                                    End If

                                End If
                            End If
                        End If
                        ' MetaDataApp is only empty when none of the three mode branches matched,
                        ' so other mode values skip the tool.
                        If Not String.IsNullOrEmpty(MetaDataApp) Then
                            Using p As Process = New Process()
                                p.StartInfo.FileName = Exifpath
                                ' The output file goes last on the command line, after every
                                ' option, as the file the tool acts on.
                                MetaDataApp = MetaDataApp + " """ & TempFileName + """"
                                p.StartInfo.Arguments = MetaDataApp
                                p.StartInfo.CreateNoWindow = True
                                p.StartInfo.UseShellExecute = False
                                p.StartInfo.RedirectStandardOutput = True
                                p.StartInfo.RedirectStandardError = True
                                ' Both redirected streams are read to the end, and the tool is
                                ' waited for, so the file is written before the batch goes on.
                                p.Start()
                                ' Standard error is drained asynchronously while standard output
                                ' is read synchronously. If both were read one after another on
                                ' this thread, a full error pipe could stall the tool and this
                                ' wait.
                                p.StandardError.ReadToEndAsync()
                                p.StandardOutput.ReadToEnd()
                                p.WaitForExit()
                            End Using
                            MetaDataApp = Nothing
                        End If
                        ' Removes a backup file beside the output if the tool left one.
                        If File.Exists(fileName & "_original") Then File.Delete(fileName & "_original")
                    End If
                End If
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return True
        Catch ex As Exception
            SaveError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up an installed System.Drawing encoder by exact MIME type string, such as image/jpeg.
    ''' It returns Nothing when none matches.
    ''' </summary>
    Private Function GetEncoderInfo(mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders() As System.Drawing.Imaging.ImageCodecInfo
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Processes list entry i on the UI thread. It loads and filters the image, rebuilds the
    ''' effects canvas, works out the output size and name, saves through SaveImageOfControl and
    ''' sets the item's status icon and Tag. An unchecked item returns True without counting toward
    ''' CurrentImage. Any unexpected error is logged and returns False.
    ''' </summary>
    Private Function ProcessListItem(i As Integer) As Boolean
        Try
            Dim ImageFilename As String
            Dim NEWImageFilename As String
            Dim ChildString As String = ""
            Dim ReturnValue As Boolean
            Dim chkImageCheck As CheckBox
            Dim lblSource As Label
            Dim TargetFile As String = ""
            Dim itm As ListBoxItem = DirectCast(lstImages.Items(i), ListBoxItem)
            ' Each list item's content is a StackPanel: child 0 is the check box, child 1 is the
            ' status icon and child 2 is a label holding the source path.
            Dim ChildStack As StackPanel = DirectCast(itm.Content, StackPanel)
            lstImages.ScrollIntoView(itm)

            chkImageCheck = DirectCast(ChildStack.Children(0), CheckBox)
            If chkImageCheck.IsChecked Then
                lblSource = DirectCast(ChildStack.Children(2), Label)
                ImageFilename = lblSource.Content
                If Not String.IsNullOrEmpty(ImageFilename.ToString) Then
                    Try
                        If File.Exists(ImageFilename.ToString) Then
                            imgPreview.Tag = ImageFilename
                            ' MakeFilterImage reads the path from imgPreview.Tag, so Tag must be
                            ' set first. The preview's Width and Height afterwards give the image
                            ' size used below.
                            MakeFilterImage()

                            Dim ActualWidth As Double = imgPreview.Width
                            Dim ActualHeight As Double = imgPreview.Height
                            Me.ImageActualWidth = imgPreview.Width
                            Me.ImageActualHeight = imgPreview.Height
                            Dim DestFolder As String = ""
                            Dim imgOutputExtension As String
                            ' OutputOptionsWindow keeps the combo item's Tag: "same", "jpg", "png" or "pdf".
                            If OutputFormat.OutputFormat = "same" Then
                                imgOutputExtension = Path.GetExtension(ImageFilename).ToLower
                            Else
                                imgOutputExtension = "." & OutputFormat.OutputFormat
                            End If
                            If imgOutputExtension = ".heic" Then
                                imgOutputExtension = ".jpg"
                            End If
                            ' With the watermark on the border, the canvas keeps the image size.
                            ' Otherwise it grows by the four border thicknesses, so a 4000×3000
                            ' image with 50 on every side gives a 4100×3100 canvas.
                            If PhotoEffect.ApplyWatermarkOnBorder = True Then
                                CanvasPreview.Width = ActualWidth
                                CanvasPreview.Height = ActualHeight
                            Else
                                CanvasPreview.Width = ActualWidth + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                                CanvasPreview.Height = ActualHeight + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                            End If
                            AddEffects(PhotoEffect, True)
                            ' Lets layout run so that CanvasOuter.ActualWidth and ActualHeight
                            ' reflect the new effects before they are read for sizing.
                            General.DoEvents()
                            Dim NewWidth As Integer
                            Dim NewHeight As Integer
                            If OutputFormat.ResizeImage Then
                                If OutputFormat.ResizeFormat = OutputOptions.ResizeType.Percentage Then
                                    ' Percentages scale each side on its own: a 4000×3000 canvas
                                    ' at 50 and 50 gives 2000×1500. Assigning a Double to an
                                    ' Integer rounds to the nearest whole number.
                                    NewWidth = (CanvasOuter.ActualWidth) * OutputFormat.ResizeWidth / 100
                                    NewHeight = (CanvasOuter.ActualHeight) * OutputFormat.ResizeHeight / 100
                                ElseIf OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Then
                                    If OutputFormat.AspectRatio = True Then
                                        ' When only one side is given, the other follows the
                                        ' canvas ratio. A width of 1000 on 4000×3000 gives a
                                        ' height of 750. If both are 0, both sizes stay 0.
                                        If OutputFormat.ResizeHeight = 0 And OutputFormat.ResizeWidth <> 0 Then
                                            NewWidth = OutputFormat.ResizeWidth
                                            NewHeight = (NewWidth * CanvasOuter.ActualHeight) / CanvasOuter.ActualWidth
                                        ElseIf OutputFormat.ResizeHeight <> 0 And OutputFormat.ResizeWidth = 0 Then
                                            NewHeight = OutputFormat.ResizeHeight
                                            NewWidth = (NewHeight * CanvasOuter.ActualWidth) / CanvasOuter.ActualHeight
                                        ElseIf OutputFormat.ResizeWidth <> 0 And OutputFormat.ResizeHeight <> 0 Then
                                            ' With both sides given, the image fits inside the
                                            ' box. For a 4000×3000 canvas (ratio 1.33) in
                                            ' 1920×1080 (ratio 1.78), height wins, giving
                                            ' 1440×1080.
                                            If (CanvasOuter.ActualWidth / CanvasOuter.ActualHeight) > (OutputFormat.ResizeWidth / OutputFormat.ResizeHeight) Then
                                                NewWidth = OutputFormat.ResizeWidth
                                                NewHeight = (NewWidth * CanvasOuter.ActualHeight) / CanvasOuter.ActualWidth
                                            Else
                                                NewHeight = OutputFormat.ResizeHeight
                                                NewWidth = (NewHeight * CanvasOuter.ActualWidth) / CanvasOuter.ActualHeight
                                            End If
                                        End If

                                    Else
                                        NewWidth = OutputFormat.ResizeWidth
                                        NewHeight = OutputFormat.ResizeHeight
                                    End If

                                ElseIf OutputFormat.ResizeFormat = OutputOptions.ResizeType.LongestSide Then
                                    ' The longer canvas side is set to LongestSideSize. A
                                    ' 3000×4000 portrait at 1600 becomes 1200×1600 with the aspect
                                    ' ratio kept. Without it, the width stays 3000.
                                    If CanvasOuter.ActualHeight > CanvasOuter.ActualWidth Then
                                        NewHeight = OutputFormat.LongestSideSize
                                        NewWidth = CanvasOuter.ActualWidth
                                        If OutputFormat.AspectRatio = True Then
                                            NewWidth = (NewHeight * CanvasOuter.ActualWidth) / CanvasOuter.ActualHeight
                                        End If
                                    Else
                                        NewWidth = OutputFormat.LongestSideSize
                                        NewHeight = CanvasOuter.ActualHeight
                                        If OutputFormat.AspectRatio = True Then
                                            NewHeight = (NewWidth * CanvasOuter.ActualHeight) / CanvasOuter.ActualWidth
                                        End If

                                    End If
                                End If

                                ' Percentage resizing is exempt. For the other two modes, if
                                ' either computed side is larger than the canvas, both revert to
                                ' the canvas size rather than only the oversized side.
                                If OutputFormat.DontEnlargeSmallImage = True And (OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Or OutputFormat.ResizeFormat = OutputOptions.ResizeType.LongestSide) Then
                                    If NewWidth > CanvasOuter.ActualWidth Or NewHeight > CanvasOuter.ActualHeight Then
                                        NewWidth = CanvasOuter.ActualWidth
                                        NewHeight = CanvasOuter.ActualHeight
                                    End If
                                End If

                            Else
                                NewHeight = CanvasOuter.ActualHeight
                                NewWidth = CanvasOuter.ActualWidth

                            End If
                            If Not String.IsNullOrEmpty(TargetFile) And Not String.IsNullOrEmpty(ChildString) Then
                                If File.Exists(TargetFile) Then File.Delete(TargetFile)
                            End If
                            NEWImageFilename = ""
                            ChildString = ""
                            TargetFile = ""
                            ' Rename macros: [O] is the source file name without extension, and
                            ' numbering is expanded from the list index i. [D] gives month, day
                            ' and year, and [DD] gives day, month and year, with month and day
                            ' zero-padded to two digits, so month 3 and day 5 give 0305 before the
                            ' four-digit year.
                            If Not String.IsNullOrEmpty(OutputFormat.RenameFormat) And OutputFormat.Rename Then
                                NEWImageFilename = OutputFormat.RenameFormat.Trim
                                NEWImageFilename = NEWImageFilename.Replace("[O]", Path.GetFileNameWithoutExtension(ImageFilename))
                                NEWImageFilename = ReplaceNumberingMacro(NEWImageFilename, i)
                                NEWImageFilename = NEWImageFilename.Replace("[D]", AdjustLength(DateTime.Today.Month.ToString, 2) & (AdjustLength(DateTime.Today.Day.ToString, 2) & DateTime.Today.Year.ToString))
                                NEWImageFilename = NEWImageFilename.Replace("[DD]", AdjustLength(DateTime.Today.Day.ToString, 2) & (AdjustLength(DateTime.Today.Month.ToString, 2) & DateTime.Today.Year.ToString))
                            Else
                                ' Without renaming, the output keeps the source base name, with
                                ' the extension chosen above.
                                NEWImageFilename = Path.GetFileNameWithoutExtension(ImageFilename)
                            End If
                            ' If OutputPath is empty, nothing is written and ReturnValue keeps its
                            ' default False, so the item counts as failed.
                            If Not String.IsNullOrEmpty(OutputFormat.OutputPath) Then
                                DestFolder = OutputFormat.OutputPath

                                ' Keeping the folder structure does not apply to a single combined
                                ' PDF, which always goes into OutputPath.
                                If OutputFormat.KeepDirectoryStructure And OutputFormat.CombineToSinglePDF = False Then
                                    ' Uses the OutputDirectory computed in btnStartWatermarking_Click. If no
                                    ' entry matches, ImageData is Nothing and the exception below
                                    ' marks the item as failed.
                                    Dim ImageData As InputImage = InputImageList.Find(Function(g) g.ImageDirectory = System.IO.Path.GetDirectoryName(ImageFilename))
                                    If Not System.IO.Directory.Exists(ImageData.OutputDirectory) Then System.IO.Directory.CreateDirectory(ImageData.OutputDirectory)

                                    TargetFile = ImageData.OutputDirectory & "\" & NEWImageFilename & imgOutputExtension
                                Else
                                    TargetFile = DestFolder & "\" & NEWImageFilename & imgOutputExtension
                                End If
                                If SaveImageOfControl(CanvasOuter, TargetFile, OutputFormat.jpegQuality, ImageFilename, NewWidth, NewHeight) Then
                                    ' Successful targets are appended to OutputImages as a
                                    ' comma-terminated list.
                                    OutputImages = OutputImages & TargetFile & ","
                                    ReturnValue = True
                                Else
                                    ReturnValue = False
                                End If
                            End If

                        Else
                            ReturnValue = False
                            SaveError = Phrases("293") & ImageFilename
                        End If

                    Catch ex As Exception
                        ReturnValue = False
                        SaveError = ex.Message
                    End Try
                    Dim imgStatus As Uri
                    If ReturnValue = True Then
                        imgStatus = New Uri("/uMark;component/Images/Checkmark1.gif", UriKind.Relative)
                        ' A success resets the run of consecutive failures that ProcessWaterMarks
                        ' checks after each item.
                        SuccessiveFailed = 0
                    Else
                        imgStatus = New Uri("/uMark;component/Images/x1.gif", UriKind.Relative)
                        FailedImages += 1
                        SuccessiveFailed += 1
                    End If
                    ' The item's Tag holds either "OK" or the error text from SaveError for this
                    ' item.
                    If String.IsNullOrEmpty(SaveError) Then
                        itm.Tag = "OK"
                    Else
                        itm.Tag = SaveError
                    End If

                    Dim statusIcon As Image = DirectCast(ChildStack.Children(1), Image)
                    statusIcon.Source = New BitmapImage(imgStatus)
                    General.DoEvents()
                    imgStatus = Nothing
                End If
                ' Incremented for every checked item, whether it was saved or not.
                ' SaveImageOfControl relies on this to know whether the combined PDF has to be
                ' created or reopened.
                CurrentImage += 1
                Return ReturnValue
            Else
                Return True
            End If
        Catch ex As Exception
            Main.LogError(ex)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Drives the batch over every list entry in order, pausing on resetevent between items. It
    ''' stops early on cancellation or when the user declines to continue after failures. Afterwards
    ''' it releases the PDF document, reports failures and re-enables the controls.
    ''' </summary>
    Private Sub ProcessWaterMarks()
        Try

            WaterMarkInProgress = True
            FailedImages = 0
            SuccessiveFailed = 0
            CurrentImage = 0
            ' Progress is reported as a count of items (i + 1), not as a percentage, so
            ' RecordCount gives its upper bound.
            RecordCount = lstImages.Items.Count
            For i As Integer = 0 To lstImages.Items.Count - 1
                ' The worker blocks here between images while the event is reset. btnStartWatermarking_Click
                ' sets it before the loop can begin.
                resetevent.WaitOne()

                ' Invoke runs ProcessListItem synchronously on the UI thread, because it touches WPF
                ' controls that only their owning thread may use. So SuccessiveFailed, read right
                ' after, already reflects item i.
                lstImages.Dispatcher.Invoke(New ProcessListBoxItem(AddressOf ProcessListItem), i)
                ' The prompt appears exactly when the third consecutive failure occurs. Answering
                ' Yes lets the count grow past 3, so the user is not asked again until a success
                ' resets it.
                If SuccessiveFailed = 3 Then
                    If MsgBox(General.Phrases("187") & Environment.NewLine & Environment.NewLine & General.Phrases("188") & Environment.NewLine & Environment.NewLine & General.Phrases("189"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit For
                    End If
                End If
                GC.Collect()
                If Not BGWorker_SaveImages Is Nothing Then
                    Me.BGWorker_SaveImages.ReportProgress(i + 1)
                    If BGWorker_SaveImages.CancellationPending = True Then
                        ' On cancellation the final count is reported and the method returns
                        ' straight away, so none of the steps after the loop run on this path.
                        BGWorker_SaveImages.ReportProgress(_RecordCount)
                        Exit Sub
                    End If
                End If
            Next
            ' Releases the document object left from the last PDF save. In combined mode, every
            ' page has already been saved and closed by SaveImageOfControl.
            If Not IsNothing(doc) Then
                doc.Close()
                doc = Nothing
                PDFFileStream = Nothing
            End If
            If FailedImages <> 0 Then
                MsgBox(General.Phrases("14") & Environment.NewLine & Environment.NewLine & General.Phrases("190") &
                       Environment.NewLine & Environment.NewLine &
                       General.Phrases("191") & Environment.NewLine & Environment.NewLine & General.Phrases("192"), vbExclamation)
            End If
            ' Control state is changed through the dispatcher because these WPF controls belong to
            ' the UI thread.
            Me.Dispatcher.Invoke(New EnableDisableControls(AddressOf EnableControls))
            WaterMarkInProgress = False
            GC.Collect()
        Catch ex As Exception
            MsgBox(General.Phrases("41") + ex.ToString)
            WaterMarkInProgress = False
            If Not BGWorker_SaveImages Is Nothing Then BGWorker_SaveImages.CancelAsync()
        End Try
    End Sub

    ''' <summary>
    ''' Starts a batch. It needs at least one list entry, then shows the output options dialog
    ''' modally and continues only if the dialog set Proceed. It marks every entry as pending,
    ''' applies the chosen options, prepares the per-folder output directories and starts a new
    ''' BackgroundWorker before releasing resetevent.
    ''' </summary>
    Private Sub btnStartWatermarking_Click(sender As Object, e As RoutedEventArgs) Handles mnuStartWatermarking.Click, btnStartWatermarking.Click

        Try
            If lstImages.Items.Count < 1 Then
                MsgBox(Phrases("30"))
                Exit Sub
            End If
            OutputOptionsWindow.Instance.Proceed = False
            OutputOptionsWindow.Instance.Owner = Me
            If Not CopyrightData Is Nothing Then
                OutputOptionsWindow.Instance.MetadataPresent = True
            Else
                OutputOptionsWindow.Instance.MetadataPresent = False
            End If
            OutputOptionsWindow.Instance.ShowDialog()
            If OutputOptionsWindow.Instance.Proceed Then
                Try
                    PlayPauseMode = "P"
                    lblPause.Content = Phrases("370")
                    Dim pendingIcon As Uri = New Uri("/uMark;component/Images/uMark16.png", UriKind.Relative)
                    ' Every status icon is reset to the pending image so that results from an
                    ' earlier run do not carry over.
                    For p As Integer = 0 To lstImages.Items.Count - 1
                        Dim itm As ListBoxItem = DirectCast(lstImages.Items(p), ListBoxItem)
                        Dim ChildStack As StackPanel = DirectCast(itm.Content, StackPanel)
                        Dim statusIcon As Image = DirectCast(ChildStack.Children(1), Image)
                        statusIcon.Source = New BitmapImage(pendingIcon)
                    Next

                    DisableControls()

                    If SaveLastWatermark = True Then
                        SaveLastWatermarkSettings()
                    End If

                    ' OutputFormat must be assigned before the directories below are computed and
                    ' before the worker starts, since both read it.
                    OutputFormat = OutputOptionsWindow.Instance.OutputFormat
                    If OutputFormat.KeepDirectoryStructure And OutputFormat.CombineToSinglePDF = False Then
                        For Each row As InputImage In InputImageList
                            ' Each source folder is mirrored under OutputPath by removing colons
                            ' and double backslashes. C:\Photos\Trip becomes
                            ' OutputPath\C\Photos\Trip, and \\server\share\x becomes
                            ' OutputPath\server\share\x.
                            row.OutputDirectory = Path.Combine(OutputFormat.OutputPath, row.ImageDirectory.Replace(":", "").Replace("\\", ""))
                        Next
                    End If
                    BGWorker_SaveImages = New System.ComponentModel.BackgroundWorker
                    BGWorker_SaveImages.WorkerSupportsCancellation = True
                    BGWorker_SaveImages.WorkerReportsProgress = True
                    If Not BGWorker_SaveImages.IsBusy = True Then
                        spProgress.Visibility = Windows.Visibility.Visible
                        btnCancel.IsEnabled = True
                        btnPause.IsEnabled = True
                        progressSave.IsEnabled = True
                        progressSave.Value = 0
                        txtProgress.Text = CStr(progressSave.Value) + "%"
                        BGWorker_SaveImages.RunWorkerAsync()

                        ResetWorker = True
                        resetevent.Set()
                    End If
                Catch ex As Exception
                    Main.LogError(ex)
                End Try

            End If
        Catch ex As Exception
            BGWorker_SaveImages.CancelAsync()
        End Try
    End Sub
    ''' <summary>
    ''' Points every InputImage whose directory equals SourcePath exactly at Outputpath. Entries for
    ''' other folders, including subfolders, are left alone.
    ''' </summary>
    Private Sub SetOutputDirectory(ByVal SourcePath As String, ByVal Outputpath As String)

        Dim matchingItems = InputImageList.FindAll(Function(item) item.ImageDirectory = SourcePath)
        For Each element As InputImage In matchingItems
            element.OutputDirectory = Outputpath
        Next
    End Sub
    ''' <summary>
    ''' Walks SourcePath's subfolders recursively, mirroring each one under destinationPath and
    ''' assigning that path to its image entries. It descends only into folders that hold at least
    ''' one listed image, so a folder without direct images is skipped together with everything
    ''' under it.
    ''' </summary>
    Private Sub CreateDirectoryStructure(ByVal SourcePath As String, ByVal destinationPath As String)
        For Each child As String In System.IO.Directory.GetDirectories(SourcePath)

            If IsNothing(InputImageList.Find(Function(g) g.ImageDirectory = child)) = False Then
                ' SourcePath is expected to have no trailing separator, because the +1 skips the
                ' separator. D:\In\A under D:\In gives A, and the destination becomes
                ' destinationPath\A.
                Dim NewFolder As String = child.Substring(SourcePath.Length + 1)
                Dim NewDestination As String = System.IO.Path.Combine(destinationPath, NewFolder)
                SetOutputDirectory(child, NewDestination)
                CreateDirectoryStructure(System.IO.Path.Combine(SourcePath, NewFolder), NewDestination)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True when childPath lies below parentPath at any depth. The walk starts at the
    ''' child's parent, so a path is not counted as its own subfolder. Both paths must be absolute
    ''' for the Uri constructor to accept them.
    ''' </summary>
    Public Function IsSubfolder(ByVal parentPath As String, ByVal childPath As String) As Boolean
        Dim parentUri As New Uri(parentPath)
        Dim dirInfo As DirectoryInfo = (New DirectoryInfo(childPath)).Parent
        While Not dirInfo Is Nothing
            If New Uri(dirInfo.FullName) = parentUri Then
                Return True
            End If
            dirInfo = dirInfo.Parent
        End While
        Return False
    End Function
    ''' <summary>
    ''' Returns True when any entry's ImageDirectory is a strict ancestor of SourcePath, checked
    ''' through IsSubfolder.
    ''' </summary>
    Public Function HasParent(ByVal SourcePath As String, ByVal DistinctFolder As System.Collections.Generic.IEnumerable(Of InputImage)) As Boolean
        For Each item As InputImage In DistinctFolder
            If IsSubfolder(item.ImageDirectory, SourcePath) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Left-pads Num with zeros up to Len characters, so "3" becomes "03". A value already at least
    ''' Len long, such as "12" or "2024" with Len 2, is returned unchanged.
    ''' </summary>
    Private Function AdjustLength(Num As String, Len As Integer) As String
        If Not Num.ToString.Length >= Len Then
            Do While Not Num.ToString.Length >= Len
                Num = "0" + Num
            Loop
        End If

        Return Num
    End Function
End Class
