' Edits one shape watermark in a single reusable window and pushes every change to the owning main
' window. A caller takes `Instance` and assigns `WShape`, and `LoadWatermark` copies the
' watermark's values into the controls. Once the window is loaded, each control handler writes one
' field of `_Shape` and then calls `ReflectWaterMark`, which refreshes the watermark on the
' `MainWindow` owner or adds it there. The color swatch rectangles keep their `Color` in `Tag`,
' and `GenerateGradients` reads those tags to paint five gradient previews. Closing only hides the
' window, so the instance and its last preset position in `PrevPosition` carry over to the next
' edit.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class ShapeSettings
    ''' <summary>
    ''' Single shared window, created on first use by `Instance` and kept alive because
    ''' `Window_Closing` hides it instead of closing it.
    ''' </summary>
    Private Shared _Instance As ShapeSettings
    ''' <summary>
    ''' Handlers write straight to this field, not through `WShape`, so it must be set, or `WShape`
    ''' read once, before the loaded window's controls are used.
    ''' </summary>
    Private _Shape As Watermark
    ''' <summary>
    ''' Last preset grid cell chosen; `rbPresetPosition_Checked` writes it back to the shape when
    ''' the user leaves custom positioning.
    ''' </summary>
    Private PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft

    ''' <summary>
    ''' Private, so the window can be obtained only through `Instance`.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The getter creates a default `WatermarkType.Shape` watermark on first read; the setter
    ''' replaces the model and refills every control from it.
    ''' </summary>
    Public Property WShape As Watermark
        Get
            If _Shape Is Nothing Then
                _Shape = New Watermark(WatermarkType.Shape)
            End If
            Return _Shape
        End Get
        Set(value As Watermark)
            _Shape = value
            LoadWatermark()
            ' `LoadWatermark` does nothing when `value` is Nothing, so these lines keep each
            ' swatch's `Tag` equal to its current fill color either way; the cast requires each
            ' swatch `Fill` to be a `SolidColorBrush`.
            recSolidColor.Tag = CType(recSolidColor.Fill, System.Windows.Media.SolidColorBrush).Color
            recFirstColor.Tag = CType(recFirstColor.Fill, System.Windows.Media.SolidColorBrush).Color
            recsecondColor.Tag = CType(recsecondColor.Fill, System.Windows.Media.SolidColorBrush).Color
        End Set
    End Property

    Public Shared ReadOnly Property Instance() As ShapeSettings
        Get
            If _Instance Is Nothing Then
                _Instance = New ShapeSettings()
            End If
            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' The WinForms color dialog is used, and only R, G and B are copied, so `Color.FromRgb` yields
    ''' a fully opaque color; transparency comes only from the slider.
    ''' </summary>
    Private Sub btnSolidColor_Click(sender As Object, e As RoutedEventArgs) Handles btnSolidColor.Click
        If Me.IsLoaded Then
            Dim colorpicker As New System.Windows.Forms.colordialog()
            If colorpicker.ShowDialog = Forms.DialogResult.OK Then
                recSolidColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B))
                _Shape.SolidColor = Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B)
                ReflectWaterMark()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Before the window is loaded, this handler does nothing, so radio changes made by
    ''' `LoadWatermark` through the `WShape` setter don't touch the model; after loading, they run
    ''' this handler too.
    ''' </summary>
    Private Sub rbSolid_Checked(sender As Object, e As RoutedEventArgs) Handles rbSolid.Checked
        If Me.IsLoaded Then
            EnableDisableBackgroundControls()
            _Shape.IsGradient = False
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Hidden, rather than Collapsed, keeps the layout fixed when switching modes. If neither radio
    ''' button is checked, no visibility changes.
    ''' </summary>
    Private Sub EnableDisableBackgroundControls()
        If Me.IsLoaded Then
            If rbSolid.IsChecked Then
                pnlGradient.Visibility = Windows.Visibility.Hidden
                recsecondColor.Visibility = Windows.Visibility.Hidden
                recFirstColor.Visibility = Windows.Visibility.Hidden
                btnFirstColor.Visibility = Windows.Visibility.Hidden
                btnSecondColor.Visibility = Windows.Visibility.Hidden
                btnSolidColor.Visibility = Windows.Visibility.Visible
                recSolidColor.Visibility = Windows.Visibility.Visible
            ElseIf rbGradient.IsChecked Then
                pnlGradient.Visibility = Windows.Visibility.Visible
                recsecondColor.Visibility = Windows.Visibility.Visible
                recFirstColor.Visibility = Windows.Visibility.Visible
                btnFirstColor.Visibility = Windows.Visibility.Visible
                btnSecondColor.Visibility = Windows.Visibility.Visible
                btnSolidColor.Visibility = Windows.Visibility.Hidden
                recSolidColor.Visibility = Windows.Visibility.Hidden
            End If
        End If
    End Sub

    Private Sub rbGradient_Checked(sender As Object, e As RoutedEventArgs) Handles rbGradient.Checked
        If Me.IsLoaded Then
            EnableDisableBackgroundControls()
            _Shape.IsGradient = True
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The `Tag` is updated before `GenerateGradients` because that method reads the colors from
    ''' the tags, not from the fills. `GenerateGradients` ends with its own `ReflectWaterMark`, so
    ''' the owner is refreshed twice.
    ''' </summary>
    Private Sub btnFirstColor_Click(sender As Object, e As RoutedEventArgs) Handles btnFirstColor.Click
        If Me.IsLoaded Then
            Dim colorpicker As New System.Windows.Forms.colordialog()
            If colorpicker.ShowDialog = Forms.DialogResult.OK Then
                recFirstColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B))
                recFirstColor.Tag = Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B)
                _Shape.FirstColor = Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B)
                GenerateGradients()
                ReflectWaterMark()
            End If
        End If
    End Sub

    Private Sub btnSecondColor_Click(sender As Object, e As RoutedEventArgs) Handles btnSecondColor.Click
        If Me.IsLoaded Then
            Dim colorpicker As New System.Windows.Forms.colordialog()
            If colorpicker.ShowDialog = Forms.DialogResult.OK Then
                recsecondColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B))
                recsecondColor.Tag = Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B)
                _Shape.SecondColor = Color.FromRgb(colorpicker.Color.R, colorpicker.Color.G, colorpicker.Color.B)
                GenerateGradients()
                ReflectWaterMark()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first `Tag` is saved before it is overwritten, then brushes and tags trade places. For
    ''' example, first red and second blue become first blue and second red, and the model and
    ''' previews follow.
    ''' </summary>
    Private Sub btnSwapColors_Click(sender As Object, e As RoutedEventArgs) Handles btnSwapColors.Click
        If Me.IsLoaded Then
            Dim firstBrush As System.Windows.Media.Brush = recFirstColor.Fill
            Dim secondBrush As System.Windows.Media.Brush = recsecondColor.Fill
            ' Unboxes the `Color` stored in `Tag` by `LoadWatermark` or the `WShape` setter.
            Dim firstColor As Color = recFirstColor.Tag
            recFirstColor.Fill = secondBrush
            recFirstColor.Tag = recsecondColor.Tag
            _Shape.FirstColor = CType(secondBrush, System.Windows.Media.SolidColorBrush).Color
            recsecondColor.Fill = firstBrush
            recsecondColor.Tag = firstColor
            _Shape.SecondColor = firstColor
            GenerateGradients()
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Builds five previews, each with the first color at offset 0 and the second at offset 1. The
    ''' `recVertical` brush runs left to right and the `recHorizontal` brush runs top to bottom.
    ''' `recDiagonalLeft` runs top-left to bottom-right, `recDiagonalRight` runs bottom-right to
    ''' top-left, and the radial brush runs from the center outward. No `IsLoaded` guard is needed
    ''' because only controls change before the final push.
    ''' </summary>
    Private Sub GenerateGradients()
        Dim firstColor As Color = recFirstColor.Tag, secondColor As Color = recsecondColor.Tag
        Dim linear As New System.Windows.Media.LinearGradientBrush()
        linear.StartPoint = New Windows.Point(0, 0.5)
        linear.EndPoint = New Windows.Point(1, 0.5)
        linear.GradientStops.Add(New System.Windows.Media.GradientStop(firstColor, 0))
        linear.GradientStops.Add(New System.Windows.Media.GradientStop(secondColor, 1))
        recVertical.Fill = linear

        Dim linear1 As New System.Windows.Media.LinearGradientBrush()
        linear1.StartPoint = New Windows.Point(0.5, 0)
        linear1.EndPoint = New Windows.Point(0.5, 1)
        linear1.GradientStops.Add(New System.Windows.Media.GradientStop(firstColor, 0))
        linear1.GradientStops.Add(New System.Windows.Media.GradientStop(secondColor, 1))
        recHorizontal.Fill = linear1

        Dim linear2 As New System.Windows.Media.LinearGradientBrush()
        linear2.StartPoint = New Windows.Point(0, 0)
        linear2.EndPoint = New Windows.Point(1, 1)
        linear2.GradientStops.Add(New System.Windows.Media.GradientStop(firstColor, 0))
        linear2.GradientStops.Add(New System.Windows.Media.GradientStop(secondColor, 1))
        recDiagonalLeft.Fill = linear2

        Dim linear3 As New System.Windows.Media.LinearGradientBrush()
        linear3.StartPoint = New Windows.Point(1, 1)
        linear3.EndPoint = New Windows.Point(0, 0)
        linear3.GradientStops.Add(New System.Windows.Media.GradientStop(firstColor, 0))
        linear3.GradientStops.Add(New System.Windows.Media.GradientStop(secondColor, 1))
        recDiagonalRight.Fill = linear3

        Dim radial As New System.Windows.Media.RadialGradientBrush()
        radial.GradientStops.Add(New System.Windows.Media.GradientStop(firstColor, 0))
        radial.GradientStops.Add(New System.Windows.Media.GradientStop(secondColor, 1))
        recRadial.Fill = radial

        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' One handler serves all five previews and maps the clicked rectangle to a fill type by its
    ''' XAML `Name` string, so renaming a preview in the markup leaves `GradientType` unchanged. The
    ''' chosen preview gets a 2-pixel CadetBlue border after the others are reset.
    ''' </summary>
    Private Sub recGradient_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles recDiagonalLeft.MouseDown, recDiagonalRight.MouseDown, recHorizontal.MouseDown, recRadial.MouseDown, recVertical.MouseDown
        If Me.IsLoaded Then
            DeselectAllGradients()
            Dim currentRectangle As Rectangle = sender
            currentRectangle.StrokeThickness = 2
            currentRectangle.Stroke = System.Windows.Media.Brushes.CadetBlue
            If currentRectangle.Name = "recVertical" Then
                _Shape.GradientType = WatermarkFill.Vertical
            ElseIf currentRectangle.Name = "recHorizontal" Then
                _Shape.GradientType = WatermarkFill.Horizontal
            ElseIf currentRectangle.Name = "recDiagonalLeft" Then
                _Shape.GradientType = WatermarkFill.DiagonalLeft
            ElseIf currentRectangle.Name = "recDiagonalRight" Then
                _Shape.GradientType = WatermarkFill.DiagonalRight
            ElseIf currentRectangle.Name = "recRadial" Then
                _Shape.GradientType = WatermarkFill.Radial
            End If
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Resets every preview to a 1-pixel black border. `SelectGradient` instead uses thickness 0,
    ''' so unselected previews look borderless after loading and bordered after the first click.
    ''' </summary>
    Private Sub DeselectAllGradients()
        recVertical.Stroke = System.Windows.Media.Brushes.Black
        recVertical.StrokeThickness = 1
        recHorizontal.Stroke = System.Windows.Media.Brushes.Black
        recHorizontal.StrokeThickness = 1
        recDiagonalLeft.Stroke = System.Windows.Media.Brushes.Black
        recDiagonalLeft.StrokeThickness = 1
        recDiagonalRight.Stroke = System.Windows.Media.Brushes.Black
        recDiagonalRight.StrokeThickness = 1
        recRadial.Stroke = System.Windows.Media.Brushes.Black
        recRadial.StrokeThickness = 1
    End Sub

    ''' <summary>
    ''' The label is updated here and also in `LoadWatermark`, because this handler skips its body
    ''' until the window is loaded. The raw slider value is stored as `Transparency`.
    ''' </summary>
    Private Sub sldTransparency_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldTransparency.ValueChanged
        If Me.IsLoaded Then
            lblTransparency.Content = sldTransparency.Value & "%"
            _Shape.Transparency = sldTransparency.Value
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Index 2, the third item, shows the sides fields. `ShapeType` comes from the item's `Tag`
    ''' converted to an integer, not from the index, so item order and enum values are matched only
    ''' through the tags.
    ''' </summary>
    Private Sub cmbShapeType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbShapeType.SelectionChanged
        If Me.IsLoaded Then
            If cmbShapeType.SelectedIndex = 2 Then
                lblSides.Visibility = Windows.Visibility.Visible
                txtSides.Visibility = Windows.Visibility.Visible
            Else
                lblSides.Visibility = Windows.Visibility.Hidden
                txtSides.Visibility = Windows.Visibility.Hidden
            End If
            _Shape.ShapeType = CType(Convert.ToInt32(CType(cmbShapeType.SelectedItem, ComboBoxItem).Tag), WatermarkShapeType)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The model isn't written here. Setting `nudRotation.Value` raises `nudRotation_ValueChanged`,
    ''' which stores the rotation and refreshes the owner. A `SelectedIndex` of -1 (no selection) is
    ''' ignored.
    ''' </summary>
    Private Sub cmbPresetRotation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPresetRotation.SelectionChanged
        If Me.IsLoaded Then
            Dim selIndex As Integer = cmbPresetRotation.SelectedIndex
            If selIndex <> -1 Then
                nudRotation.Value = CInt(cmbPresetRotation.Items(selIndex).Tag.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blank or non-numeric text is replaced by "0", which raises this event again. The inner call
    ''' stores 0, then the outer call carries on with the same text. `Width` always holds the typed
    ''' number. In percent mode (index 1) `ResizeWidth` also gets it divided by 100, so "50" gives
    ''' 0.5.
    ''' </summary>
    Private Sub txtWidth_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWidth.TextChanged
        If Me.IsLoaded Then
            If txtWidth.Text.Trim() = "" Or Not IsNumeric(txtWidth.Text) Then
                txtWidth.Text = 0
            End If
            _Shape.Width = Convert.ToDouble(txtWidth.Text.Trim())
            If cmbResizeWidthType.SelectedIndex = 1 Then
                _Shape.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim()) / 100
                _Shape.ResizeWidthByPercent = True
            Else
                _Shape.ResizeWidthByPercent = False
            End If
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Same normalization and percent rule as `txtWidth_TextChanged`, applied to `Height` and
    ''' `ResizeHeight`; for example, "80" in percent mode gives 0.8.
    ''' </summary>
    Private Sub txtHeight_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHeight.TextChanged
        If Me.IsLoaded Then
            If txtHeight.Text.Trim() = "" Or Not IsNumeric(txtHeight.Text) Then
                txtHeight.Text = 0
            End If
            _Shape.Height = Convert.ToDouble(txtHeight.Text.Trim())
            If cmbResizeHeightType.SelectedIndex = 1 Then
                _Shape.ResizeHeight = Convert.ToDouble(txtHeight.Text.Trim()) / 100
                _Shape.ResizeHeightByPercent = True
            Else
                _Shape.ResizeHeightByPercent = False
            End If
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Blank text forces the value to 0, which re-raises this event; the value, including one set
    ''' by `cmbPresetRotation`, is then stored as `Rotation`.
    ''' </summary>
    Private Sub nudRotation_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles nudRotation.ValueChanged
        If Me.IsLoaded Then
            If String.IsNullOrEmpty(nudRotation.Text.Trim()) Then
                nudRotation.Value = 0
            End If
            _Shape.Rotation = nudRotation.Value
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the close and hiding the window keeps the shared instance alive for the next
    ''' `Instance` call.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Pushes the final state, then `Close` goes through `Window_Closing` and only hides the
    ''' window.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ReflectWaterMark()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Order matters once the window is loaded, because each control assignment runs its handler,
    ''' which writes the same value back to `_Shape`. The resize-type combos are set before
    ''' `txtWidth` and `txtHeight`, so those text handlers recompute `ResizeWidth` and
    ''' `ResizeHeight` from the loaded sizes last.
    ''' </summary>
    Private Sub LoadWatermark()
        If Not _Shape Is Nothing Then
            For Each item As ComboBoxItem In cmbShapeType.Items
                ' `Tag` is compared loosely with the enum value and converted as needed; if no
                ' item matches, the current selection stays.
                If item.Tag = _Shape.ShapeType Then
                    cmbShapeType.SelectedItem = item
                    Exit For
                End If
            Next
            ' Both buttons are set explicitly so the pair always matches `IsGradient`, whichever
            ' one was checked before.
            If _Shape.IsGradient Then
                rbSolid.IsChecked = False
                rbGradient.IsChecked = True
            Else
                rbGradient.IsChecked = False
                rbSolid.IsChecked = True
            End If

            If _Shape.ResizeHeightByPercent Then
                cmbResizeHeightType.SelectedIndex = 1
            Else
                cmbResizeHeightType.SelectedIndex = 0
            End If

            If _Shape.ResizeWidthByPercent Then
                cmbResizeWidthType.SelectedIndex = 1
            Else
                cmbResizeWidthType.SelectedIndex = 0
            End If

            EnableDisableBackgroundControls()
            ' The label is set directly because the slider handler skips its body before loading.
            sldTransparency.Value = _Shape.Transparency
            lblTransparency.Content = sldTransparency.Value & "%"
            txtWidth.Text = _Shape.Width
            txtHeight.Text = _Shape.Height
            ' Fills and tags are rebuilt from the model so that `GenerateGradients`, called below,
            ' previews the loaded colors.
            recSolidColor.Fill = New System.Windows.Media.SolidColorBrush(_Shape.SolidColor)
            recSolidColor.Tag = _Shape.SolidColor
            recFirstColor.Fill = New System.Windows.Media.SolidColorBrush(_Shape.FirstColor)
            recFirstColor.Tag = _Shape.FirstColor
            recsecondColor.Fill = New System.Windows.Media.SolidColorBrush(_Shape.SecondColor)
            recsecondColor.Tag = _Shape.SecondColor
            nudRotation.Value = _Shape.Rotation

            ' Custom coordinates and side count are filled in even in preset mode, so switching to
            ' custom shows the stored values.
            txtTop.Text = _Shape.CustomPositionTop
            txtLeft.Text = _Shape.CustomPositionLeft
            txtSides.Text = _Shape.Sides
            ' In custom mode the top-left cell is checked while `rbPresetPosition` stays
            ' unchecked, so `rbPresetPositionCell_Checked` doesn't overwrite `Position`.
            If _Shape.Position = WatermarkPosition.Custom Then
                rbCustomPosition.IsChecked = True
                txtLeft.Text = _Shape.CustomPositionLeft
                txtTop.Text = _Shape.CustomPositionTop
                rbPresetPositionTL.IsChecked = True
                ' The grid shows top left, so switching back to a preset goes there.
                PrevPosition = WatermarkPosition.TopLeft
            Else
                ' rbPresetPosition_Checked restores PrevPosition, so it is this shape's position.
                PrevPosition = _Shape.Position
                ' Checking preset mode runs `rbPresetPosition_Checked`, which writes
                ' `PrevPosition`, now this shape's position; the cell chosen below then writes the
                ' same value. If the button was already checked, no `Checked` event fires.
                rbPresetPosition.IsChecked = True
                Select Case _Shape.Position
                    Case WatermarkPosition.TopLeft
                        rbPresetPositionTL.IsChecked = True
                    Case WatermarkPosition.TopCenter
                        rbPresetPositionTC.IsChecked = True
                    Case WatermarkPosition.TopRight
                        rbPresetPositionTR.IsChecked = True
                    Case WatermarkPosition.MiddleLeft
                        rbPresetPositionML.IsChecked = True
                    Case WatermarkPosition.MiddleCenter
                        rbPresetPositionMC.IsChecked = True
                    Case WatermarkPosition.MiddleRight
                        rbPresetPositionMR.IsChecked = True
                    Case WatermarkPosition.BottomLeft
                        rbPresetPositionBL.IsChecked = True
                    Case WatermarkPosition.BottomCenter
                        rbPresetPositionBC.IsChecked = True
                    Case WatermarkPosition.BottomRight
                        rbPresetPositionBR.IsChecked = True
                End Select
            End If
            ' After all values are in place: set which position fields are enabled, highlight the
            ' saved gradient, and rebuild the previews (which push once), then push again.
            EnableDisablePositionControls()
            SelectGradient()
            GenerateGradients()
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until the window is loaded and has an owner, which must be a `MainWindow` for
    ''' the cast to work. A shape with no `LabelName` goes to `AddWaterMarkItem`; otherwise
    ''' `RefreshWaterMark` updates the existing one.
    ''' </summary>
    Private Sub ReflectWaterMark()
        If Me.IsLoaded AndAlso Not Owner Is Nothing Then
            Dim tempOwner As MainWindow = CType(Owner, MainWindow)
            If Not _Shape.LabelName Is Nothing Then
                tempOwner.RefreshWaterMark(_Shape)
            Else
                tempOwner.AddWaterMarkItem(_Shape, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both mode buttons stay enabled. The nine grid cells are enabled only in preset mode, and the
    ''' left/top fields and labels only in custom mode.
    ''' </summary>
    Private Sub EnableDisablePositionControls()
        If Me.IsLoaded Then
            rbPresetPosition.IsEnabled = True
            rbCustomPosition.IsEnabled = True
            rbPresetPositionTL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTR.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionML.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMR.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBR.IsEnabled = rbPresetPosition.IsChecked
            txtLeft.IsEnabled = rbCustomPosition.IsChecked
            txtTop.IsEnabled = rbCustomPosition.IsChecked
            lblLeft.IsEnabled = rbCustomPosition.IsChecked
            lblTop.IsEnabled = rbCustomPosition.IsChecked
        End If
    End Sub

    ''' <summary>
    ''' Restores the last preset cell. For example, pick BottomRight, switch to Custom, then back to
    ''' Preset, and `Position` becomes BottomRight again.
    ''' </summary>
    Private Sub rbPresetPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Checked
        If Me.IsLoaded Then
            _Shape.Position = PrevPosition
            ReflectWaterMark()
            EnableDisablePositionControls()
        End If
    End Sub

    ''' <summary>
    ''' Has no `IsLoaded` guard. When `Main.Mode` equals "Free", preset mode is re-checked, which
    ''' restores `PrevPosition` once loaded, and `ProFeatureLimitation` shows the message from
    ''' `General.Phrases`.
    ''' </summary>
    Private Sub rbCustomPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbCustomPosition.Checked
        If Main.Mode <> "Free" Then
            _Shape.Position = WatermarkPosition.Custom
            ReflectWaterMark()
            EnableDisablePositionControls()
        Else
            rbPresetPosition.IsChecked = True
            Main.ProFeatureLimitation(General.Phrases("203"))
            EnableDisablePositionControls()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all nine cells. The cell's `Tag` becomes the `WatermarkPosition`, but
    ''' only while preset mode is checked. `PrevPosition` is updated with it so a later return from
    ''' custom mode lands on this cell.
    ''' </summary>
    Private Sub rbPresetPositionCell_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionBC.Checked, rbPresetPositionBL.Checked, rbPresetPositionBR.Checked, rbPresetPositionML.Checked, rbPresetPositionMC.Checked, rbPresetPositionMR.Checked, rbPresetPositionTC.Checked, rbPresetPositionTL.Checked, rbPresetPositionTR.Checked
        If Me.IsLoaded Then
            Dim rbSender As RadioButton = CType(sender, RadioButton)
            If rbSender.IsChecked And rbPresetPosition.IsChecked Then
                _Shape.Position = CType(Convert.ToInt32(rbSender.Tag), WatermarkPosition)
                PrevPosition = CType(Convert.ToInt32(rbSender.Tag), WatermarkPosition)
            End If
            EnableDisableStretchControls()
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Non-numeric text becomes "0", and text containing "." is rounded by `CInt` using banker's
    ''' rounding ("12.7" gives "13", "2.5" gives "2"). Both rewrites raise this event again before
    ''' the value is stored.
    ''' </summary>
    Private Sub txtLeft_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLeft.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtLeft.Text) Then
                If txtLeft.Text.Contains(".") Then
                    txtLeft.Text = CInt(txtLeft.Text)
                End If
            Else
                txtLeft.Text = 0
            End If
            _Shape.CustomPositionLeft = CInt(txtLeft.Text)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Same normalization as `txtLeft_TextChanged`, stored as `CustomPositionTop`.
    ''' </summary>
    Private Sub txtTop_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTop.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtTop.Text) Then
                If txtTop.Text.Contains(".") Then
                    txtTop.Text = CInt(txtTop.Text)
                End If
            Else
                txtTop.Text = 0
            End If
            _Shape.CustomPositionTop = CInt(txtTop.Text)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Same normalization as `txtLeft_TextChanged`. No range is enforced here, so 0 or a negative
    ''' side count reaches the model.
    ''' </summary>
    Private Sub txtSides_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSides.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtSides.Text) Then
                If txtSides.Text.Contains(".") Then
                    txtSides.Text = CInt(txtSides.Text)
                End If
            Else
                txtSides.Text = 0
            End If
            _Shape.Sides = CInt(txtSides.Text)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub EnableDisableStretchControls()
        If Me.IsLoaded Then
        End If
    End Sub

    ''' <summary>
    ''' Runs once per instance, before `Loaded`; since the window is reused, captions are set only
    ''' at its first creation.
    ''' </summary>
    Private Sub ShapeSettings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    ''' <summary>
    ''' Reloads now that `IsLoaded` is true, so the control handlers and `ReflectWaterMark` act on
    ''' the values it sets.
    ''' </summary>
    Private Sub ShapeSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadWatermark()
        EnableDisableStretchControls()
    End Sub

    ''' <summary>
    ''' Switching to custom mode unchecks this button; refreshing here disables the grid cells and
    ''' enables the left/top fields.
    ''' </summary>
    Private Sub rbPresetPosition_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Unchecked
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' Clears all preview borders and highlights the one matching `GradientType`; any other value
    ''' leaves none highlighted.
    ''' </summary>
    Private Sub SelectGradient()
        Me.recDiagonalLeft.StrokeThickness = 0
        Me.recDiagonalRight.StrokeThickness = 0
        Me.recHorizontal.StrokeThickness = 0
        Me.recVertical.StrokeThickness = 0
        Me.recRadial.StrokeThickness = 0
        Select Case _Shape.GradientType
            Case WatermarkFill.DiagonalLeft
                Me.recDiagonalLeft.StrokeThickness = 2
                Me.recDiagonalLeft.Stroke = System.Windows.Media.Brushes.CadetBlue
            Case WatermarkFill.DiagonalRight
                Me.recDiagonalRight.StrokeThickness = 2
                Me.recDiagonalRight.Stroke = System.Windows.Media.Brushes.CadetBlue
            Case WatermarkFill.Horizontal
                Me.recHorizontal.StrokeThickness = 2
                Me.recHorizontal.Stroke = System.Windows.Media.Brushes.CadetBlue
            Case WatermarkFill.Vertical
                Me.recVertical.StrokeThickness = 2
                Me.recVertical.Stroke = System.Windows.Media.Brushes.CadetBlue
            Case WatermarkFill.Radial
                Me.recRadial.StrokeThickness = 2
                Me.recRadial.Stroke = System.Windows.Media.Brushes.CadetBlue
        End Select
    End Sub

    ''' <summary>
    ''' Every caption is looked up in `General.Phrases` by a string key.
    ''' </summary>
    Private Sub SetLanguage()
        grpShapeDescription.Header = General.Phrases("231")
        lblShapeType.Content = General.Phrases("232")
        cbiRectangle.Content = General.Phrases("233")
        cbiEllipse.Content = General.Phrases("234")
        cbiPolygon.Content = General.Phrases("235")

        lblWidth.Content = General.Phrases("236")
        lblHeight.Content = General.Phrases("237")

        lblSides.Content = General.Phrases("238")
        lblShapeSize.Content = General.Phrases("250")
        grpBackgound.Header = General.Phrases("239")
        rbSolid.Content = General.Phrases("240")
        rbGradient.Content = General.Phrases("241")
        btnFirstColor.Content = General.Phrases("242")
        btnSecondColor.Content = General.Phrases("243")
        btnSwapColors.Content = General.Phrases("244")
        Title = General.Phrases("277")

        Me.gbOptions.Header = General.Phrases("76")
        Me.Label6.Content = General.Phrases("77")
        Me.Label8.Content = General.Phrases("78")
        Me.txtNormal.Text = General.Phrases("79")
        Me.txtDBR.Text = General.Phrases("80")
        Me.txtVD.Text = General.Phrases("81")
        Me.txtDBL.Text = General.Phrases("82")
        Me.txtInv.Text = General.Phrases("83")
        Me.txtDUL.Text = General.Phrases("84")
        Me.txtVU.Text = General.Phrases("85")
        Me.txtDUR.Text = General.Phrases("86")

        gbPosition.Header = General.Phrases("91")
        rbPresetPosition.Content = General.Phrases("92")
        rbCustomPosition.Content = General.Phrases("93")
        lblLeft.Content = General.Phrases("94")
        lblTop.Content = General.Phrases("95")
        btnOK.Content = General.Phrases("99")
        btnSolidColor.Content = General.Phrases("73")


    End Sub

    ''' <summary>
    ''' Switching to percent recomputes `ResizeHeight` from the current text, so "80" gives 0.8.
    ''' Switching back only clears the flag and keeps the last `ResizeHeight`.
    ''' </summary>
    Private Sub cmbResizeHeightType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbResizeHeightType.SelectionChanged
        If Me.IsLoaded Then
            If cmbResizeHeightType.SelectedIndex = 1 Then
                _Shape.ResizeHeightByPercent = True
                _Shape.ResizeHeight = Convert.ToDouble(txtHeight.Text.Trim()) / 100
            Else
                _Shape.ResizeHeightByPercent = False
            End If
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as `cmbResizeHeightType_SelectionChanged`, applied to the width fields; for
    ''' example, "25" gives a `ResizeWidth` of 0.25.
    ''' </summary>
    Private Sub cmbResizeWidthType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbResizeWidthType.SelectionChanged
        If Me.IsLoaded Then
            If cmbResizeWidthType.SelectedIndex = 1 Then
                _Shape.ResizeWidthByPercent = True
                _Shape.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim()) / 100
            Else
                _Shape.ResizeWidthByPercent = False
            End If
            ReflectWaterMark()
        End If
    End Sub
End Class
