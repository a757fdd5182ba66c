' A WPF window that edits one PhotoEffects object: the border color, the thickness of each side,
' whether the watermark goes on the border, and the shadow color, size, spread and direction. Each
' handler writes the change into _Effect and then passes the whole object to the owning MainWindow
' through AddEffects(_Effect, True), so the owner gets every edit as it happens. One shared
' instance is created lazily and reused, and closing only hides it. Assigning PhotoEffect swaps
' the edited object and, once the window is loaded, LoadEffects fills every control from it.
' Setting a control from code fires its handler, which writes back into _Effect, so LoadEffects
' and SelectShadowDirection save values first and restore them afterwards.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class EffectsSettings

#Region "Public Property"
    Private Shared _Instance As EffectsSettings
    ''' <summary>
    ''' Created on first read and returned on every later read; because Closing only hides the
    ''' window, the same object is shown again each time.
    ''' </summary>
    Shared ReadOnly Property Instance As EffectsSettings
        Get
            If _Instance Is Nothing Then
                _Instance = New EffectsSettings
            End If
            Return _Instance
        End Get
    End Property
    Private _Effect As PhotoEffects
    ''' <summary>
    ''' The handlers use _Effect directly and never this getter, so they depend on PhotoEffect
    ''' having been set or read before the user edits anything.
    ''' </summary>
    Public Property PhotoEffect As PhotoEffects
        Get
            If _Effect Is Nothing Then _Effect = New PhotoEffects
            Return _Effect
        End Get
        Set(value As PhotoEffects)
            _Effect = value
            ' LoadEffects does nothing before the window is loaded. An effect assigned before the
            ' first show is therefore put into the controls by the Loaded handler.
            LoadEffects()
        End Set
    End Property
#End Region

#Region "Effects Settings"


    Private Sub btnChangeBorderColor_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeBorderColor.Click
        If Me.IsLoaded Then
            If Me.IsLoaded Then

                ' The Windows Forms dialog returns a System.Drawing color. Only R, G and B are
                ' copied, and FromRgb makes the WPF color fully opaque.
                Dim shcd As New Forms.ColorDialog
                If shcd.ShowDialog() = Forms.DialogResult.OK Then
                    recAllBorderColor.Fill = New Media.SolidColorBrush(Media.Color.FromRgb(shcd.Color.R, shcd.Color.G, shcd.Color.B))
                    ' The picked border color is stored only in RightBorderColor. LoadEffects
                    ' fills the swatch from that same field.
                    _Effect.RightBorderColor = Media.Color.FromRgb(shcd.Color.R, shcd.Color.G, shcd.Color.B)
                    CType(Owner, MainWindow).AddEffects(_Effect, True)

                End If

            End If
        End If
    End Sub

#End Region
#Region "Border Size"

    ''' <summary>
    ''' Ticking each side box fires that side's Checked handler, which puts 10 into an empty or 0
    ''' side box. That side's TextChanged then stores the thickness.
    ''' </summary>
    Private Sub chkAllSize_Checked(sender As Object, e As RoutedEventArgs) Handles chkAllSize.Checked
        If Me.IsLoaded = False Then Exit Sub
        _Effect.SameBorder = True
        chkDownSide.IsChecked = True
        chkLeftSide.IsChecked = True
        chkRightSide.IsChecked = True
        chkTopSide.IsChecked = True
        ' Setting txtAllSize fires txtAllSize_TextChanged, which copies the value into every
        ' ticked side. For example, "0" becomes 10 and all four thicknesses become 10.
        If Not IsNumeric(txtAllSize.Text.Trim) Or txtAllSize.Text.Trim = "0" Then txtAllSize.Text = 10

        CType(Owner, MainWindow).AddEffects(_Effect, True)

    End Sub

    ''' <summary>
    ''' Unticking the side boxes sets each side text to 0, and each side's TextChanged stores a
    ''' thickness of 0.
    ''' </summary>
    Private Sub chkAllSize_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAllSize.Unchecked
        If Me.IsLoaded = False Then Exit Sub
        _Effect.SameBorder = False
        chkDownSide.IsChecked = False
        chkLeftSide.IsChecked = False
        chkRightSide.IsChecked = False
        chkTopSide.IsChecked = False
        txtAllSize.Text = 0
        CType(Owner, MainWindow).AddEffects(_Effect, True)
    End Sub


    ''' <summary>
    ''' Accepts any numeric, non-"0" text as the size shared by all four sides. Unlike the side
    ''' handlers, the "0" test here is not trimmed.
    ''' </summary>
    Private Sub txtAllSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAllSize.TextChanged
        If Me.IsLoaded Then

            If Not IsNumeric(txtAllSize.Text) Or txtAllSize.Text = "0" Then
                txtAllSize.Text = 0
                _Effect.SameBorder = False
            Else
                ' CInt rounds half to even, so "12.6" becomes 13 and "12.5" becomes 12. Writing
                ' the rounded text re-enters this handler before the rest of this call runs.
                If txtAllSize.Text.Contains(".") Then
                    txtAllSize.Text = CInt(txtAllSize.Text)
                End If
                ' If the box was unticked, this fires chkAllSize_Checked, which also ticks the
                ' four side boxes.
                chkAllSize.IsChecked = True
                _Effect.SameBorder = True

                Dim sz As Integer = Convert.ToInt32(txtAllSize.Text)
                ' The thickness properties are set from the Text string by Visual Basic's implicit
                ' conversion. sz holds the same value as an Integer for the side boxes.
                _Effect.LeftBorderThickness = txtAllSize.Text
                _Effect.RightBorderThickness = txtAllSize.Text
                _Effect.TopBorderThickness = txtAllSize.Text
                _Effect.BottomBorderThickness = txtAllSize.Text

                ' Only ticked sides get the new value. Each write fires that side's TextChanged,
                ' which stores the same thickness again.
                If chkLeftSide.IsChecked Then txtleftSize.Text = sz
                If chkTopSide.IsChecked Then txtTopSize.Text = sz
                If chkRightSide.IsChecked Then txtRightSize.Text = sz
                If chkDownSide.IsChecked Then txtDownSize.Text = sz
            End If

        End If
        CType(Owner, MainWindow).AddEffects(_Effect, True)
    End Sub
    ''' <summary>
    ''' Both watermark handlers only set the flag and push the effect, and they do nothing until the
    ''' window is loaded.
    ''' </summary>
    Private Sub chkApplyWatermarkOnBorder_Checked(sender As Object, e As RoutedEventArgs) Handles chkApplyWatermarkOnBorder.Checked
        If Me.IsLoaded Then
            _Effect.ApplyWatermarkOnBorder = True
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub

    Private Sub chkApplyWatermarkOnBorder_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkApplyWatermarkOnBorder.Unchecked
        If Me.IsLoaded Then
            _Effect.ApplyWatermarkOnBorder = False
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub
    ''' <summary>
    ''' Closing is cancelled and the window is hidden instead, because a closed WPF Window cannot be
    ''' shown again and Instance keeps returning this one object. btnOK's Close also ends up here.
    ''' </summary>
    Private Sub EffectsSettings_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub
    ''' <summary>
    ''' A numeric, non-"0" value is rewritten through CInt, so " 7 " and "7.4" both become "7", and
    ''' the top box is ticked. Empty or non-numeric text becomes 0.
    ''' </summary>
    Private Sub txtTopSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTopSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtTopSize.Text) And txtTopSize.Text.Trim <> "0" Then
                If txtTopSize.Text.Contains(".") Then
                    txtTopSize.Text = CInt(txtTopSize.Text)
                End If

                txtTopSize.Text = CInt(txtTopSize.Text)
                chkTopSide.IsChecked = True
            Else
                txtTopSize.Text = 0
            End If
            ' The stored top thickness is taken from the text just normalised, so it is either a
            ' whole number or 0.
            _Effect.TopBorderThickness = txtTopSize.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub
    ''' <summary>
    ''' Same normalisation and storage as txtTopSize_TextChanged, applied to the left thickness.
    ''' </summary>
    Private Sub txtleftSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtleftSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtleftSize.Text) And txtleftSize.Text.Trim <> "0" Then
                If txtleftSize.Text.Contains(".") Then
                    txtleftSize.Text = CInt(txtleftSize.Text)
                End If

                txtleftSize.Text = CInt(txtleftSize.Text)
                chkLeftSide.IsChecked = True
            Else
                txtleftSize.Text = 0
            End If
            _Effect.LeftBorderThickness = txtleftSize.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub
    ''' <summary>
    ''' Same normalisation and storage as txtTopSize_TextChanged, applied to the right thickness.
    ''' </summary>
    Private Sub txtRightSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRightSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtRightSize.Text) And txtRightSize.Text.Trim <> "0" Then
                If txtRightSize.Text.Contains(".") Then
                    txtRightSize.Text = CInt(txtRightSize.Text)
                End If

                txtRightSize.Text = CInt(txtRightSize.Text)
                chkRightSide.IsChecked = True
            Else
                txtRightSize.Text = 0
            End If

            _Effect.RightBorderThickness = txtRightSize.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub
    ''' <summary>
    ''' Same normalisation and storage as txtTopSize_TextChanged, applied to the bottom thickness.
    ''' </summary>
    Private Sub txtDownSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDownSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtDownSize.Text) And txtDownSize.Text.Trim <> "0" Then
                If txtDownSize.Text.Contains(".") Then
                    txtDownSize.Text = CInt(txtDownSize.Text)
                End If

                txtDownSize.Text = CInt(txtDownSize.Text)
                chkDownSide.IsChecked = True
            Else
                txtDownSize.Text = 0
            End If
            _Effect.BottomBorderThickness = txtDownSize.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Pushes the final state and then calls Close, which the Closing handler turns into a Hide.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        CType(Owner, MainWindow).AddEffects(_Effect, True)
        Me.Close()
    End Sub

#Region "Shadow"
    ''' <summary>
    ''' Unlike the border sides, a shadow size of 0 is accepted and whole numbers are not rewritten.
    ''' Only text containing "." is rounded, and anything non-numeric becomes 0.
    ''' </summary>
    Private Sub txtShadowSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtShadowSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtShadowSize.Text) Then
                If txtShadowSize.Text.Contains(".") Then
                    txtShadowSize.Text = CInt(txtShadowSize.Text)
                End If
            Else
                txtShadowSize.Text = 0
            End If
            _Effect.ShadowSize = txtShadowSize.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub
    ''' <summary>
    ''' As with the border color, the alpha channel is dropped and the shadow color is stored as
    ''' opaque.
    ''' </summary>
    Private Sub btnChangeShadowColor_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeShadowColor.Click
        If Me.IsLoaded Then

            Dim shcd As New Forms.ColorDialog
            If shcd.ShowDialog() = Forms.DialogResult.OK Then
                recShadowColor.Fill = New Media.SolidColorBrush(Media.Color.FromRgb(shcd.Color.R, shcd.Color.G, shcd.Color.B))
                _Effect.ShadowColor = Media.Color.FromRgb(shcd.Color.R, shcd.Color.G, shcd.Color.B)
                CType(Owner, MainWindow).AddEffects(_Effect, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Uses the same rules as txtShadowSize_TextChanged: 0 is allowed, text containing "." is
    ''' rounded with CInt, and non-numeric text becomes 0.
    ''' </summary>
    Private Sub txtShadowSpread_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtShadowSpread.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtShadowSpread.Text) Then
                If txtShadowSpread.Text.Contains(".") Then
                    txtShadowSpread.Text = CInt(txtShadowSpread.Text)
                End If
            Else
                txtShadowSpread.Text = 0
            End If
            _Effect.ShadowSpread = txtShadowSpread.Text
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub

    ''' <summary>
    ''' Turns the four side toggles into an angle and stores it in ShadowDirection. The checks run
    ''' in order: all four, then the corner pairs, then single sides. For example, top, left and
    ''' right together match top-and-left first and give 135. Top and bottom alone give 90. Right
    ''' alone gives 360 instead of 0, because 0 means either all sides or no shadow. The result
    ''' depends on EnableShadow.
    ''' </summary>
    Private Function GetDirection() As Integer
        ' Shadow is enabled here by default. It is turned off only in the last branch, when no
        ' toggle is ticked.
        _Effect.EnableShadow = True

        If tglTop.IsChecked AndAlso tglBottom.IsChecked AndAlso tglLeft.IsChecked AndAlso tglRight.IsChecked Then
            _Effect.ShadowDirection = 0
        ElseIf tglTop.IsChecked AndAlso tglLeft.IsChecked Then
            _Effect.ShadowDirection = 135
        ElseIf tglTop.IsChecked AndAlso tglRight.IsChecked Then
            _Effect.ShadowDirection = 45
        ElseIf tglBottom.IsChecked AndAlso tglRight.IsChecked Then
            _Effect.ShadowDirection = 315
        ElseIf tglBottom.IsChecked AndAlso tglLeft.IsChecked Then
            _Effect.ShadowDirection = 225
        ElseIf tglTop.IsChecked Then
            _Effect.ShadowDirection = 90
        ElseIf tglBottom.IsChecked Then
            _Effect.ShadowDirection = 270
        ElseIf tglLeft.IsChecked Then
            _Effect.ShadowDirection = 180
        ElseIf tglRight.IsChecked Then
            _Effect.ShadowDirection = 360
        ElseIf Not tglTop.IsChecked AndAlso Not tglBottom.IsChecked AndAlso Not tglLeft.IsChecked AndAlso Not tglRight.IsChecked Then
            _Effect.ShadowDirection = 0
            _Effect.EnableShadow = False
        End If

        Return _Effect.ShadowDirection
    End Function

    ''' <summary>
    ''' Unless tglAll is on, ticking top unticks bottom, except when bottom, left and right are
    ''' already all on, so that all four can still be reached. Unticking bottom runs
    ''' tglBottom_Unchecked, which also pushes the effect.
    ''' </summary>
    Private Sub tglTop_Checked(sender As Object, e As RoutedEventArgs) Handles tglTop.Checked
        If Me.IsLoaded Then
            If Not tglAll.IsChecked Then
                If Not (tglBottom.IsChecked AndAlso tglLeft.IsChecked AndAlso tglRight.IsChecked) Then
                    tglBottom.IsChecked = False
                End If
            End If
            GetDirection()
            ' Val reads the leading number of the text and gives 0 when there is none, so stale or
            ' bad text still yields a number. Later, LoadEffects overwrites these two values with
            ' the saved ones.
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub

    ''' <summary>
    ''' Works like tglTop_Checked for the left and right pair: ticking left unticks right unless the
    ''' other three are all on.
    ''' </summary>
    Private Sub tglLeft_Checked(sender As Object, e As RoutedEventArgs) Handles tglLeft.Checked
        If Me.IsLoaded Then
            If Not tglAll.IsChecked Then
                If Not (tglBottom.IsChecked AndAlso tglTop.IsChecked AndAlso tglRight.IsChecked) Then
                    tglRight.IsChecked = False
                End If
            End If
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Works like tglTop_Checked for the left and right pair: ticking right unticks left unless the
    ''' other three are all on.
    ''' </summary>
    Private Sub tglRight_Checked(sender As Object, e As RoutedEventArgs) Handles tglRight.Checked
        If Me.IsLoaded Then
            If Not tglAll.IsChecked Then
                If Not (tglBottom.IsChecked AndAlso tglTop.IsChecked AndAlso tglLeft.IsChecked) Then
                    tglLeft.IsChecked = False
                End If
            End If
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Only left and right are tested here. Top is unticked unless both left and right are already
    ''' on.
    ''' </summary>
    Private Sub tglBottom_Checked(sender As Object, e As RoutedEventArgs) Handles tglBottom.Checked
        If Me.IsLoaded Then
            If Not tglAll.IsChecked Then
                If Not (tglRight.IsChecked AndAlso tglLeft.IsChecked) Then
                    tglTop.IsChecked = False
                End If
            End If
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Ticking a side box puts 10 into an empty or 0 size. That side's TextChanged stores the
    ''' thickness, so these box handlers never write _Effect themselves.
    ''' </summary>
    Private Sub chkDownSide_Checked(sender As Object, e As RoutedEventArgs) Handles chkDownSide.Checked
        If Me.IsLoaded Then
            If Not IsNumeric(txtDownSize.Text.Trim) Or txtDownSize.Text.Trim = "0" Then txtDownSize.Text = 10
        End If
    End Sub

    ''' <summary>
    ''' Writing 0 sends the side's TextChanged into its else branch, which stores a thickness of 0.
    ''' </summary>
    Private Sub chkDownSide_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDownSide.Unchecked
        If Me.IsLoaded Then

            txtDownSize.Text = 0
        End If
    End Sub

    Private Sub chkLeftSide_Checked(sender As Object, e As RoutedEventArgs) Handles chkLeftSide.Checked
        If Me.IsLoaded Then
            If Not IsNumeric(txtleftSize.Text.Trim) Or txtleftSize.Text.Trim = "0" Then txtleftSize.Text = 10
        End If
    End Sub

    Private Sub chkLeftSide_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkLeftSide.Unchecked
        If Me.IsLoaded Then

            txtleftSize.Text = 0
        End If
    End Sub

    Private Sub chkRightSide_Checked(sender As Object, e As RoutedEventArgs) Handles chkRightSide.Checked
        If Me.IsLoaded Then
            If Not IsNumeric(txtRightSize.Text.Trim) Or txtRightSize.Text.Trim = "0" Then txtRightSize.Text = 10
        End If
    End Sub


    Private Sub chkRightSide_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRightSide.Unchecked
        If Me.IsLoaded Then

            txtRightSize.Text = 0
        End If
    End Sub

    Private Sub chkTopSide_Checked(sender As Object, e As RoutedEventArgs) Handles chkTopSide.Checked
        If Me.IsLoaded Then
            If Not IsNumeric(txtTopSize.Text.Trim) Or txtTopSize.Text.Trim = "0" Then txtTopSize.Text = 10
        End If
    End Sub

    Private Sub chkTopSide_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkTopSide.Unchecked
        If Me.IsLoaded Then

            txtTopSize.Text = 0
        End If
    End Sub

    ''' <summary>
    ''' Recomputes and pushes the direction. When no side toggle is left, tglAll is also unticked,
    ''' and its Unchecked handler turns the shadow off and pushes once more.
    ''' </summary>
    Private Sub tglBottom_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglBottom.Unchecked
        If Me.IsLoaded Then
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
            If Not tglTop.IsChecked AndAlso Not tglBottom.IsChecked AndAlso Not tglLeft.IsChecked AndAlso Not tglRight.IsChecked Then
                tglAll.IsChecked = False
            End If
        End If
    End Sub

    Private Sub tglLeft_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglLeft.Unchecked
        If Me.IsLoaded Then
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
            If Not tglTop.IsChecked AndAlso Not tglBottom.IsChecked AndAlso Not tglLeft.IsChecked AndAlso Not tglRight.IsChecked Then
                tglAll.IsChecked = False
            End If
        End If
    End Sub

    Private Sub tglRight_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglRight.Unchecked
        If Me.IsLoaded Then
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
            If Not tglTop.IsChecked AndAlso Not tglBottom.IsChecked AndAlso Not tglLeft.IsChecked AndAlso Not tglRight.IsChecked Then
                tglAll.IsChecked = False
            End If
        End If
    End Sub

    Private Sub tglTop_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglTop.Unchecked
        If Me.IsLoaded Then
            GetDirection()
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
            If Not tglTop.IsChecked AndAlso Not tglBottom.IsChecked AndAlso Not tglLeft.IsChecked AndAlso Not tglRight.IsChecked Then
                tglAll.IsChecked = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each side toggle fires its Checked handler while tglAll is already on, so no opposite side
    ''' gets unticked. After the fourth side, GetDirection gives 0 with the shadow enabled.
    ''' </summary>
    Private Sub tglAll_Checked(sender As Object, e As RoutedEventArgs) Handles tglAll.Checked
        If Me.IsLoaded Then
            tglTop.IsChecked = True
            tglBottom.IsChecked = True
            tglLeft.IsChecked = True
            tglRight.IsChecked = True
            _Effect.EnableShadow = True
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtShadowSpread.Text)
            CType(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Each side's Unchecked handler runs GetDirection. After the last one, the direction is 0 and
    ''' EnableShadow is False, and the flag is cleared again here.
    ''' </summary>
    Private Sub tglAll_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglAll.Unchecked
        If Me.IsLoaded Then
            tglTop.IsChecked = False
            tglBottom.IsChecked = False
            tglLeft.IsChecked = False
            tglRight.IsChecked = False
            _Effect.EnableShadow = False
            CType(Owner, MainWindow).AddEffects(_Effect, True)

        End If
    End Sub

#End Region


#Region "Private Procedure"

    ''' <summary>
    ''' Copies _Effect into the controls. Values are read into locals first, because setting each
    ''' control runs its handler, and those handlers overwrite fields of _Effect.
    ''' </summary>
    Private Sub LoadEffects()
        If Me.IsLoaded Then
            ' Saved because the toggle handlers run by SelectShadowDirection store Val of the
            ' shadow text boxes, which still hold the previous effect's text. Writing sz and spr
            ' back at the end restores the values.
            Dim sz As Integer = _Effect.ShadowSize
            Dim spr As Integer = _Effect.ShadowSpread
            ' So are the thicknesses: ticking a side box whose text is empty or 0 puts 10 into it,
            ' and its TextChanged stores that 10. The stored thickness is written back after.
            Dim BottomThickness As Integer = _Effect.BottomBorderThickness
            Dim LeftThickness As Integer = _Effect.LeftBorderThickness
            Dim RightThickness As Integer = _Effect.RightBorderThickness
            Dim TopThickness As Integer = _Effect.TopBorderThickness

            recAllBorderColor.Fill = New Media.SolidColorBrush(_Effect.RightBorderColor)
            chkTopSide.IsChecked = True
            chkDownSide.IsChecked = True
            chkLeftSide.IsChecked = True
            chkRightSide.IsChecked = True
            ' Each write fires that side's TextChanged, which stores the saved thickness back into
            ' _Effect. A saved 0 goes through the else branch and stays 0.
            txtDownSize.Text = BottomThickness
            txtleftSize.Text = LeftThickness
            txtRightSize.Text = RightThickness
            txtTopSize.Text = TopThickness

            ' The all-sides box is ticked only when all four thicknesses match and are not 0, so
            ' copying txtAllSize into the sides leaves them unchanged (ticking it on 0 gives 10).
            If _Effect.BottomBorderThickness = _Effect.LeftBorderThickness And _Effect.BottomBorderThickness = _Effect.RightBorderThickness And _Effect.BottomBorderThickness = _Effect.TopBorderThickness And _Effect.BottomBorderThickness <> 0 Then
                txtAllSize.Text = _Effect.BottomBorderThickness
                chkAllSize.IsChecked = True
            End If

            ' Runs after the border controls are set and before the shadow text boxes are
            ' restored, so the size and spread it overwrites are corrected by the last two lines.
            SelectShadowDirection()

            ' When the box changes state, its handler writes the same flag back and pushes the
            ' effect.
            chkApplyWatermarkOnBorder.IsChecked = _Effect.ApplyWatermarkOnBorder
            recShadowColor.Fill = New Media.SolidColorBrush(_Effect.ShadowColor)
            ' Each write fires the shadow TextChanged handler, which stores the saved size and
            ' spread back into _Effect and pushes it.
            txtShadowSize.Text = sz
            txtShadowSpread.Text = spr
        End If
    End Sub

    ''' <summary>
    ''' Initialized fires before Loaded, so the captions are set once for each window object and
    ''' before the first LoadEffects fills the controls.
    ''' </summary>
    Private Sub EffectsSettings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub EffectsSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadEffects()

    End Sub
    ''' <summary>
    ''' Setting the toggles here fires their handlers, which call GetDirection and rewrite
    ''' ShadowDirection and EnableShadow (unchecking tglAll turns it off). The stored angle and
    ''' EnableShadow are therefore saved first and written back at the end.
    ''' </summary>
    Private Sub SelectShadowDirection()
        Dim k As Integer = _Effect.ShadowDirection
        Dim Enabled As Boolean = _Effect.EnableShadow
        tglAll.IsChecked = False
        ' Toggles left on by the previous effect of this reused window are cleared first.
        tglTop.IsChecked = False
        tglBottom.IsChecked = False
        tglLeft.IsChecked = False
        tglRight.IsChecked = False
        ' The reverse of GetDirection's mapping. Any angle not listed leaves every toggle off, and
        ' k is still written back at the end.
        Select Case k
            Case 0
                If Enabled Then
                    ' Ticking tglAll ticks all four sides, so GetDirection gives 0 with the shadow
                    ' enabled. A disabled 0 leaves every toggle off.
                    tglAll.IsChecked = True
                Else
                    tglAll.IsChecked = False
                End If
            Case 45
                ' Top is ticked and then right. Each Checked handler unticks the opposite side,
                ' which is already off, and GetDirection ends at 45, matching k.
                tglTop.IsChecked = True
                tglRight.IsChecked = True
            Case 90
                tglTop.IsChecked = True
            Case 135
                tglTop.IsChecked = True
                tglLeft.IsChecked = True
            Case 180
                tglLeft.IsChecked = True
            Case 225
                tglLeft.IsChecked = True
                tglBottom.IsChecked = True
            Case 270
                tglBottom.IsChecked = True
            Case 315
                tglBottom.IsChecked = True
                tglRight.IsChecked = True
            Case 360
                tglRight.IsChecked = True
        End Select
        _Effect.ShadowDirection = k
        _Effect.EnableShadow = Enabled
    End Sub
#End Region

#Region "Language"

    ''' <summary>
    ''' Every caption comes from General.Phrases by key. Both color buttons use the same key, so
    ''' they show the same text.
    ''' </summary>
    Private Sub SetLanguage()
        grpBorderSettings.Header = General.Phrases("246")
        grpShadow.Header = General.Phrases("247")
        btnChangeBorderColor.Content = General.Phrases("73")
        chkApplyWatermarkOnBorder.Content = General.Phrases("257")
        chkAllSize.Content = General.Phrases("252")
        chkTopSide.Content = General.Phrases("253")
        chkLeftSide.Content = General.Phrases("254")
        chkDownSide.Content = General.Phrases("255")
        chkRightSide.Content = General.Phrases("256")
        lblColor.Content = General.Phrases("258")
        lblSize.Content = General.Phrases("260")
        lblSpread.Content = General.Phrases("259")
        lblDirection.Content = General.Phrases("261")
        btnOK.Content = General.Phrases("99")
        btnChangeShadowColor.Content = General.Phrases("73")
        Me.Title = General.Phrases("278")

    End Sub

#End Region
End Class
