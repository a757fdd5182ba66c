' LoadSetting reads the named settings file as XML and replaces the watermarks that an earlier
' load of the same name put in lvWatermarks with ones built from the file. It first removes the
' matching list items and their preview labels, then uses the root element's spelling to choose
' between two file layouts, held in the version2 flag. Each Watermark element becomes a Watermark
' whose properties are set one child element at a time before AddWaterMarkItem receives it. Other
' top-level nodes set SelectedFilter, call LoadCopyrightData, or fill PhotoEffect border and
' shadow values. The shadow color can change version2 partway through the file, so node order
' matters, and the filter preview is rebuilt once at the end.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Setting is both the file's base name and the SettingName stamped on every Watermark built
    ''' here, which is how a later load of the same name finds these items to remove.
    ''' </summary>
    Private Sub LoadSetting(Setting As String)
        ' After this block SaveLastWatermark is always False, whatever it held before the load.
        If SaveLastWatermark = True Then
            SaveLastWatermark = False
        End If
        ' Matching items are collected first and removed in a second loop, because removing from
        ' lvWatermarks.Items while indexing through it would shift later items past the counter.
        Dim litemstoremove As New List(Of ListViewItem)
        For i As Integer = 0 To lvWatermarks.Items.Count - 1
            Dim twitem As ListViewItem = lvWatermarks.Items.Item(i)
            ' Items with no Tag or a Filter Tag are kept. Every other Tag is cast to Watermark, so
            ' only watermarks whose SettingName equals Setting are dropped, and those from other
            ' loaded settings stay.
            If twitem.Tag IsNot Nothing AndAlso twitem.Tag.GetType IsNot GetType(Filter) Then
                If CType(twitem.Tag, Watermark).SettingName = Setting Then
                    litemstoremove.Add(twitem)
                    ' The label is found by the watermark's LabelName and taken off CanvasPreview
                    ' now, while the list item waits for the second loop.
                    CanvasPreview.Children.Remove(FindLabel(CType(twitem.Tag, Watermark).LabelName))
                End If
            End If
        Next
        For i As Integer = 0 To litemstoremove.Count - 1
            lvWatermarks.Items.Remove(litemstoremove(i))
        Next
        ' Built by plain concatenation, so SettingsDir must already end with a separator: for
        ' Setting "Default" the path is SettingsDir followed by "Default.ucs". If the file is
        ' absent, the old items are already gone and nothing replaces them.
        Dim path As String = SettingsDir & Setting & ".ucs"
        If File.Exists(path) = True Then
            Dim doc As New Xml.XmlDocument

            ' A malformed file makes Load throw after the old items were removed but before the
            ' name is added to LoadedSettings.
            doc.Load(path)
            ' mniSaveWatermark_Click offers to overwrite the one set that is loaded.
            If Not LoadedSettings.Contains(Setting) Then LoadedSettings.Add(Setting)
            ' "Watermarklist" marks the older layout and "WatermarkList" the newer one that sets
            ' version2. With neither root, nList stays Nothing and reading its ChildNodes throws.
            Dim nList As Xml.XmlNode = doc.SelectSingleNode("Watermarklist")
            Dim version2 As Boolean = False
            If IsNothing(nList) Then
                nList = doc.SelectSingleNode("WatermarkList")
                If Not IsNothing(nList) Then
                    version2 = True
                End If
            End If
            Dim nWl As Xml.XmlNodeList = nList.ChildNodes
            ' Watermark, SelectedFilter and Metadata children are recognized by name, and any
            ' other child of the root is parsed as photo effect settings.
            For Each node As Xml.XmlNode In nWl
                If node.Name = "Watermark" Then
                    Dim type As String
                    If version2 = True Then
                        ' Newer files keep the watermark type in the first attribute and older
                        ' ones in the second. VB converts the string to WatermarkType through its
                        ' numeric value, so the attribute must hold a number.
                        type = node.Attributes(0).Value
                    Else
                        type = node.Attributes(1).Value
                    End If
                    Dim wm As Watermark = New Watermark(CType(type, WatermarkType))
                    wm.SettingName = Setting
                    ' Child elements are applied in document order, so when a tag, or two of its
                    ' accepted spellings, appears twice, the later value wins. Values come from
                    ' each element's first child node, so an empty element leaves nothing to read
                    ' and fails.
                    For i As Integer = 0 To node.ChildNodes.Count - 1
                        ' The implicit cast to XmlElement throws for any child that is not an
                        ' element, such as an XML comment.
                        Dim el As Xml.XmlElement = node.ChildNodes(i)
                        Select Case el.Name
                            Case "Text"
                                wm.Text = el.ChildNodes(0).Value
                                If version2 = True Then
                                    ' The newer layout writes the token "&hash;" in place of " #".
                                    ' Replacing it turns stored "Photo&hash;1" back into "Photo
                                    ' #1".
                                    wm.Text = wm.Text.Replace("&hash;", " #")
                                End If
                                Exit Select
                            Case "Font"
                                ' Font sub-elements are read by position, not by name: family,
                                ' bold, italic, underline, strikethrough and size must come in
                                ' that order. Their text reaches each property through implicit
                                ' conversion.
                                wm.FontFamily = el.ChildNodes(0).ChildNodes(0).Value
                                wm.FontBold = el.ChildNodes(1).ChildNodes(0).Value
                                wm.FontItalic = el.ChildNodes(2).ChildNodes(0).Value
                                wm.FontUnderline = el.ChildNodes(3).ChildNodes(0).Value
                                wm.FontStrikethrough = el.ChildNodes(4).ChildNodes(0).Value
                                wm.FontSize = el.ChildNodes(5).ChildNodes(0).Value
                                ' The seventh sub-element is optional. With only six, IsRelative
                                ' keeps the value the new Watermark already holds.
                                If el.ChildNodes.Count = 7 Then
                                    wm.IsRelative = CType(el.ChildNodes(6).ChildNodes(0).Value, Boolean)
                                End If
                            Case "LongerSide"
                                ' CInt accepts decimal text and rounds halves to even, so "2.5"
                                ' gives 2 and "3.5" gives 4.
                                wm.LongerSide = CInt(el.ChildNodes(0).Value)
                            Case "Shadow"
                                wm.Shadow = CBool(el.ChildNodes(0).Value)
                            Case "CreateBW"
                                wm.CreateBW = CBool(el.ChildNodes(0).Value)
                            Case "TextAlign", "Alignment"
                                ' Either tag name fills TextAlign, again converted through the
                                ' enum's numeric value.
                                wm.TextAlign = CType(el.ChildNodes(0).Value, TextAlignment)
                            Case "ShadowColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                ' A value starting with "#" goes to WPF's ColorConverter:
                                ' "#80FF0000" gives alpha 128 and pure red.
                                If colorstring.StartsWith("#") Then
                                    wm.ShadowColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    ' Any other text is split on single spaces and used only when
                                    ' it has exactly five parts. Parts 1 to 4 are red, green, blue
                                    ' and alpha as fractions of 1, and part 0 is ignored. Any
                                    ' other count leaves ShadowColor unchanged.
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        ' Each fraction is scaled to a byte, so "c 1 0.5 0 1"
                                        ' gives A=255, R=255, G=CByte(127.5)=128 by
                                        ' round-half-to-even, and B=0. A fraction whose product
                                        ' reaches 255.5 or more overflows CByte and throws.
                                        wm.ShadowColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "Color"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    ' TextColor accepts the same two notations as ShadowColor,
                                    ' with the same five-part rule.
                                    wm.TextColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        wm.TextColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "Transparency"
                                If version2 = True Then
                                    ' The newer layout stores opacity as a fraction, and
                                    ' Transparency is its complement in percent: 0.75 gives 100 -
                                    ' 75 = 25. The older layout already stores the percent.
                                    wm.Transparency = CInt(100 - CDbl(el.ChildNodes(0).Value) * 100)
                                Else
                                    wm.Transparency = CInt(el.ChildNodes(0).Value)
                                End If
                            Case "ShadowDirection"
                                wm.ShadowDirection = CInt(el.ChildNodes(0).Value)
                            Case "OutlineThickness"
                                wm.OutlineThickness = CInt(el.ChildNodes(0).Value)
                            Case "UseTransParentColor", "UseTransparentColor"
                                wm.UseTransParentColor = CBool(el.ChildNodes(0).Value)
                            Case "ProportionalResize"
                                wm.ProportionalResize = CInt(el.ChildNodes(0).Value)
                            Case "TextEffect"
                                wm.TextEffect = CType(el.ChildNodes(0).Value, TextEffect)
                            Case "OutlineColor"
                                ' OutlineColor goes straight to ColorConverter with no five-part
                                ' branch, so only notations that converter parses are read.
                                wm.OutlineColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                            Case "Rotation"
                                wm.Rotation = CInt(el.ChildNodes(0).Value)
                            Case "Position"
                                wm.Position = CType(el.ChildNodes(0).Value, WatermarkPosition)
                            Case "PaddingTop"
                                wm.PaddingTop = CInt(el.ChildNodes(0).Value)
                            Case "PaddingBottom"
                                wm.PaddingBottom = CInt(el.ChildNodes(0).Value)
                            Case "PaddingLeft"
                                wm.PaddingLeft = CInt(el.ChildNodes(0).Value)
                            Case "PaddingRight"
                                wm.PaddingRight = CInt(el.ChildNodes(0).Value)
                            Case "CustomPositionLeft"
                                wm.CustomPositionLeft = CInt(el.ChildNodes(0).Value)
                            Case "CustomPositionTop"
                                wm.CustomPositionTop = CInt(el.ChildNodes(0).Value)
                            Case "PositionIsRelative"
                                wm.PositionIsRelative = CBool(el.ChildNodes(0).Value)
                            Case "PositionOriginalWidth"
                                wm.PositionOriginalWidth = CInt(el.ChildNodes(0).Value)
                            Case "PositionOriginalHeight"
                                wm.PositionOriginalHeight = CInt(el.ChildNodes(0).Value)
                            Case "HTiling"
                                wm.HorizontalTiling = CBool(el.ChildNodes(0).Value)
                            Case "HSpacing", "HorizontalSpacing"
                                wm.HorizontalSpacing = CInt(el.ChildNodes(0).Value)
                            Case "VTiling"
                                wm.VerticalTiling = CBool(el.ChildNodes(0).Value)
                            Case "VSpacing", "VerticalSpacing"
                                wm.VerticalSpacing = CInt(el.ChildNodes(0).Value)
                            Case "LogoPath"
                                ' The LogoPath element fills ImagePath.
                                wm.ImagePath = el.ChildNodes(0).Value
                            Case "IsTransparent"
                                wm.IsTransparent = CBool(el.ChildNodes(0).Value)
                            Case "TransparentColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    ' TransparentColor, SolidColor, FirstColor and SecondColor
                                    ' follow the same "#" or five-part rules as the colors above.
                                    wm.TransparentColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        wm.TransparentColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "ResizeWidthByPercent"
                                wm.ResizeWidthByPercent = CBool(el.ChildNodes(0).Value)
                            Case "ResizeHeightByPercent"
                                wm.ResizeHeightByPercent = CBool(el.ChildNodes(0).Value)
                            Case "Height"
                                wm.Height = CDbl(el.ChildNodes(0).Value)
                            Case "Width"
                                wm.Width = CDbl(el.ChildNodes(0).Value)
                            Case "Sides"
                                wm.Sides = CInt(el.ChildNodes(0).Value)
                            Case "ShapeType"
                                wm.ShapeType = CType(el.ChildNodes(0).Value, WatermarkShapeType)
                            Case "GradientType", "GradeintType"
                                wm.GradientType = CType(el.ChildNodes(0).Value, WatermarkFill)
                            Case "IsGradient"
                                wm.IsGradient = CBool(el.ChildNodes(0).Value)
                            Case "SolidBackground"
                                ' SolidBackground is the inverse of IsGradient and must be integer
                                ' text. "1" sets IsGradient False and "0" sets it True, and
                                ' whichever of the two elements comes later wins.
                                wm.IsGradient = Not Convert.ToBoolean(Convert.ToInt32(el.ChildNodes(0).Value))
                            Case "ResizeByWidth", "ResizebyWidth"
                                wm.ResizeByWidth = CBool(el.ChildNodes(0).Value)
                                ' The check searches the whole Watermark node, so a
                                ' ProportionalResize element either before or after this one
                                ' suppresses the derived value. A later one is then applied by its
                                ' own case. Both operands of And are always evaluated.
                                If wm.Type = WatermarkType.Image And node.SelectNodes("ProportionalResize").Count = 0 Then
                                    ' Old content for which we don't have ProportionalResize. Set to appropriate value.
                                    If wm.ResizeByWidth Then
                                        ' Resizing by width maps to 1 and by height to 2.
                                        wm.ProportionalResize = 1
                                    Else
                                        wm.ProportionalResize = 2
                                    End If
                                End If
                            Case "ResizeImage", "Resize"
                                wm.ResizeImage = CBool(el.ChildNodes(0).Value)
                            Case "ResizeFormat"
                                wm.ResizeFormat = CType(el.ChildNodes(0).Value, ResizeType)
                            Case "ResizeHeight"
                                wm.ResizeHeight = CDbl(el.ChildNodes(0).Value)
                            Case "ResizeWidth"
                                wm.ResizeWidth = CDbl(el.ChildNodes(0).Value)
                            Case "AspectRatio"
                                wm.AspectRatio = CBool(el.ChildNodes(0).Value)
                            Case "DontEnlargeSmallImage"
                                wm.DontEnlargeSmallImage = CBool(el.ChildNodes(0).Value)
                            Case "SolidColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    wm.SolidColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        wm.SolidColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "FirstColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    wm.FirstColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        wm.FirstColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "SecondColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    wm.SecondColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        wm.SecondColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "IsEnabled"
                                wm.IsEnabled = CBool(el.ChildNodes(0).Value)
                        End Select
                    Next

                    ' Each Watermark is added only after all its elements are applied, carrying
                    ' Setting so that the next load of this name removes it.
                    AddWaterMarkItem(wm, False)
                ElseIf node.Name = "SelectedFilter" Then
                    ' The node's text becomes the Filter enum through its numeric value before
                    ' addFilter(False) applies it.
                    SelectedFilter = CType(node.ChildNodes(0).Value, Filter)
                    addFilter(False)
                ElseIf node.Name = "Metadata" Then
                    If node.ChildNodes(0).Value = "1" Then
                        LoadCopyrightData()
                    End If
                Else
                    ' The first child holds border values and the second holds shadow values, both
                    ' taken by position, so a node with fewer than two children fails here.
                    Dim nLst As Xml.XmlNodeList = node.ChildNodes
                    For i As Integer = 0 To nLst(0).ChildNodes.Count - 1
                        Dim el As Xml.XmlElement = nLst(0).ChildNodes(i)
                        Select Case el.Name
                            Case "BorderColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    ' The border color is stored in RightBorderColor, with the
                                    ' same two color notations as the watermark colors.
                                    PhotoEffect.RightBorderColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        PhotoEffect.RightBorderColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "TopBorderThickness"
                                PhotoEffect.TopBorderThickness = CInt(el.ChildNodes(0).Value)
                            Case "BottomBorderThickness"
                                PhotoEffect.BottomBorderThickness = CInt(el.ChildNodes(0).Value)
                            Case "LeftBorderThickness"
                                PhotoEffect.LeftBorderThickness = CInt(el.ChildNodes(0).Value)
                            Case "RightBorderThickness"
                                PhotoEffect.RightBorderThickness = CInt(el.ChildNodes(0).Value)
                            Case "ApplyWatermarkOnBorder"
                                PhotoEffect.ApplyWatermarkOnBorder = CBool(el.ChildNodes(0).Value)
                        End Select
                    Next
                    For i As Integer = 0 To nLst(1).ChildNodes.Count - 1
                        Dim el As Xml.XmlElement = nLst(1).ChildNodes(i)
                        Select Case el.Name
                            Case "ShadowColor"
                                Dim colorstring As String = el.ChildNodes(0).Value
                                If colorstring.StartsWith("#") Then
                                    PhotoEffect.ShadowColor = ColorConverter.ConvertFromString(el.ChildNodes(0).Value)
                                    ' The shadow color's notation resets version2 for the rest of
                                    ' the parse: "#" clears it, five parts set it, and any other
                                    ' count leaves it. Watermark nodes that follow in the same
                                    ' file then read their type attribute, text and transparency
                                    ' under the new value.
                                    version2 = False
                                Else
                                    Dim splitcolor() As String = colorstring.Split(" ")
                                    If splitcolor.Count <> 3 AndAlso splitcolor.Count = 5 Then
                                        version2 = True
                                        Dim clR As Double = CDbl(splitcolor(1))
                                        Dim cLG As Double = CDbl(splitcolor(2))
                                        Dim cLB As Double = CDbl(splitcolor(3))
                                        Dim CLA As Double = CDbl(splitcolor(4))
                                        PhotoEffect.ShadowColor = Color.FromArgb(CByte(CLA * 255), CByte(clR * 255), CByte(cLG * 255), CByte(cLB * 255))
                                    End If
                                End If
                            Case "ShadowDirection"
                                PhotoEffect.ShadowDirection = CInt(el.ChildNodes(0).Value)
                            Case "ShadowSize"
                                ' Under version2, ShadowSize and ShadowSpread swap targets, so the
                                ' ShadowSize element fills ShadowSpread and the reverse. Which way
                                ' applies depends on whether ShadowColor came earlier in this
                                ' group; otherwise the root-based flag decides.
                                If version2 = True Then
                                    PhotoEffect.ShadowSpread = CInt(el.ChildNodes(0).Value)
                                Else
                                    PhotoEffect.ShadowSize = CInt(el.ChildNodes(0).Value)
                                End If
                            Case "ShadowSpread"
                                If version2 = True Then
                                    PhotoEffect.ShadowSize = CInt(el.ChildNodes(0).Value)
                                Else
                                    PhotoEffect.ShadowSpread = CInt(el.ChildNodes(0).Value)
                                End If
                            Case "EnableShadow"
                                PhotoEffect.EnableShadow = CBool(el.ChildNodes(0).Value)
                        End Select
                    Next

                    If IsNothing(imgPreview.Source) = False Then
                    End If
                End If
            Next
            ' The filter preview is rebuilt once, after every node has been read, and only while
            ' an image is shown.
            If imgPreview.Source IsNot Nothing Then
                MakeFilterImage()
            End If
        End If
    End Sub

End Class
