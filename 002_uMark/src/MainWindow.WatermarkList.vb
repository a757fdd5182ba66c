Imports System.ComponentModel.BackgroundWorker
Imports Microsoft.Win32
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.IO
Imports PdfSharp.Xps
Imports System.Text

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each numbering macro in Name is replaced by Num plus the macro's start number, formatted by
    ''' AdjustLength with the macro's '#' count as the padding. For example, "[###5]" with Num 2 has
    ''' Padding 3, LastHash 3 and the closing bracket at 5, so StartStr is "5", start is 5, cur is
    ''' 7, and the macro becomes AdjustLength(7, 3).
    ''' </summary>
    Private Function ReplaceNumberingMacro(Name As String, Num As Integer) As String
        ' Matches a numbering macro such as "[###5]": one or more '#' and an optional start
        ' number.
        Dim NumberingMacroExpression = "\[[\#]+[0-9]*\]"
        Dim NumberingReg As New Regex(NumberingMacroExpression)
        ' The matches are found once, on the text as it was passed in. The Replace calls below
        ' change Name but not these match values.
        Dim Matches = NumberingReg.Matches(Name)
        ' start is shared across loop passes, but every branch below sets it again before it is
        ' read.
        Dim start As Integer
        For Each m As Match In Matches
            Dim MacroValue As String = m.Value
            Dim Padding As Integer = 0
            'Get the padding
            For i As Integer = 0 To MacroValue.Length - 1
                ' The pattern only allows '#' between the bracket and the digits, so this count is
                ' the number of '#' in the macro, e.g. 2 for "[##12]".
                If MacroValue(i) = "#" Then Padding += 1
            Next
            'Get  the start numbering
            Dim LastHash As Integer = MacroValue.LastIndexOf("#")
            ' A match ends at its only ']', so this is also the last index in MacroValue.
            Dim ClosingBracketIndex As Integer = MacroValue.IndexOf("]")
            If ClosingBracketIndex = LastHash + 1 Then
                ' With no digits after the last '#', counting starts at 1, so "[##]" with Num 0
                ' gives 1.
                start = 1
            Else
                ' This is the number of digits after the '#' run. For "[##12]", LastHash is 2 and
                ' the bracket is at 5, which gives 2 digits, "12".
                Dim startLength As Integer = ClosingBracketIndex - (LastHash + 1)
                Dim StartStr As String = MacroValue.Substring(LastHash + 1, startLength)
                If String.IsNullOrEmpty(StartStr) Then
                    start = 1
                Else
                    ' The digits always parse as a number, but a value past Int32's range, such as
                    ' "[#99999999999]", throws and falls back to 1.
                    Try
                        start = Convert.ToInt32(StartStr)
                    Catch ex As Exception
                        start = 1
                    End Try

                End If
            End If
            ' Num is added to the start, so with Num 0 the first number produced is the start
            ' itself, e.g. 5 for "[#5]".
            Dim cur As Integer = Num + start
            ' Replace swaps every copy of this exact macro text at once. A later match with the
            ' same text finds nothing left to replace.
            Name = Name.Replace(MacroValue, AdjustLength(cur, Padding))
        Next
        ' A name with no macro comes back unchanged.
        Return Name
    End Function
    ''' <summary>
    ''' The paths are joined in the list's display order. Every item is read as a String, so the
    ''' list must hold plain path strings.
    ''' </summary>
    Public Function GetImageList() As String
        Dim tmp As String = ""
        For Each tmpImage As String In lstImages.Items
            ' Every path is followed by ';', trailing one included: "a.jpg;b.png;". An empty list
            ' gives "".
            tmp = tmp & tmpImage & ";"
        Next

        Return tmp
    End Function
    ''' <summary>
    ''' The toolbar button and the menu item share this handler.
    ''' </summary>
    Private Sub btnAddFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnAddFolder.Click, mniAddFolder.Click
        Try
            ' ImageAmountMsg is cleared before this batch of adds begins.
            ImageAmountMsg = False
            Dim adf As New AddFolder
            ' ShowDialog returns a nullable Boolean, so a cancelled dialog, or one with no result,
            ' skips the add.
            If adf.ShowDialog = True Then

                ' The dialog's extension list is ';'-separated.
                Dim extensions() As String = adf.ExtensionList.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                AddImagesfromFolder(adf.Directory, extensions, adf.IncludeSubdirectories)
                ' When nothing is selected yet, the first image is selected so the preview has
                ' something to show.
                If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                    lstImages.SelectedIndex = 0
                End If

            End If
        Catch ex As Exception
            ' Errors are logged only. Images added before the failure stay in the list.
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Scans one folder and, when asked, each subfolder by calling itself. Extensions and the flag
    ''' are passed down unchanged, so every level uses the same filter.
    ''' </summary>
    Private Sub AddImagesfromFolder(FolderName As String, Extensions() As String, IncludeSubdirectories As Boolean)
        Try

            ' Files come before subfolders. An error in a subfolder is caught in its own call, so
            ' its sibling folders are still scanned.
            For Each tmp As String In Directory.GetFiles(FolderName)
                ' GetExtension keeps the leading dot and is lowercased, so list entries must look
                ' like ".jpg".
                If Extensions.Contains(System.IO.Path.GetExtension(tmp).ToLower) Then
                    ' Each matching file is passed to AddImageToList in the order GetFiles returns
                    ' it.
                    AddImageToList(tmp)
                End If
            Next
            ' Recursion goes as deep as the folder tree does.
            If IncludeSubdirectories = True Then
                For Each tmp As String In Directory.GetDirectories(FolderName)
                    AddImagesfromFolder(tmp, Extensions, IncludeSubdirectories)
                Next
            End If

        Catch ex As Exception
            ' If GetFiles fails for a folder, such as one the user may not read, that folder and
            ' its subfolders are skipped. Files already added from it stay.
            LogError(ex)
        End Try

    End Sub
    Private Sub SaveLastWatermarkSettings()
        ' This saves under the fixed name LastWatermark with error messages off. A setting the
        ' user saves with that name is the same file.
        SaveSetting("LastWatermark", True, False)
    End Sub
    ''' <summary>
    ''' Picked files are added as chosen. No extension check is applied beyond the dialog's filter.
    ''' </summary>
    Private Sub mniAddImages_Click(sender As Object, e As RoutedEventArgs) Handles mniAddImages.Click
        ImageAmountMsg = False
        Dim dlg As New OpenFileDialog

        ' Each filter entry is a "label|patterns" pair. Patterns are separated by ';' and pairs by
        ' '|', and the first entry groups all supported types.
        dlg.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff; *.heic"
        dlg.Filter += "|BMP Images|*.bmp"
        dlg.Filter += "|GIF Images|*.gif"
        dlg.Filter += "|JPG Images|*.jpg; *.jpeg"
        dlg.Filter += "|PNG Images|*.png"
        dlg.Filter += "|TIFF Images|*.tif; *.tiff"
        dlg.Filter += "|HEIC Images|*.heic"
        ' Several files may be picked at once. Each one is added in the order of FileNames.
        dlg.Multiselect = True
        If dlg.ShowDialog = True Then
            For Each tmp As String In dlg.FileNames
                AddImageToList(tmp)
            Next
            ' As in the folder path, the first image is selected when nothing was selected before.
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                lstImages.SelectedIndex = 0
            End If
        End If
    End Sub
    Private Sub mniMoveUp_Click(sender As Object, e As RoutedEventArgs) Handles mniMoveUp.Click
        MoveUp()
    End Sub

    Private Sub mniRemoveSelectedWaterMark2_Click(sender As Object, e As RoutedEventArgs) Handles mniRemoveSelectedWaterMark2.Click
        RemoveSelectedWatermark()
    End Sub
    Private Sub MoveWaterMarks(FirstIndex As Integer, SecondIndex As Integer)
        Try
            If FilterListItem IsNot Nothing Then
                FirstIndex -= 1
                SecondIndex -= 1
            End If
            If CopyrightData IsNot Nothing Then
                FirstIndex -= 1
                SecondIndex -= 1
            End If
            If FirstIndex >= 0 And SecondIndex >= 0 Then
                Dim WatermarkList As New List(Of Watermark)
                For i As Integer = 0 To lvWatermarks.Items.Count - 1
                    If Not lvWatermarks.Items(i).Equals(FilterListItem) Then
                        If lvWatermarks.Items(i).tag IsNot Nothing Then
                            Dim tmp As Watermark = lvWatermarks.Items(i).tag
                            WatermarkList.Add(tmp)
                            ' Each watermark's preview label is taken off the canvas here, because
                            ' re-adding the item below puts a label on it again.
                            CanvasPreview.Children.Remove(FindLabel(tmp.LabelName))
                        End If
                    End If
                Next
                ' The swap happens in the plain list before anything is re-added, so the rebuilt
                ' view shows the new order.
                Dim CurWatermark As Watermark = WatermarkList(FirstIndex)
                WatermarkList(FirstIndex) = WatermarkList(SecondIndex)
                WatermarkList(SecondIndex) = CurWatermark
                ' Clearing the view also drops its selection, which is why the callers set
                ' SelectedIndex again afterwards.
                lvWatermarks.Items.Clear()
                ' The filter row goes back as it is, checked or not.
                If FilterListItem IsNot Nothing Then lvWatermarks.Items.Add(FilterListItem)
                If CopyrightData IsNot Nothing Then
                    AddCopyrightData(CopyrightData)
                End If
                For Each tmp As Watermark In WatermarkList
                    ' Each watermark is re-added in swapped order, and that call puts its label
                    ' back on the preview canvas.
                    AddWaterMarkItem(tmp, True)
                Next
                WatermarkList.Clear()
                WatermarkList = Nothing
            End If
        Catch ex As Exception
            ' If the rebuild fails partway, the error is only logged, and the view may then hold
            ' only part of its rows.
            LogError(ex)
        End Try

    End Sub
    Private Sub MoveUp()
        ' The filter row sits at index 0 and never moves.
        If Not IsNothing(FilterListItem) And lvWatermarks.SelectedIndex = 0 Then Exit Sub
        If lvWatermarks.SelectedIndex = -1 Then Exit Sub
        ' In VB, And binds tighter than Or. This reads as: with no filter row any index above 0
        ' may move up, and with a filter row only index 2 and above may, so nothing goes above the
        ' filter.
        If IsNothing(FilterListItem) And lvWatermarks.SelectedIndex > 0 Or Not IsNothing(FilterListItem) And lvWatermarks.SelectedIndex > 1 Then
            ' SaveLastWatermark is the same flag that mniSaveWatermark_Click clears once the user
            ' agrees to overwrite a file.
            SaveLastWatermark = True
            Dim cur As Integer = lvWatermarks.SelectedIndex
            MoveWaterMarks(lvWatermarks.SelectedIndex, lvWatermarks.SelectedIndex - 1)
            ' Clearing the list in MoveWaterMarks drops the selection, so it is set again from the
            ' saved index.
            lvWatermarks.SelectedIndex = cur - 1
        End If
    End Sub
    ''' <summary>
    ''' Swaps the selected row with the row below it, and the selection follows the moved row down.
    ''' </summary>
    Private Sub MoveDown()
        ' Index 0 is the filter row while one exists, and that row never moves.
        If Not IsNothing(FilterListItem) And lvWatermarks.SelectedIndex = 0 Then Exit Sub
        If lvWatermarks.SelectedIndex = -1 Then Exit Sub
        ' The last row cannot move further down.
        If lvWatermarks.SelectedIndex < lvWatermarks.Items.Count - 1 Then
            SaveLastWatermark = True
            Dim cur As Integer = lvWatermarks.SelectedIndex
            ' The row below is passed first. The swap is symmetric, so the order of the two
            ' indices does not change the result.
            MoveWaterMarks(lvWatermarks.SelectedIndex + 1, lvWatermarks.SelectedIndex)
            lvWatermarks.SelectedIndex = lvWatermarks.SelectedIndex + 1
            ' The selection follows the moved watermark to the next row.
            lvWatermarks.SelectedIndex = cur + 1

        End If
    End Sub
    Private Sub RemoveSelectedWatermark()
        If lvWatermarks.SelectedIndex <> -1 Then
            Dim cur As Integer = lvWatermarks.SelectedIndex
            ' Equals is checked against FilterListItem first, because the filter row must reset
            ' the filter state as well as leave the list.
            If Not lvWatermarks.SelectedItem.equals(FilterListItem) Then
                If lvWatermarks.Items(lvWatermarks.SelectedIndex).tag IsNot Nothing Then
                    Dim CurWatermark As Watermark = CType(lvWatermarks.Items(lvWatermarks.SelectedIndex).tag, Watermark)
                    Dim curlabel As Label = FindLabel(CurWatermark.LabelName)
                    CanvasPreview.Children.Remove(curlabel)
                Else
                    Dim skip As Integer = 0
                    If FilterListItem IsNot Nothing Then skip += 1
                    If CopyrightData IsNot Nothing And lvWatermarks.SelectedIndex = skip Then
                        CopyrightData = Nothing
                    End If

                End If
            Else
                'removing the filter list item
                SelectedFilter = Filter.None
                FilterListItem = Nothing
                ' The filter image is rebuilt after SelectedFilter is set to None, so the preview
                ' drops the filter.
                MakeFilterImage()
            End If

            ' The row is removed after its state is cleared. A failure above leaves the row in
            ' place.
            lvWatermarks.Items.RemoveAt(lvWatermarks.SelectedIndex)
            ' The row above becomes selected. When the first row was removed, the selection stays
            ' at index 0.
            If cur > 0 Then
                lvWatermarks.SelectedIndex = cur - 1
            Else
                ' cur is 0 here, so this only holds when the removed row was the last one left.
                ' The selection then becomes -1.
                If cur = lvWatermarks.Items.Count And lvWatermarks.Items.Count = 0 Then
                    lvWatermarks.SelectedIndex = -1
                Else
                    If cur = 0 Then
                        lvWatermarks.SelectedIndex = cur
                    End If
                End If
            End If

        End If
    End Sub
    Private Sub RemoveAllWatermarks()

        ' Rows are only read inside the loop, never removed, so the indices stay valid until the
        ' Clear below.
        For i = 0 To lvWatermarks.Items.Count - 1
            If Not lvWatermarks.Items(i).equals(FilterListItem) Then
                If lvWatermarks.Items(i).tag IsNot Nothing Then
                    Dim CurWatermark As Watermark = CType(lvWatermarks.Items(i).tag, Watermark)
                    Dim curlabel As Label = FindLabel(CurWatermark.LabelName)
                    CanvasPreview.Children.Remove(curlabel)
                ElseIf CopyrightData IsNot Nothing Then
                    CopyrightData = Nothing

                End If
            Else
                SelectedFilter = Filter.None
                FilterListItem = Nothing
            End If
        Next
        ' Border and shadow effects are reset too, so a later save holds no leftover effects.
        PhotoEffect.LeftBorderThickness = 0
        PhotoEffect.RightBorderThickness = 0
        PhotoEffect.TopBorderThickness = 0
        PhotoEffect.BottomBorderThickness = 0
        PhotoEffect.EnableShadow = False
        PhotoEffect.ShadowDirection = 0
        PhotoEffect.ShadowSpread = 0
        PhotoEffect.ShadowSize = 0
        ' The list is cleared only after all labels and state are handled. Clearing it first would
        ' lose the tags needed to find the labels.
        lvWatermarks.Items.Clear()
        ' Rebuilt after the filter is cleared, so the preview no longer shows it.
        MakeFilterImage()


    End Sub
    ''' <summary>
    ''' Asks the user for a name, or reuses the single loaded setting, then writes the current
    ''' layout through SaveSetting. An empty list saves nothing.
    ''' </summary>
    Private Sub mniSaveWatermark_Click(sender As Object, e As RoutedEventArgs) Handles mniSaveWatermark.Click, btnSaveWatermark.Click
        Try
            If lvWatermarks.Items.Count <= 0 Then Exit Sub
            ' Saving layouts is limited to paid editions.
            If Mode <> "Free" Then
                Dim SaveName As String
                Dim doHide As Boolean
                ' With exactly one setting loaded, the user may overwrite it without the exists
                ' prompt. doHide False skips that prompt.
                If LoadedSettings.Count <> 1 Then
                    ' A cancelled InputBox returns an empty name, and SaveSetting then writes
                    ' nothing.
                    SaveName = InputBox(Phrases("17"), Phrases("37"))
                    doHide = True
                Else
                    ' Phrases("29") and the loaded name form a yes/no question. Yes reuses that
                    ' name.
                    If MsgBox(Phrases("29") & LoadedSettings(0) & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        SaveName = LoadedSettings(0)
                        doHide = False
                    Else
                        SaveName = InputBox(Phrases("17"), Phrases("37"))
                        doHide = True
                    End If
                End If
                ' The folder is created here as well so that a failure can show its message before
                ' any save is tried.
                If Directory.Exists(SettingsDir) = False Then
                    Try
                        Directory.CreateDirectory(SettingsDir)
                    Catch ex As Exception
                        MsgBox(Phrases("193") & Environment.NewLine & Phrases("192"), MsgBoxStyle.Exclamation)
                        Exit Sub
                    End Try
                End If
                ' When the InputBox was cancelled, SaveName is empty, so this checks a file named
                ' just ".ucs".
                If File.Exists(SettingsDir & SaveName & ".ucs") And doHide Then
                    If MsgBox(Phrases("2"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
                    ' Agreeing to overwrite clears SaveLastWatermark.
                    SaveLastWatermark = False
                End If

                ' ShowError keeps its default of True, so a failed write shows a message here.
                SaveSetting(SaveName, doHide)
            Else
                ' In Free mode, only the limitation notice is shown.
                ProFeatureLimitation(Phrases("197"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    Private Sub SaveSetting(SettingsName As String, Check As Boolean, Optional ShowError As Boolean = True)
        ' An empty name, such as a cancelled InputBox, writes nothing.
        If String.IsNullOrEmpty(SettingsName) Then Exit Sub

        ' The name is joined straight onto SettingsDir, so SettingsDir must end with a path
        ' separator.
        Dim fullpath As String = SettingsDir & SettingsName & ".ucs"
        If Directory.Exists(SettingsDir) = False Then
            Directory.CreateDirectory(SettingsDir)
        End If

        ' The XML is indented and written as UTF-8.
        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.Encoding = Encoding.UTF8
        ' The writer starts as Nothing so that the Catch can tell whether there is anything to
        ' close.
        Dim saveWriter As XmlWriter = Nothing
        Try
            ' An existing file at fullpath is replaced.
            saveWriter = XmlWriter.Create(fullpath, settings)
            saveWriter.WriteStartDocument()
            saveWriter.WriteStartElement("Watermarklist")
            For i As Integer = 0 To lvWatermarks.Items.Count - 1
                ' AndAlso keeps GetType from being called on a missing tag. Rows whose tag is a
                ' Filter value are left out of the Watermark elements.
                If lvWatermarks.Items(i).tag IsNot Nothing AndAlso lvWatermarks.Items(i).tag.GetType IsNot GetType(Filter) Then
                    Dim tmp As Watermark = CType(lvWatermarks.Items(i).tag, Watermark)
                    saveWriter.WriteStartElement("Watermark")
                    saveWriter.WriteAttributeString("name", tmp.LabelName)
                    ' CStr on an enum gives its number, so the type is stored as a number, and so
                    ' is Position below.
                    saveWriter.WriteAttributeString("type", CStr(tmp.Type))
                    ' Text is left out when it is empty, so a reader must supply a default.
                    If Not String.IsNullOrEmpty(tmp.Text) Then
                        saveWriter.WriteElementString("Text", tmp.Text)

                    End If
                    If tmp.Type = WatermarkType.Text Then 'For Normal Text Watermark Only
                        ' The non-String values here are turned to strings by VB's implicit
                        ' conversion, so Booleans become "True" or "False" and numbers follow the
                        ' current culture's format.
                        saveWriter.WriteStartElement("Font")
                        saveWriter.WriteElementString("Name", tmp.FontFamily)
                        saveWriter.WriteElementString("Bold", tmp.FontBold)
                        saveWriter.WriteElementString("Italic", tmp.FontItalic)
                        saveWriter.WriteElementString("Underline", tmp.FontUnderline)
                        saveWriter.WriteElementString("Strike", tmp.FontStrikethrough)
                        saveWriter.WriteElementString("Size", tmp.FontSize)
                        saveWriter.WriteElementString("IsRelative", tmp.IsRelative)
                        saveWriter.WriteEndElement()
                        saveWriter.WriteElementString("TextAlign", tmp.TextAlign)
                        saveWriter.WriteElementString("TextEffect", tmp.TextEffect)
                        saveWriter.WriteElementString("UseTransParentColor", tmp.UseTransParentColor)
                        saveWriter.WriteElementString("OutlineColor", tmp.OutlineColor.ToString)
                        saveWriter.WriteElementString("OutlineThickness", tmp.OutlineThickness)
                        saveWriter.WriteElementString("ShadowDirection", tmp.ShadowDirection)
                    ElseIf tmp.Type = WatermarkType.Image Then
                        saveWriter.WriteElementString("LogoPath", tmp.ImagePath)
                        saveWriter.WriteElementString("IsTransparent", tmp.IsTransparent)
                        saveWriter.WriteElementString("TransparentColor", tmp.TransparentColor.ToString())
                        saveWriter.writeElementString("CreateBW", tmp.CreateBW)
                        saveWriter.WriteElementString("DontEnlargeSmallImage", tmp.DontEnlargeSmallImage)
                        saveWriter.WriteElementString("LongerSide", tmp.LongerSide)
                    ElseIf tmp.Type = WatermarkType.Shape Then
                        ' ResizeHeight, ResizeWidth, Height and Width are also written in the
                        ' shared block below, so a shape element holds each of them twice, with
                        ' the same values.
                        saveWriter.WriteElementString("ResizeWidthByPercent", tmp.ResizeWidthByPercent.ToString)
                        saveWriter.WriteElementString("ResizeHeightByPercent", tmp.ResizeHeightByPercent.ToString)
                        saveWriter.WriteElementString("ResizeHeight", tmp.ResizeHeight)
                        saveWriter.WriteElementString("ResizeWidth", tmp.ResizeWidth)
                        saveWriter.WriteElementString("Height", tmp.Height)
                        saveWriter.WriteElementString("Width", tmp.Width)
                        saveWriter.WriteElementString("Sides", tmp.Sides)
                        saveWriter.WriteElementString("SolidColor", tmp.SolidColor.ToString)
                        saveWriter.WriteElementString("FirstColor", tmp.FirstColor.ToString)
                        saveWriter.WriteElementString("SecondColor", tmp.SecondColor.ToString)
                        saveWriter.WriteElementString("ShapeType", tmp.ShapeType)
                        saveWriter.WriteElementString("GradientType", tmp.GradientType)
                        saveWriter.WriteElementString("IsGradient", tmp.IsGradient)
                    End If
                    ' From here on, the elements are written for every watermark type.
                    saveWriter.WriteElementString("ProportionalResize", tmp.ProportionalResize)
                    saveWriter.WriteElementString("Shadow", tmp.Shadow)
                    saveWriter.WriteElementString("ShadowColor", tmp.ShadowColor.ToString())
                    saveWriter.WriteElementString("Color", tmp.TextColor.ToString())
                    saveWriter.WriteElementString("ResizeImage", tmp.ResizeImage)
                    saveWriter.WriteElementString("ResizeFormat", tmp.ResizeFormat)
                    saveWriter.WriteElementString("ResizeHeight", tmp.ResizeHeight)
                    saveWriter.WriteElementString("ResizeWidth", tmp.ResizeWidth)
                    saveWriter.WriteElementString("AspectRatio", tmp.AspectRatio)
                    saveWriter.WriteElementString("ResizeByWidth", tmp.ResizeByWidth)
                    saveWriter.WriteElementString("Width", tmp.Width)
                    saveWriter.WriteElementString("Height", tmp.Height)
                    saveWriter.WriteElementString("Transparency", tmp.Transparency)
                    saveWriter.WriteElementString("Rotation", tmp.Rotation)
                    ' CInt stores Position as a number, so reordering that enum would change what
                    ' old files mean.
                    saveWriter.WriteElementString("Position", CInt(tmp.Position))
                    saveWriter.WriteElementString("PaddingTop", tmp.PaddingTop)
                    saveWriter.WriteElementString("PaddingBottom", tmp.PaddingBottom)
                    saveWriter.WriteElementString("PaddingLeft", tmp.PaddingLeft)
                    saveWriter.WriteElementString("PaddingRight", tmp.PaddingRight)
                    saveWriter.WriteElementString("CustomPositionLeft", tmp.CustomPositionLeft)
                    saveWriter.WriteElementString("CustomPositionTop", tmp.CustomPositionTop)
                    saveWriter.WriteElementString("PositionIsRelative", tmp.PositionIsRelative)
                    saveWriter.WriteElementString("PositionOriginalWidth", tmp.PositionOriginalWidth)
                    saveWriter.WriteElementString("PositionOriginalHeight", tmp.PositionOriginalHeight)
                    ' The element names here are shorter than the property names they hold, e.g.
                    ' HTiling holds HorizontalTiling.
                    saveWriter.WriteElementString("HTiling", tmp.HorizontalTiling)
                    saveWriter.WriteElementString("HSpacing", tmp.HorizontalSpacing)
                    saveWriter.WriteElementString("VTiling", tmp.VerticalTiling)
                    saveWriter.WriteElementString("VSpacing", tmp.VerticalSpacing)
                    saveWriter.WriteElementString("IsEnabled", tmp.IsEnabled)
                    ' This closes the current Watermark element. Every element opened for a
                    ' watermark is closed before the next row is read.
                    saveWriter.WriteEndElement()

                End If
            Next
            ' Effects come from PhotoEffect, not from the rows, so they are written even when no
            ' Watermark element is.
            saveWriter.WriteStartElement("Effects")
            saveWriter.WriteStartElement("Border")
            ' Only the right border's color is written, as the one BorderColor, so all four
            ' borders share a color in the file.
            saveWriter.WriteElementString("BorderColor", PhotoEffect.RightBorderColor.ToString())
            saveWriter.WriteElementString("TopBorderThickness", PhotoEffect.TopBorderThickness)
            saveWriter.WriteElementString("BottomBorderThickness", PhotoEffect.BottomBorderThickness)
            saveWriter.WriteElementString("LeftBorderThickness", PhotoEffect.LeftBorderThickness)
            saveWriter.WriteElementString("RightBorderThickness", PhotoEffect.RightBorderThickness)
            saveWriter.WriteElementString("ApplyWatermarkOnBorder", PhotoEffect.ApplyWatermarkOnBorder)
            saveWriter.WriteEndElement()
            saveWriter.WriteStartElement("Shadow")
            saveWriter.WriteElementString("ShadowColor", PhotoEffect.ShadowColor.ToString())
            saveWriter.WriteElementString("ShadowDirection", PhotoEffect.ShadowDirection)
            saveWriter.WriteElementString("ShadowSize", PhotoEffect.ShadowSize)
            saveWriter.WriteElementString("ShadowSpread", PhotoEffect.ShadowSpread)
            saveWriter.WriteElementString("EnableShadow", PhotoEffect.EnableShadow)
            saveWriter.WriteEndElement()
            saveWriter.WriteEndElement()
            ' Like the type, SelectedFilter is written as a number.
            saveWriter.WriteElementString("SelectedFilter", SelectedFilter)
            If CopyrightData IsNot Nothing Then
                saveWriter.WriteElementString("Metadata", 1)
            End If
            saveWriter.WriteEndElement()
            saveWriter.WriteEndDocument()
            ' Close flushes the writer and releases the file.
            saveWriter.Close()

        Catch ex As Exception
            ' When a write fails partway, the file may remain as far as it was written.
            If saveWriter IsNot Nothing Then saveWriter.Close()
            ' Silent saves pass ShowError False, so a failed write stays quiet for them.
            If ShowError Then
                MsgBox(Phrases("193") & Environment.NewLine & Phrases("192"), MsgBoxStyle.Exclamation)
            End If

        End Try

    End Sub

    Private Sub mniMoveDown_Click(sender As Object, e As RoutedEventArgs) Handles mniMoveDown.Click
        MoveDown()
    End Sub
    Private Sub btnMoveUp_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveUp.Click
        MoveUp()
    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveDown.Click
        MoveDown()
    End Sub

    ''' <summary>
    ''' The menu is placed above the button.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        ' The delete button opens the remove menu above itself rather than deleting straight away.
        mnuRemoveWatermark.PlacementTarget = btnDelete
        mnuRemoveWatermark.Placement = Primitives.PlacementMode.Top
        mnuRemoveWatermark.IsOpen = True
    End Sub

    ''' <summary>
    ''' Both menu items share this handler. The chosen setting name goes to LoadSetting.
    ''' </summary>
    Private Sub mniAddSavedWatermark_Click(sender As Object, e As RoutedEventArgs) Handles mniAddSavedWatermark2.Click, mniAddSavedWatermark.Click
        ' Loading saved layouts is limited to paid editions.
        If Mode <> "Free" Then
            Dim settings As New LoadSettings()
            If settings.ShowDialog = True Then
                ' Setting holds what the dialog returned, and it is passed to LoadSetting as it
                ' is.
                Dim tmp As String = settings.Setting
                LoadSetting(tmp)
            End If
        Else
            ProFeatureLimitation(Phrases("197"))
        End If
    End Sub

End Class
