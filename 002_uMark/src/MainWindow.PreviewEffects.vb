Imports System.Xml
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Effects
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Ends a drag started elsewhere, which sets DragLabel, DragInProgress and
    ''' OriginalLabelMousePos. It turns the label's final spot into a corner anchor plus paddings on
    ''' its Watermark, which DragLabel.Tag must hold.
    ''' </summary>
    Private Sub Handle_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If DragInProgress = True Then
            DragLabel.ReleaseMouseCapture()
            DragInProgress = False
            ' A click that did not move the label, such as the first click of the double-click
            ' that opens the editor, leaves the watermark as it was.
            If Not DragMoved Then
                DragLabel = Nothing
                Exit Sub
            End If

            ' Widths below come from the label that raised the event, while the Watermark comes
            ' from DragLabel.Tag.
            Dim l As Label = CType(sender, Label)

            Dim x, y As Integer
            Dim wt As Watermark
            wt = DragLabel.Tag

            ' Records the canvas size the paddings were measured against, next to the paddings
            ' themselves.
            wt.PositionIsRelative = True
            wt.PositionOriginalWidth = CanvasPreview.Width
            wt.PositionOriginalHeight = CanvasPreview.Height

            ' The corner is picked from the label's centre. Assigning the Double sum to an Integer
            ' rounds it.
            x = wt.DragX + l.ActualWidth / 2
            y = wt.DragY + l.ActualHeight / 2
            Dim Position As String = ""
            If x < CanvasPreview.Width / 2 Then
                Position = Position & "Left"
            Else
                Position = Position & "Right"
            End If
            If y < CanvasPreview.Height / 2 Then
                Position = Position & "Top"
            Else
                Position = Position & "Bottom"
            End If

            ' Only the two paddings next to the chosen corner are kept; the others are zeroed.
            ' Example: canvas 800x600, label 100x40, DragX 500 and DragY 50 give a centre of
            ' 550,70, so RightTop; PaddingTop is 50 and PaddingRight is 800 - (100 + 500) = 200.
            Select Case Position
                Case "LeftTop"
                    wt.Position = WatermarkPosition.TopLeft
                    wt.PaddingLeft = wt.DragX
                    wt.PaddingTop = wt.DragY

                    wt.PaddingRight = 0
                    wt.PaddingBottom = 0
                Case "RightTop"
                    wt.Position = WatermarkPosition.TopRight
                    wt.PaddingLeft = 0
                    wt.PaddingTop = wt.DragY
                    wt.PaddingRight = CanvasPreview.Width - (l.ActualWidth + wt.DragX)
                    wt.PaddingBottom = 0
                Case "LeftBottom"
                    wt.Position = WatermarkPosition.BottomLeft
                    wt.PaddingLeft = wt.DragX
                    wt.PaddingTop = 0
                    wt.PaddingRight = 0
                    wt.PaddingBottom = CanvasPreview.Height - (l.ActualHeight + wt.DragY)
                Case "RightBottom"
                    wt.Position = WatermarkPosition.BottomRight
                    wt.PaddingLeft = 0
                    wt.PaddingTop = 0
                    wt.PaddingRight = CanvasPreview.Width - (l.ActualWidth + wt.DragX)
                    wt.PaddingBottom = CanvasPreview.Height - (l.ActualHeight + wt.DragY)
            End Select
            ' Clearing DragLabel ends the drag, so later moves and releases are ignored until a
            ' new drag starts.
            DragLabel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Keeps the label's top-left at the pointer position on the canvas minus the grab offset, so
    ''' the point that was grabbed stays under the pointer.
    ''' </summary>
    Private Sub Handle_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If DragInProgress = True Then
            Dim l As Point = e.GetPosition(CanvasPreview)
            ' Pointer position relative to the label itself; it is compared with the grab point to
            ' detect real movement.
            Dim l2 As Point = e.GetPosition(sender)
            Dim x As Double = l.X - OriginalLabelMousePos.X
            Dim y As Double = l.Y - OriginalLabelMousePos.Y
            ' The label moves when either coordinate differs from the grab point, so straight
            ' horizontal or vertical drags move it too.
            If l2.X <> OriginalLabelMousePos.X Or l2.Y <> OriginalLabelMousePos.Y Then
                ' Left and Top alignment make the Margin's left and top values an absolute offset
                ' from the container's top-left corner.
                DragLabel.HorizontalAlignment = HorizontalAlignment.Left
                DragLabel.VerticalAlignment = VerticalAlignment.Top
                DragLabel.Margin = New Thickness(x, y, 0, 0)
                DragMoved = True
                ' DragX and DragY are stored on the Watermark because Handle_MouseUp reads them
                ' from there, not from the label's margin.
                Dim draggedWatermark As Watermark = DragLabel.Tag
                draggedWatermark.DragX = x
                draggedWatermark.DragY = y
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False only in Free mode when lstImages holds exactly 50 items. In any other mode it
    ''' always returns True.
    ''' </summary>
    Public Function CheckToAddImage() As Boolean
        Dim Notify As Boolean = True

        ''MAJOR FEATURE ADD IMAGE LIMITATION
        If Main.Mode = "Free" Then
            If lstImages.Items.Count = 50 Then
                Notify = False
            End If
        End If
        Return Notify
    End Function

    ''' <summary>
    ''' Returns False only in Free mode when lvWatermarks holds exactly 2 items. The filter row that
    ''' MakeFilterItem inserts into the same list counts toward this.
    ''' </summary>
    Public Function CheckToAddWatermark() As Boolean
        Dim Notify As Boolean = True

        ''MAJOR FEATURE SINGLE WATERMARK
        If Main.Mode = "Free" Then
            If lvWatermarks.Items.Count = 2 Then
                Notify = False
            End If
        End If
        Return Notify
    End Function

    'Gets the number of degrees to rotate an image from the orientation value of the EXIF
    Function GetRotationAngleFromOrientation(ByVal orientation) As Integer
        Try
            ' The EXIF orientation code is mapped to a clockwise angle: 3 is 180, 6 is 90 and 8 is
            ' 270. Mirrored orientations and unknown codes give 0, so no rotation.
            Select Case CInt(orientation)
                Case 3
                    Return 180
                Case 6
                    Return 90
                Case 8
                    Return 270
                Case Else
                    Return 0
            End Select
        Catch ex As Exception
            ' A value that CInt cannot convert, such as non-numeric text, also gives 0 instead of
            ' an error.
            Return 0
        End Try
    End Function

    'Gets the Rotation setting with value in degrees
    Function GetRotationFromOrientation(orientation As Integer) As System.Windows.Media.Imaging.Rotation
        ' Besides returning the Rotation enum value, this sets the Rotation field for codes 3, 6
        ' and 8. Other codes leave the field as it was.
        Select Case orientation
            Case 3
                Rotation = 180
                Return System.Windows.Media.Imaging.Rotation.Rotate180
            Case 6
                Rotation = 90
                Return System.Windows.Media.Imaging.Rotation.Rotate90
            Case 8
                Rotation = 270
                Return System.Windows.Media.Imaging.Rotation.Rotate270
            Case Else
                Return System.Windows.Media.Imaging.Rotation.Rotate0
        End Select
    End Function

    'OptionPanel AutoRotate True
    Private Sub mniAutoRotateImages_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAutoRotateImages.Checked
        ' The IsLoaded check keeps check-state changes made while the window is still loading from
        ' writing to the registry or redrawing.
        If Me.IsLoaded Then
            Try
                ' Stores "1" under the current user's registry key so the choice is kept between
                ' runs.
                Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "AutoRotate", "1")
                If imgPreview.Tag IsNot Nothing Then
                    ' 274 is the EXIF Orientation tag. The value is read from the file whose path
                    ' is in imgPreview.Tag.
                    Dim exifO = General.GetEXIFValue(274, CStr(imgPreview.Tag), "")
                    Rotation = GetRotationAngleFromOrientation(exifO)
                    ' MakeFilterImage reads mniAutoRotateImages.IsChecked and sets Rotation from
                    ' the file again before drawing.
                    MakeFilterImage()
                End If
            Catch ex As Exception
                Main.LogError(ex)
            End Try
        End If
    End Sub

    'OptionPanel AutoRotate False
    Private Sub mniAutoRotateImages_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAutoRotateImages.Unchecked
        If Me.IsLoaded Then
            Try
                ' Stores "0" so auto-rotation stays off on the next start.
                Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "AutoRotate", "0")
                If imgPreview.Tag IsNot Nothing Then
                    Rotation = 0
                    MakeFilterImage()
                End If
            Catch ex As Exception
                Main.LogError(ex)
            End Try
        End If
    End Sub

    'Adds the Borders in the preview
    Public Sub AddEffects(Effect As PhotoEffects, DefaultEffect As Boolean)
        ' All four sides use RightBorderColor; only the thicknesses differ per side.
        Dim effectBorderThickness As New Thickness(Effect.LeftBorderThickness, Effect.TopBorderThickness, Effect.RightBorderThickness, Effect.BottomBorderThickness)

        ' On-border mode draws the border inside the canvas and grows the canvas, so watermarks
        ' can be placed on the border. Example: image width 800 with left 10 and right 20 gives a
        ' canvas and ImageActualWidth of 830.
        If Effect.ApplyWatermarkOnBorder Then
            ImageBorder.BorderThickness = effectBorderThickness
            ImageBorder.BorderBrush = New SolidColorBrush(Effect.RightBorderColor)
            CanvasBorder.BorderThickness = New Thickness(0)
            CanvasPreview.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            CanvasPreview.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
            ImageActualWidth = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ImageActualHeight = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
        Else
            ' Otherwise the border sits on CanvasBorder around the canvas, and the canvas and
            ' ImageActualWidth/Height stay at the image size.
            ImageBorder.BorderThickness = New Thickness(0)
            CanvasBorder.BorderThickness = effectBorderThickness
            CanvasBorder.BorderBrush = New SolidColorBrush(Effect.RightBorderColor)
            CanvasPreview.Width = imgPreview.Width
            CanvasPreview.Height = imgPreview.Height
            ImageActualWidth = imgPreview.Width
            ImageActualHeight = imgPreview.Height
        End If

        ' Only default calls replace PhotoEffect, which MakeFilterImage passes back in on every
        ' redraw.
        If DefaultEffect = True Then
            PhotoEffect = Effect
        End If

        Dim ShadowEffect As New DropShadowEffect
        If Effect.EnableShadow = True Then
            ShadowEffect.Color = Effect.ShadowColor
            ShadowEffect.Direction = Effect.ShadowDirection
            ShadowEffect.BlurRadius = Effect.ShadowSize
            ' Direction 0 keeps the depth at 0, so the shadow is an even glow on all sides, as
            ' case 0 below assumes.
            If Effect.ShadowDirection = 0 Then
                ShadowEffect.ShadowDepth = 0
            Else
                ShadowEffect.ShadowDepth = Effect.ShadowSpread
            End If
        Else
            ' With shadows off, depth and blur are zero, so the switch below adds only border
            ' thickness.
            ShadowEffect.ShadowDepth = 0
            ShadowEffect.BlurRadius = 0
            ShadowEffect.Direction = 0
        End If


        'Sets the Border width according to the Shadow in the Preview
        Select Case Effect.ShadowDirection
            ' A centred glow needs its blur on both axes, with no offset.
            Case 0
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + ShadowEffect.BlurRadius + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + ShadowEffect.BlurRadius + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ' Diagonal directions add half of blur plus depth to each dimension.
            Case 45
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ' Direction 90 casts the shadow upward, so the extra space goes above the canvas and
            ' the width gets no shadow allowance.
            Case 90
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 135
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ' Direction 180 casts the shadow to the left, so the full blur plus depth is added to
            ' the width only.
            Case 180
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 225
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 270
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 315
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ' 360 is treated as a shadow to the right, unlike 0, which is the centred glow. A
            ' direction not listed here leaves CanvasOuter's size and alignment as they were.
            Case 360
                CanvasBorder.HorizontalAlignment = HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (ShadowEffect.BlurRadius + ShadowEffect.ShadowDepth) + Effect.LeftBorderThickness + Effect.RightBorderThickness

        End Select


        CanvasBorder.Effect = ShadowEffect
        ShadowEffect = Nothing
        effectBorderThickness = Nothing
        ' Runs after the canvas size is final, so watermarks are laid out on the finished canvas.
        RefreshWatermarks()
    End Sub

    'Adds Text Filter [And populates the ListView]
    Private Sub mniAddFilter_Click(sender As Object, e As RoutedEventArgs) Handles mniAddFilter.Click, mniAddFilter2.Click
        If CheckToAddWatermark() Then
            FilterWindow.Instance.Owner = Me
            FilterWindow.Instance.ShowDialog()
        Else
            Main.ProFeatureLimitation(CStr(General.Phrases("196")))
        End If
    End Sub
    ''' <summary>
    ''' Creates or updates the filter row, then redraws only when an image is shown and the caller
    ''' asked for a redraw.
    ''' </summary>
    Public Sub addFilter(Optional MakeFilterChange As Boolean = True)
        MakeFilterItem()
        If Not IsNothing(imgPreview.Source) And MakeFilterChange = True Then
            MakeFilterImage()
        End If
    End Sub
    ''' <summary>
    ''' Keeps at most one filter row, held in FilterListItem. A new row is created only when the
    ''' selected filter ranks above None; otherwise the existing row is updated.
    ''' </summary>
    Private Sub MakeFilterItem()
        If IsNothing(FilterListItem) Then
            If Main.SelectedFilter > Filter.None Then
                FilterListItem = New ListViewItem
                ' The row's Tag holds the filter, so Filter_Checked can restore it after the row
                ' has been unchecked.
                FilterListItem.Tag = Main.SelectedFilter

                AddHandler FilterListItem.MouseDoubleClick, New MouseButtonEventHandler(AddressOf Filter_DoubleClick)
                AddHandler FilterListItem.KeyDown, New KeyEventHandler(AddressOf Filter_KeyDown)

                Dim Panel As New StackPanel
                Dim Image As New Image
                Dim Label As New Label

                Panel.Orientation = Orientation.Horizontal

                Dim iconUri As New Uri("/uMark;component/Images/filter.png", UriKind.Relative)

                Label.Content = General.Phrases("298") & " - " & Main.SelectedFilter.ToString()
                Label.VerticalContentAlignment = VerticalAlignment.Center

                Image.Source = New BitmapImage(iconUri)
                Image.Width = 16
                Image.Height = 16

                Label.Padding = New Thickness(0)
                Label.Margin = New Thickness(4, 0, 0, 0)

                Dim Check As New CheckBox
                Check.Margin = New Thickness(2)

                If Main.SelectedFilter <> Filter.None Then
                    Check.IsChecked = True
                Else
                    Check.IsChecked = False
                End If

                ' The handlers are attached after IsChecked is set, so building the row does not
                ' raise Filter_Checked and redraw.
                AddHandler Check.Checked, AddressOf Filter_Checked  '' If a filter is added after the start
                AddHandler Check.Unchecked, AddressOf Filter_UnChecked

                Panel.Children.Add(Check)
                Panel.Children.Add(Image)
                Panel.Children.Add(Label)

                FilterListItem.Content = Panel
                ' Index 0 places the filter row ahead of the watermark rows in lvWatermarks.
                lvWatermarks.Items.Insert(0, FilterListItem)
            End If
        Else
            ' This relies on the panel order built above: CheckBox at 0, icon at 1 and Label at 2.
            ' The Tag takes the new filter first: checking an unchecked row runs Filter_Checked,
            ' which applies the row's Tag.
            Dim Panel As StackPanel = FilterListItem.Content
            FilterListItem.Tag = Main.SelectedFilter
            CType(Panel.Children.Item(0), CheckBox).IsChecked = True
            CType(Panel.Children.Item(2), Label).Content = General.Phrases("298") & " - " & Main.SelectedFilter.ToString()
        End If
    End Sub
    Private Sub Filter_Checked(sender As Object, e As RoutedEventArgs)
        ' Walks from the CheckBox up through its StackPanel to the ListViewItem to read the Tag,
        ' so it depends on the row layout built in MakeFilterItem.
        Main.SelectedFilter = CType(CType(CType(CType(sender, CheckBox).Parent, StackPanel).Parent, ListViewItem).Tag, Filter)
        MakeFilterImage()
    End Sub
    Private Sub Filter_UnChecked(sender As Object, e As RoutedEventArgs)
        'Removes the filter from the preview
        Main.SelectedFilter = Filter.None
        MakeFilterImage()
    End Sub
    ''' <summary>
    ''' Returns the sum through the ByRef c. A sum outside the Integer range raises
    ''' OverflowException under VB's default checked arithmetic.
    ''' </summary>
    Private Sub add(a As Integer, b As Integer, ByRef c As Integer)
        c = a + b
    End Sub
    Private Sub Copyright_Checked(sender As Object, e As RoutedEventArgs)
        If CopyrightData IsNot Nothing Then
            CopyrightData.Enabled = True
        End If
    End Sub
    Private Sub Copyright_UnChecked(sender As Object, e As RoutedEventArgs)
        If CopyrightData IsNot Nothing Then
            CopyrightData.Enabled = False
        End If
    End Sub
    Private Sub LoadCopyrightData()
        Dim fName As String = IO.Path.Combine(AppDataDir, "Copyright.xml")
        If IO.File.Exists(fName) AndAlso IO.File.Exists(fName) Then
            Dim CopyRight As CopyRight = Nothing
            Dim xmlFile As New XmlDocument()
            ' With no resolver, external DTDs and entities in the file are not fetched while
            ' loading.
            xmlFile.XmlResolver = Nothing
            xmlFile.Load(fName)
            Dim mNodes As XmlNodeList = xmlFile.SelectSingleNode("Copyright").ChildNodes
            For Each xNode As XmlNode In mNodes
                If CopyRight Is Nothing Then
                    CopyRight = New CopyRight
                End If
                ' Empty elements have no text node and are skipped, so those fields keep their
                ' defaults. Unknown element names are ignored.
                If xNode.ChildNodes.Count > 0 Then
                    Select Case xNode.Name
                        Case "CopyrightText"
                            CopyRight.CopyrightText = xNode.ChildNodes(0).Value
                        Case "CopyrightTextStatus"
                            CopyRight.CopyrightTextStatus = xNode.ChildNodes(0).Value
                        Case "CopyrightURL"
                            CopyRight.CopyrightURL = xNode.ChildNodes(0).Value
                        Case "Creator"
                            CopyRight.Creator = xNode.ChildNodes(0).Value
                        Case "CreatorAddress"
                            CopyRight.CreatorAddress = xNode.ChildNodes(0).Value
                        Case "CreatorCity"
                            CopyRight.CreatorCity = xNode.ChildNodes(0).Value
                        Case "CreatorCountry"
                            CopyRight.CreatorCountry = xNode.ChildNodes(0).Value
                        Case "CreatorEmail"
                            CopyRight.CreatorEmail = xNode.ChildNodes(0).Value
                        Case "CreatorJobTitle"
                            CopyRight.CreatorJobTitle = xNode.ChildNodes(0).Value
                        Case "CreatorPhone"
                            CopyRight.CreatorPhone = xNode.ChildNodes(0).Value
                        Case "CreatorPostalCode"
                            CopyRight.CreatorPostalCode = xNode.ChildNodes(0).Value
                        Case "CreatorState"
                            CopyRight.CreatorState = xNode.ChildNodes(0).Value
                        Case "CreatorWebsite"
                            CopyRight.CreatorWebsite = xNode.ChildNodes(0).Value
                        Case "RightsUsageTerms"
                            CopyRight.RightsUsageTerms = xNode.ChildNodes(0).Value
                        Case "Enabled"
                            CopyRight.Enabled = xNode.ChildNodes(0).Value
                    End Select
                End If
            Next
            If CopyrightData Is Nothing And CopyRight IsNot Nothing Then
                AddCopyrightData(CopyRight)
            End If
            CopyrightData = CopyRight
            CopyRight = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Writes every field under the same element names LoadCopyrightData reads, so the data
    ''' round-trips. Empty values come back as empty elements, which the loader skips. Errors are
    ''' logged, not raised.
    ''' </summary>
    Private Sub SaveCopyrightData()
        Try
            If CopyrightData IsNot Nothing Then
                Dim fNamewrite As String = IO.Path.Combine(AppDataDir, "Copyright.xml")
                Dim writerSettings = New XmlWriterSettings() With {.Indent = True, .Encoding = Encoding.UTF8}
                Dim writer = XmlWriter.Create(fNamewrite, writerSettings)

                writer.WriteStartDocument()
                writer.WriteStartElement("Copyright")

                writer.WriteElementString("CopyrightText", CopyrightData.CopyrightText)
                writer.WriteElementString("CopyrightTextStatus", CopyrightData.CopyrightTextStatus)
                writer.WriteElementString("CopyrightURL", CopyrightData.CopyrightURL)
                writer.WriteElementString("Creator", CopyrightData.Creator)
                writer.WriteElementString("CreatorAddress", CopyrightData.CreatorAddress)
                writer.WriteElementString("CreatorCity", CopyrightData.CreatorCity)
                writer.WriteElementString("CreatorCountry", CopyrightData.CreatorCountry)
                writer.WriteElementString("CreatorEmail", CopyrightData.CreatorEmail)
                writer.WriteElementString("CreatorJobTitle", CopyrightData.CreatorJobTitle)
                writer.WriteElementString("CreatorPhone", CopyrightData.CreatorPhone)
                writer.WriteElementString("CreatorPostalCode", CopyrightData.CreatorPostalCode)
                writer.WriteElementString("CreatorState", CopyrightData.CreatorState)
                writer.WriteElementString("CreatorWebsite", CopyrightData.CreatorWebsite)
                writer.WriteElementString("RightsUsageTerms", CopyrightData.RightsUsageTerms)
                writer.WriteElementString("Enabled", CopyrightData.Enabled)

                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Close()
                writerSettings = Nothing
            End If
        Catch ex As Exception
            Main.LogError(ex)
        End Try
    End Sub
    '''<summary>
    '''Makes the Image Filter
    '''</summary>
    Private Sub MakeFilterImage()
        ' Needs imgPreview.Tag, the path of the shown file; without an image there is nothing to do.
        If imgPreview.Tag Is Nothing Then Exit Sub
        Dim bs As BitmapSource

        ' Rotation comes from the file's EXIF orientation only while auto-rotate is checked;
        ' otherwise the image is shown as stored.
        If mniAutoRotateImages.IsChecked Then
            Dim exifO = General.GetEXIFValue(274, imgPreview.Tag.ToString, "")
            Rotation = GetRotationAngleFromOrientation(exifO)
        Else
            Rotation = 0
        End If
        If Main.SelectedFilter <> Filter.None Then
            ' The filtered path loads through System.Drawing and converts the result to a WPF
            ' BitmapSource. The filtered bitmap is disposed once it has been converted.
            Dim ImageFiltered As System.Drawing.Bitmap = FilterModule.ApplyFilter(System.Drawing.Image.FromFile(imgPreview.Tag.ToString))
            bs = Main.GetBitmapSource(ImageFiltered)
            ImageFiltered.Dispose()
        Else
            Dim bitmap As New BitmapImage
            Try
                ' If the plain load throws, the catch retries with the image cached on load and
                ' its colour profile ignored.
                bitmap = New BitmapImage(New Uri(imgPreview.Tag.ToString))
            Catch exc As Exception
                bitmap.BeginInit()
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.CreateOptions = BitmapCreateOptions.IgnoreColorProfile
                bitmap.UriSource = New Uri(imgPreview.Tag.ToString)
                bitmap.EndInit()
            End Try

            bs = bitmap

            ''CLEAR CACHED BITMAP IMAGE
            bitmap = Nothing
        End If

        ' TransformedBitmap reports the rotated size, so 90 and 270 swap the dimensions. Example:
        ' a 4000x3000 photo with orientation 6 gives a 3000x4000 preview.
        If Rotation > 0 Then
            Dim rotatedBitmap As New TransformedBitmap
            rotatedBitmap.BeginInit()
            rotatedBitmap.Source = bs
            rotatedBitmap.Transform = New RotateTransform(Rotation)
            rotatedBitmap.EndInit()
            imgPreview.Source = rotatedBitmap
            imgPreview.Width = rotatedBitmap.PixelWidth
            imgPreview.Height = rotatedBitmap.PixelHeight
            rotatedBitmap = Nothing
        Else
            imgPreview.Source = bs
            ' The Image element is sized in pixels, so one preview unit equals one image pixel.
            imgPreview.Width = bs.PixelWidth
            imgPreview.Height = bs.PixelHeight
        End If

        ''CLEAR WPF IMAGE
        bs = Nothing

        ' The canvas starts at the image size. AddEffects below then grows it in on-border mode
        ' and sizes the outer canvas for the shadow.
        CanvasPreview.Width = imgPreview.Width
        CanvasPreview.Height = imgPreview.Height

        If PhotoEffect.ApplyWatermarkOnBorder Then
            ImageActualWidth = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
            ImageActualHeight = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
        Else
            ImageActualWidth = imgPreview.Width
            ImageActualHeight = imgPreview.Height
        End If


        ' AddEffects is called with True, so PhotoEffect is stored again, and the call ends in
        ' RefreshWatermarks.
        If Not IsNothing(imgPreview.Source) Then
            AddEffects(PhotoEffect, True)
        End If
    End Sub

End Class
