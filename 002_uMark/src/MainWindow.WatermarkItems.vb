' Manages the watermark layers that sit over the preview image. Selecting an entry in lstImages
' loads that file into the preview. The add menus open a settings dialog, seeded from
' PreviousWatermark when the type matches, and hand the result to RemoveEmptyWaterMarks.
' AddWaterMarkItem creates two linked objects for each watermark: a row in lvWatermarks whose Tag
' is the Watermark, and an empty named Label on CanvasPreview, both keyed by LabelName.
' MakeShapeWatermark, MakeQRWatermark or MakeWatermark fill that label, and PositionWatermarks
' aligns it. The checkbox handlers, WatermarkSizeChanged and the refresh and remove methods all
' find the pair again through LabelName and FindLabel, skipping filter rows in the list.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Gma.QrCodeNet.Encoding.Windows.WPF

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does nothing while WaterMarkInProgress is True, so changing the image selection cannot
    ''' disturb a watermarking run.
    ''' </summary>
    Private Sub lstImages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstImages.SelectionChanged
        If WaterMarkInProgress = False Then
            Try
                If lstImages.SelectedIndex >= 0 Then
                    ' Each lstImages item holds a StackPanel, and the Label at child index 2
                    ' carries the full image path read below.
                    Dim s As StackPanel = lstImages.SelectedItem.content
                    ' SetCurrentImage runs before the file check, so it runs even when the
                    ' selected file no longer exists.
                    SetCurrentImage()
                    Dim ImagePath As String = DirectCast(s.Children(2), Label).Content
                    If File.Exists(ImagePath) Then
                        ' imgPreview.Tag keeps the current image path. The add-watermark handlers
                        ' copy it into PreviewImage, and MakeQRWatermark passes it to ParseMacros.
                        imgPreview.Tag = ImagePath

                        MakeFilterImage()
                        ' btnFitScreen acts as the flag for all five view buttons. They are
                        ' enabled together the first time an existing image is shown.
                        If btnFitScreen.IsEnabled = False Then
                            btnFitScreen.IsEnabled = True
                            btnFullSize.IsEnabled = True
                            btnZoomIn.IsEnabled = True
                            btnZoomOut.IsEnabled = True
                            btnFullScreen.IsEnabled = True
                        End If

                        ' FitScreenMode decides whether the new image is shown scaled to the
                        ' window or at full size.
                        If FitScreenMode = True Then
                            FitScreen()
                        Else
                            FullSize()
                        End If
                    Else
                        ' A missing file only raises a message (phrase 293 followed by the path).
                        ' The preview keeps whatever it showed before.
                        MsgBox(Phrases("293") & ImagePath)
                    End If
                End If
            Catch ex As Exception
                ' Errors are logged and swallowed, so a failing load never escapes the selection
                ' event.
                LogError(ex)
            End Try
        End If
    End Sub

    Private Sub mniExit_Click(sender As Object, e As RoutedEventArgs) Handles mniExit.Click
        Application.Current.Shutdown()
    End Sub


    ''' <summary>
    ''' Opens the add menu as a popup anchored above the button. Target and placement are set before
    ''' IsOpen so the menu opens in the right place.
    ''' </summary>
    Private Sub btnAddWatermark_Click(sender As Object, e As RoutedEventArgs) Handles btnAddWatermark.Click
        Try
            mnuAddWatermark.PlacementTarget = btnAddWatermark
            mnuAddWatermark.Placement = PlacementMode.Top

            mnuAddWatermark.IsOpen = True
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both text menu entries. If the previous watermark was also text, it is reused as the
    ''' template after its LabelName, Text and ImagePath are cleared, so only its styling carries
    ''' over and it no longer points at the canvas label of the earlier watermark.
    ''' </summary>
    Private Sub mniAddTextWatermark_Click(sender As Object, e As RoutedEventArgs) Handles mniAddTextWatermark.Click, mniAddTextWaterMark2.Click
        Try
            If CheckToAddWatermark() Then
                Dim tWatermark = New Watermark(WatermarkType.Text)

                ' The dialog gets the current canvas size before it opens.
                WatermarkSettingsWindow.Instance.PreviewImageWidth = CanvasPreview.ActualWidth
                WatermarkSettingsWindow.Instance.PreviewImageHeight = CanvasPreview.ActualHeight
                If PreviousWatermark IsNot Nothing Then
                    If PreviousWatermark.Type = WatermarkType.Text Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        ' The PreviousWatermark instance itself, not a copy, becomes the dialog's
                        ' WMark.
                        WatermarkSettingsWindow.Instance.WMark = PreviousWatermark
                    Else
                        WatermarkSettingsWindow.Instance.WMark = tWatermark
                    End If
                Else
                    WatermarkSettingsWindow.Instance.WMark = tWatermark
                End If

                ' PreviewImage must be set before LoadEXIFTags. If imgPreview.Tag is Nothing,
                ' ToString throws and the Catch below logs it.
                PreviewImage = imgPreview.Tag.ToString
                WatermarkSettingsWindow.Instance.LoadEXIFTags()
                WatermarkSettingsWindow.Instance.Owner = Me
                ' ShowDialog blocks until the dialog closes, so WMark read on the next line is the
                ' dialog's final watermark.
                WatermarkSettingsWindow.Instance.ShowDialog()

                tWatermark = WatermarkSettingsWindow.Instance.WMark
                RemoveEmptyWaterMarks(tWatermark)

            Else
                ' When CheckToAddWatermark returns False, no dialog opens and ProFeatureLimitation
                ' is called with phrase 196.
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the text handler, for image watermarks. Unlike text and QR, it neither sets
    ''' PreviewImage nor calls LoadEXIFTags.
    ''' </summary>
    Private Sub mniAddImageWatermark_Click(sender As Object, e As RoutedEventArgs) Handles mniAddImageWatermark.Click, mniAddImageWaterMark2.Click
        Try
            If CheckToAddWatermark() Then
                Dim imgWatermark As New Watermark(WatermarkType.Image)

                WatermarkSettingsWindow.Instance.PreviewImageWidth = CanvasPreview.ActualWidth
                WatermarkSettingsWindow.Instance.PreviewImageHeight = CanvasPreview.ActualHeight
                If PreviousWatermark IsNot Nothing Then
                    If PreviousWatermark.Type = WatermarkType.Image Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        WatermarkSettingsWindow.Instance.WMark = PreviousWatermark
                    Else
                        WatermarkSettingsWindow.Instance.WMark = imgWatermark
                    End If
                Else
                    WatermarkSettingsWindow.Instance.WMark = imgWatermark
                End If

                WatermarkSettingsWindow.Instance.Owner = Me
                WatermarkSettingsWindow.Instance.ShowDialog()

                imgWatermark = WatermarkSettingsWindow.Instance.WMark
                RemoveEmptyWaterMarks(imgWatermark)
            Else
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' QR variant of the add flow. It uses QRWindowSettings and its WQRMark, sets PreviewImage
    ''' first, and does not pass the canvas size.
    ''' </summary>
    Private Sub mniAddQRCode_Click(sender As Object, e As RoutedEventArgs) Handles mniAddQRCode.Click, mniAddQRCode2.Click
        Try
            If CheckToAddWatermark() Then
                PreviewImage = imgPreview.Tag.ToString
                Dim qrWatermark = New Watermark(WatermarkType.QRCode)

                If PreviousWatermark IsNot Nothing Then
                    If PreviousWatermark.Type = WatermarkType.QRCode Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        QRWindowSettings.Instance.WQRMark = PreviousWatermark
                    Else
                        QRWindowSettings.Instance.WQRMark = qrWatermark
                    End If
                Else
                    QRWindowSettings.Instance.WQRMark = qrWatermark
                End If

                QRWindowSettings.Instance.LoadEXIFTags()
                QRWindowSettings.Instance.Owner = Me
                QRWindowSettings.Instance.ShowDialog()

                qrWatermark = QRWindowSettings.Instance.WQRMark
                RemoveEmptyWaterMarks(qrWatermark)
            Else
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' WMarkCount only grows in this code, so each call names its label uniquely: the third call
    ''' yields "WMark3". That name joins the list row (Tag = w) to the canvas Label (Name =
    ''' LabelName) that FindLabel looks up.
    ''' </summary>
    Public Sub AddWaterMarkItem(w As Watermark, Optional MakeWatermarkChanges As Boolean = True)
        WMarkCount += 1
        w.LabelName = "WMark" & WMarkCount

        Dim wListViewItem As New ListViewItem
        wListViewItem.Tag = w

        Dim sp As StackPanel
        Dim wImg As Image
        Dim wLbl As Label
        Dim imgSource As Uri
        Dim chkWatermark As CheckBox
        Dim objWatermark As Label

        sp = New StackPanel
        wImg = New Image
        wLbl = New Label

        sp.Orientation = Orientation.Horizontal
        If w.Type = WatermarkType.Text Then
            imgSource = New System.Uri("/uMark;component/Images/Normal.png", UriKind.Relative)
            ' Line breaks become spaces so the row shows one line. For example, "A" & vbCrLf & "B"
            ' shows as "A B".
            wLbl.Content = w.Text.Replace(Environment.NewLine, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbCrLf, " ")
        ElseIf w.Type = WatermarkType.Shape Then
            ' ShapeCount is raised only for shape watermarks.
            ShapeCount += 1
            imgSource = New System.Uri("/uMark;component/Images/addShape.png", UriKind.Relative)
            wLbl.Content = "Shape" & " - " & w.ShapeType.ToString
        ElseIf w.Type = WatermarkType.QRCode Then
            imgSource = New System.Uri("/uMark;component/Images/qr_icon.png", UriKind.Relative)
            wLbl.Content = w.Text.Replace(Environment.NewLine, " ")
        Else
            ' Every type other than Text, Shape and QRCode falls here and is listed by its image
            ' file name.
            imgSource = New System.Uri("/uMark;component/Images/image.png", UriKind.Relative)
            wLbl.Content = IO.Path.GetFileName(w.ImagePath)
        End If

        ' Pack URIs relative to the uMark assembly load a 16×16 type icon for the row.
        wImg.Source = New BitmapImage(imgSource)
        wImg.Width = 16
        wImg.Height = 16
        wLbl.Padding = New Thickness(0)

        wLbl.Margin = New Thickness(4, 0, 0, 0)
        wLbl.VerticalContentAlignment = VerticalAlignment.Center

        chkWatermark = New CheckBox
        chkWatermark.Margin = New Thickness(2)

        ' IsChecked is set before the handlers are attached, so this initial value does not fire
        ' WatermarkCheck_Checked. That handler would look up a canvas label that is only added
        ' further down.
        If w.IsEnabled = True Then
            chkWatermark.IsChecked = True
        Else
            chkWatermark.IsChecked = False
        End If

        AddHandler chkWatermark.Checked, AddressOf WatermarkCheck_Checked
        AddHandler chkWatermark.Unchecked, AddressOf WatermarkCheck_UnChecked

        ' Child order is checkbox, icon, text. RefreshWaterMark relies on the text being at index
        ' 2, and the checkbox handlers walk back up through Parent.
        sp.Children.Add(chkWatermark)
        sp.Children.Add(wImg)
        sp.Children.Add(wLbl)

        wListViewItem.Content = sp
        lvWatermarks.Items.Add(wListViewItem)

        ' The canvas label starts empty and carries only the name. The Make* methods fill its
        ' content later.
        objWatermark = New Label
        objWatermark.Name = w.LabelName
        CanvasPreview.Children.Add(objWatermark)

        SaveLastWatermark = True
        ' Rendering is skipped when the caller asks for none or when no preview image is loaded.
        ' The label then stays empty until RefreshWatermarks or RefreshWaterMark draws it.
        If MakeWatermarkChanges AndAlso IsNothing(imgPreview.Source) = False Then
            If w.Type = WatermarkType.Shape Then
                MakeShapeWatermark(w)
            ElseIf w.Type = WatermarkType.QRCode Then
                MakeQRWatermark(w)
            Else
                MakeWatermark(w)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders a QR watermark into its canvas label. The encoded text is the watermark text after
    ''' ParseMacros has expanded it against the current image path.
    ''' </summary>
    Private Sub MakeQRWatermark(w As Watermark)
        Try
            Dim wLabel As Label = FindLabel(w.LabelName)
            If wLabel Is Nothing Then Exit Sub

            ' Empty text clears the label and leaves all other label settings as they were.
            If String.IsNullOrEmpty(w.Text) = False Then
                ' Tag links the label back to its Watermark for the mouse handlers and
                ' WatermarkSizeChanged.
                wLabel.Tag = w
                wLabel.Padding = New Thickness(0)

                Dim qrControl = New QrCodeGeoControl()
                qrControl.Text = ParseMacros(w.Text, imgPreview.Tag.ToString())
                ' The light modules use ShadowColor, and the dark modules are always black.
                qrControl.LightBrush = New SolidColorBrush(w.ShadowColor)
                qrControl.DarkBrush = Brushes.Black

                Dim WaterMarkWidth As Integer
                ' In percentage mode the stored value is a fraction of the preview image. For
                ' example, ResizeWidth 0.25 on an 800-pixel-wide image gives 200. Assigning to
                ' Integer rounds, so 0.25 × 801 = 200.25 becomes 200.
                If w.ResizeFormat = ResizeType.Percentage Then
                    If w.ResizeByWidth Then
                        WaterMarkWidth = w.ResizeWidth * ImageActualWidth
                    Else
                        WaterMarkWidth = w.ResizeHeight * ImageActualHeight
                    End If
                Else
                    WaterMarkWidth = w.Width
                End If


                ' The QR code is square: a single size drives both width and height.
                qrControl.Width = WaterMarkWidth
                qrControl.Height = WaterMarkWidth

                wLabel.Content = qrControl
                PositionWatermarks(w)
                wLabel.Cursor = Cursors.SizeAll
                ' Each handler is removed before it is added, so repeated renders of the same
                ' label never attach it twice.
                RemoveHandler wLabel.MouseDown, AddressOf Handle_MouseDown
                AddHandler wLabel.MouseDown, AddressOf Handle_MouseDown
                RemoveHandler wLabel.MouseDoubleClick, AddressOf Handle_DoubleClick
                AddHandler wLabel.MouseDoubleClick, AddressOf Handle_DoubleClick
                RemoveHandler wLabel.MouseUp, AddressOf Handle_MouseUp
                AddHandler wLabel.MouseUp, AddressOf Handle_MouseUp
                RemoveHandler wLabel.MouseMove, AddressOf Handle_MouseMove
                AddHandler wLabel.MouseMove, AddressOf Handle_MouseMove

                If w.IsEnabled Then
                    wLabel.Visibility = Visibility.Visible
                Else
                    ' Hidden keeps the label in the canvas layout, unlike Collapsed, so its
                    ' position is kept while switched off.
                    wLabel.Visibility = Visibility.Hidden
                End If
            Else
                wLabel.Content = Nothing
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the Watermark by walking checkbox → StackPanel → ListViewItem.Tag, which depends on the
    ''' row layout built in AddWaterMarkItem. It then shows the matching canvas label.
    ''' </summary>
    Private Sub WatermarkCheck_Checked(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = DirectCast(sender, CheckBox)
        Dim sp As StackPanel = cb.Parent
        Dim lvi As ListViewItem = sp.Parent
        Dim w As Watermark = lvi.Tag

        Dim wLabel As Label = FindLabel(w.LabelName)
        w.IsEnabled = True
        wLabel.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Mirror of WatermarkCheck_Checked: clears IsEnabled and hides the canvas label.
    ''' </summary>
    Private Sub WatermarkCheck_UnChecked(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = DirectCast(sender, CheckBox)
        Dim sp As StackPanel = cb.Parent
        Dim lvi As ListViewItem = sp.Parent
        Dim w As Watermark = lvi.Tag

        Dim wLabel As Label = FindLabel(w.LabelName)
        w.IsEnabled = False
        wLabel.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Builds a WPF shape inside the watermark's label. Width and height are each either absolute
    ''' or a fraction of the preview image, chosen independently. For example, ResizeWidth 0.5 on a
    ''' 600-pixel-wide image gives 300.
    ''' </summary>
    Private Sub MakeShapeWatermark(wShape As Watermark)
        Dim objLabel As Label = FindLabel(wShape.LabelName)
        If objLabel IsNot Nothing Then
            objLabel.Tag = wShape
            objLabel.Content = ""
            objLabel.Padding = New Thickness(0)

            Dim WaterMarkWidth As Integer
            Dim WaterMarkHeight As Integer
            If wShape.ResizeWidthByPercent Then
                WaterMarkWidth = wShape.ResizeWidth * ImageActualWidth
            Else
                WaterMarkWidth = wShape.Width
            End If

            If wShape.ResizeHeightByPercent Then
                WaterMarkHeight = wShape.ResizeHeight * ImageActualHeight
            Else
                WaterMarkHeight = wShape.Height
            End If

            Dim objShape As System.Windows.Shapes.Shape
            If wShape.ShapeType = WatermarkShapeType.Rectangle Then
                objShape = New Windows.Shapes.Rectangle

            ElseIf wShape.ShapeType = WatermarkShapeType.Ellipse Then
                objShape = New Windows.Shapes.Ellipse

            Else
                ' Any shape type other than Rectangle or Ellipse is drawn as a polygon whose
                ' vertex count comes from Sides, laid out by poly.
                objShape = New Windows.Shapes.Polygon
                Dim myPointCollection As PointCollection = poly(wShape.Sides, WaterMarkHeight, WaterMarkWidth)
                DirectCast(objShape, Windows.Shapes.Polygon).Points = myPointCollection
            End If
            objShape.Height = WaterMarkHeight
            objShape.Width = WaterMarkWidth
            ' The label gets the same size as the shape, so a resize of the label can be copied
            ' back to the shape in WatermarkSizeChanged.
            objLabel.Height = WaterMarkHeight
            objLabel.Width = WaterMarkWidth

            If wShape.IsGradient Then
                Dim objBrush As GradientBrush = Nothing
                ' Horizontal runs top to bottom, Vertical runs left to right, DiagonalLeft runs
                ' top-left to bottom-right, and DiagonalRight runs the reverse. If GradientType
                ' matches no case, objBrush stays Nothing and the shape gets no fill.
                Select Case wShape.GradientType
                    Case WatermarkFill.Horizontal
                        objBrush = New LinearGradientBrush
                        DirectCast(objBrush, LinearGradientBrush).StartPoint = New Point(0.5, 0)
                        DirectCast(objBrush, LinearGradientBrush).EndPoint = New Point(0.5, 1)
                        objBrush.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                        objBrush.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))

                    Case WatermarkFill.Vertical
                        objBrush = New LinearGradientBrush
                        DirectCast(objBrush, LinearGradientBrush).StartPoint = New Point(0, 0.5)
                        DirectCast(objBrush, LinearGradientBrush).EndPoint = New Point(1, 0.5)
                        objBrush.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                        objBrush.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))

                    Case WatermarkFill.DiagonalLeft
                        objBrush = New LinearGradientBrush
                        DirectCast(objBrush, LinearGradientBrush).StartPoint = New Point(0, 0)
                        DirectCast(objBrush, LinearGradientBrush).EndPoint = New Point(1, 1)
                        objBrush.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                        objBrush.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))

                    Case WatermarkFill.DiagonalRight
                        objBrush = New LinearGradientBrush
                        DirectCast(objBrush, LinearGradientBrush).StartPoint = New Point(1, 1)
                        DirectCast(objBrush, LinearGradientBrush).EndPoint = New Point(0, 0)
                        objBrush.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                        objBrush.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))

                    Case WatermarkFill.Radial
                        objBrush = New RadialGradientBrush
                        objBrush.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                        objBrush.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
                End Select
                objShape.Fill = objBrush
            Else
                objShape.Fill = New SolidColorBrush(wShape.SolidColor)
            End If
            ' A LayoutTransform makes the layout use the rotated bounds of the label.
            Dim myRT As New RotateTransform(wShape.Rotation)
            objLabel.LayoutTransform = myRT

            objLabel.Content = objShape
            objShape = Nothing
            ' Transparency is a percentage turned into opacity: 30 gives (100 − 30) / 100 = 0.7.
            objLabel.Opacity = (100 - wShape.Transparency) / 100

            PositionWatermarks(wShape)
            objLabel.Cursor = Cursors.SizeAll
            RemoveHandler objLabel.MouseDoubleClick, AddressOf Handle_DoubleClick
            AddHandler objLabel.MouseDoubleClick, AddressOf Handle_DoubleClick
            ' In "Free" mode only the double-click is wired for shapes: MouseDown captures the mouse
            ' and MouseUp releases it, so they come together with MouseMove.
            If Mode <> "Free" Then
                RemoveHandler objLabel.MouseDown, AddressOf Handle_MouseDown
                AddHandler objLabel.MouseDown, AddressOf Handle_MouseDown
                RemoveHandler objLabel.MouseUp, AddressOf Handle_MouseUp
                AddHandler objLabel.MouseUp, AddressOf Handle_MouseUp
                RemoveHandler objLabel.MouseMove, AddressOf Handle_MouseMove
                AddHandler objLabel.MouseMove, AddressOf Handle_MouseMove
            End If

            If wShape.IsEnabled Then
                objLabel.Visibility = Visibility.Visible
            Else
                objLabel.Visibility = Visibility.Hidden
            End If
        End If
    End Sub

    ''' <summary>
    ''' The alignment and margin are reset first, so switching away from Custom leaves no old offset
    ''' behind. Custom pins the label to the top-left corner and shifts it by CustomPositionLeft and
    ''' CustomPositionTop.
    ''' </summary>
    Private Sub PositionWatermarks(w As Watermark)
        Dim objWatermark As Label = FindLabel(w.LabelName)

        If objWatermark IsNot Nothing Then

            objWatermark.HorizontalAlignment = HorizontalAlignment.Left
            objWatermark.VerticalAlignment = VerticalAlignment.Top
            objWatermark.Margin = New Thickness(0, 0, 0, 0)

            Select Case w.Position
                Case WatermarkPosition.TopLeft
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Left
                    objWatermark.VerticalAlignment = VerticalAlignment.Top
                Case WatermarkPosition.TopCenter
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Center
                    objWatermark.VerticalAlignment = VerticalAlignment.Top
                Case WatermarkPosition.TopRight
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Right
                    objWatermark.VerticalAlignment = VerticalAlignment.Top
                Case WatermarkPosition.MiddleLeft
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Left
                    objWatermark.VerticalAlignment = VerticalAlignment.Center
                Case WatermarkPosition.MiddleCenter
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Center
                    objWatermark.VerticalAlignment = VerticalAlignment.Center
                Case WatermarkPosition.MiddleRight
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Right
                    objWatermark.VerticalAlignment = VerticalAlignment.Center
                Case WatermarkPosition.BottomLeft
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Left
                    objWatermark.VerticalAlignment = VerticalAlignment.Bottom
                Case WatermarkPosition.BottomCenter
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Center
                    objWatermark.VerticalAlignment = VerticalAlignment.Bottom
                Case WatermarkPosition.BottomRight
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Right
                    objWatermark.VerticalAlignment = VerticalAlignment.Bottom
                Case WatermarkPosition.Custom
                    objWatermark.HorizontalAlignment = HorizontalAlignment.Left
                    objWatermark.VerticalAlignment = VerticalAlignment.Top
                    objWatermark.Margin = New Thickness(w.CustomPositionLeft, w.CustomPositionTop, 0, 0)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Copies a new on-screen size of a watermark label back into its Watermark. Labels without
    ''' content and tiled watermarks are ignored. Shapes take the size directly. Images keep the
    ''' aspect ratio of originalWidth and originalHeight.
    ''' </summary>
    Private Sub WatermarkSizeChanged(sender As Object, e As SizeChangedEventArgs)

        If DirectCast(sender, Label).Content Is Nothing = False Then
            Dim wOrg As Watermark = DirectCast(DirectCast(sender, Label).Tag, Watermark)
            If wOrg.HorizontalTiling = False And wOrg.VerticalTiling = False Then
                If wOrg.Type = WatermarkType.Shape Then
                    SaveLastWatermark = True
                    wOrg.Height = e.NewSize.Height
                    wOrg.Width = e.NewSize.Width

                    Dim objShape As System.Windows.Shapes.Shape = DirectCast(DirectCast(sender, Label).Content, System.Windows.Shapes.Shape)
                    objShape.Height = e.NewSize.Height
                    objShape.Width = e.NewSize.Width
                    ' Polygon points are absolute coordinates, so they must be rebuilt for the new
                    ' size. Rectangles and ellipses just stretch.
                    If wOrg.ShapeType = WatermarkShapeType.Polygon Then
                        DirectCast(objShape, Windows.Shapes.Polygon).Points = poly(wOrg.Sides, wOrg.Height, wOrg.Width)
                    End If
                ElseIf wOrg.Type = WatermarkType.Image Then
                    Dim wSender As Label = DirectCast(sender, Label)
                    Dim wContent As Label = DirectCast(wSender.Content, Label)
                    ' This check stops re-entry. Setting wSender's size below raises SizeChanged
                    ' again, but by then outer and inner sizes match and nothing more happens.
                    If wSender.Height <> wContent.Height Or wSender.Width <> wContent.Width Then
                        If e.NewSize.Width > 0 And e.NewSize.Height > 0 Then
                            SaveLastWatermark = True
                            If wOrg.Height > 0 And wOrg.Width > 0 Then
                                wOrg.ResizeImage = True
                                wOrg.ResizeFormat = ResizeType.Percentage
                                ' Worked example with an original of 400×200. With ResizeByWidth,
                                ' a new width of 100 gives height 0.5 × 100 = 50. Otherwise, a new
                                ' height of 80 gives width 2 × 80 = 160.
                                Dim origAspectRatio As Double = originalWidth / originalHeight
                                Dim origAspectRatio2 As Double = originalHeight / originalWidth

                                wOrg.Width = e.NewSize.Width
                                wOrg.Height = ((originalHeight / originalWidth) * e.NewSize.Width)

                                If wOrg.ResizeByWidth = False Then
                                    wOrg.Height = e.NewSize.Height
                                    wOrg.Width = origAspectRatio * e.NewSize.Height
                                Else
                                    wOrg.Width = e.NewSize.Width
                                    wOrg.Height = origAspectRatio2 * e.NewSize.Width
                                End If
                            Else
                                wOrg.Width = e.NewSize.Width
                                wOrg.Height = e.NewSize.Height
                            End If
                            wContent.Width = wOrg.Width
                            wContent.Height = wOrg.Height
                            wSender.Width = wOrg.Width
                            wSender.Height = wOrg.Height

                            ' The size is stored again as a fraction of the preview image, for
                            ' example 200 / 800 = 0.25, so later renders scale with the image.
                            If wOrg.ResizeImage Then
                                Dim PercentWidth As Double = wOrg.Width / ImageActualWidth
                                Dim PercentHeight As Double = wOrg.Height / ImageActualHeight
                                If wOrg.ResizeByWidth Then
                                    wOrg.ResizeWidth = PercentWidth
                                Else
                                    wOrg.ResizeWidth = PercentHeight
                                End If
                            End If
                        End If
                    End If

                End If
                ' A clone is saved, so the next add dialog of the same type starts from these
                ' settings without sharing this object.
                PreviousWatermark = wOrg.Clone
            End If
        End If
    End Sub
    ''' <summary>
    ''' Places nSides points evenly on the ellipse inside a Width×Height box. It starts at the right
    ''' middle point and steps 2π/nSides; because WPF's y axis points down, it goes clockwise on
    ''' screen. For nSides 4 and 100×60, rx = 50 and ry = 30, giving about (100,30), (50,60),
    ''' (0,30), (50,0). Integer division halves odd sizes downward, and nSides 0 gives an empty
    ''' collection.
    ''' </summary>
    Private Function poly(nSides As Integer, Height As Integer, Width As Integer) As PointCollection
        Dim pc As PointCollection = New PointCollection()
        Dim x As Double
        Dim y As Double
        Dim rx As Integer = Width \ 2
        Dim ry As Integer = Height \ 2
        Dim angle As Double = 0
        Dim incr As Double = Math.PI * 2 / nSides
        For i As Integer = 0 To (nSides - 1)
            x = rx + rx * Math.Cos(angle)
            y = ry + ry * Math.Sin(angle)
            pc.Add(New Point(x, y))
            angle += incr
        Next
        Return pc
    End Function
    ''' <summary>
    ''' Re-renders every watermark row. Rows without a Tag and rows tagged with a Filter are
    ''' skipped.
    ''' </summary>
    Private Sub RefreshWatermarks()
        For Each i As ListViewItem In lvWatermarks.Items
            If i.Tag IsNot Nothing Then
                If i.Tag.GetType <> GetType(Filter) Then
                    Dim w As Watermark = i.Tag
                    If w.Type = WatermarkType.Shape Then
                        MakeShapeWatermark(w)
                    ElseIf w.Type = WatermarkType.QRCode Then
                        MakeQRWatermark(w)
                    Else
                        MakeWatermark(w)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds the row whose watermark has the same LabelName, updates its caption and re-renders it.
    ''' The loop has no early exit, so every matching row is updated.
    ''' </summary>
    Public Sub RefreshWaterMark(w As Watermark)
        Try
            For Each i As ListViewItem In lvWatermarks.Items
                If i.Tag IsNot Nothing Then
                    If i.Tag.GetType <> GetType(Filter) Then
                        If DirectCast(i.Tag, Watermark).LabelName = w.LabelName Then
                            Dim sp As StackPanel = i.Content
                            If w.Type = WatermarkType.Text Then
                                DirectCast(sp.Children(2), Label).Content = w.Text.Replace(Environment.NewLine, " ")
                                MakeWatermark(w)
                            ElseIf w.Type = WatermarkType.Image Then
                                DirectCast(sp.Children(2), Label).Content = IO.Path.GetFileName(w.ImagePath)
                                MakeWatermark(w)
                            ElseIf w.Type = WatermarkType.QRCode Then
                                DirectCast(sp.Children(2), Label).Content = w.Text.Replace(Environment.NewLine, " ")
                                MakeQRWatermark(w)
                            ElseIf w.Type = WatermarkType.Shape Then
                                Dim str As String = DirectCast(sp.Children(2), Label).Content
                                ' Keeps the caption text before the first "-" and appends the new
                                ' shape type. For example, "Shape - Rectangle" becomes "Shape -
                                ' Ellipse".
                                str = str.Split(New Char() {"-"c})(0) & "- " & w.ShapeType.ToString
                                DirectCast(sp.Children(2), Label).Content = str
                                MakeShapeWatermark(w)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the first row whose LabelName matches, together with its canvas label.
    ''' </summary>
    Public Sub RemoveWaterMark(w As Watermark)
        Try
            For y As Integer = 0 To lvWatermarks.Items.Count - 1
                ' The filter row is skipped by reference before its Tag is cast to Watermark.
                If lvWatermarks.Items(y).Equals(FilterListItem) = False Then
                    If lvWatermarks.Items(y).Tag IsNot Nothing Then
                        If DirectCast(lvWatermarks.Items(y).Tag, Watermark).LabelName = w.LabelName Then
                            lvWatermarks.Items.RemoveAt(y)
                            CanvasPreview.Children.Remove(FindLabel(w.LabelName))
                            SaveLastWatermark = True
                            ' Exit For is required: the loop's upper bound was fixed before
                            ' RemoveAt, so continuing would step past the shortened list.
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts a percentage of a pixel length into points: pixels × 72 / DPI, using the screen's
    ''' DPI from a Graphics for the desktop window. For example, 10% of 600 px at 96 DPI gives 60 ×
    ''' 72 / 96 = 45. DpiY is used only when Pixel equals ImageActualHeight. On any error, 1 is
    ''' returned.
    ''' </summary>
    Private Function CalculateFontFromPixel(Pixel As Double, Percent As Double) As Integer
        Try
            Using GFX As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                If Pixel = ImageActualHeight Then
                    Return (((Percent / 100) * Pixel) * 72) / GFX.DpiY
                Else
                    Return (((Percent / 100) * Pixel) * 72) / GFX.DpiX
                End If
            End Using
        Catch ex As Exception
            LogError(ex)
            Return 1
        End Try
    End Function
End Class
