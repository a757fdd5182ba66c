' Lets the user pick one of twelve image filters by clicking its tile. The choice is stored in
' Main.SelectedFilter, and the owning MainWindow is asked to apply it. SelectEffect keeps exactly
' one tile highlighted by remembering the previous one. The hover handlers tint tiles for a moment
' and restore white only on tiles that are not the current selection. Closing hides the window
' instead of destroying it, so the shared instance can be shown again.
Imports System.Windows.Media.Effects
Imports System.Windows.Interop

Public Class FilterWindow

    ''' <summary>
    ''' Created on first access and returned on every later call. It stays valid because the Closing
    ''' handler cancels the close and hides the window.
    ''' </summary>
    Private Shared _Instance As FilterWindow
    Public Shared ReadOnly Property Instance() As FilterWindow
        Get
            If _Instance Is Nothing Then
                _Instance = New FilterWindow
            End If

            Return _Instance
        End Get
    End Property

    Private _Filter As Filter
    ''' <summary>
    ''' The tile currently drawn as selected. It is Nothing until the first selection.
    ''' </summary>
    Private PrevBorder As Border

    Private Sub brdEffect_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles brdEffectBubblegum.MouseLeftButtonDown, brdEffectDelhi.MouseLeftButtonDown, brdEffectEarth.MouseLeftButtonDown, brdEffectEvening.MouseLeftButtonDown, brdEffectHaze.MouseLeftButtonDown, brdEffectKeyhole.MouseLeftButtonDown, brdEffectLumina.MouseLeftButtonDown, brdEffectMatrix.MouseLeftButtonDown, brdEffectOldTV.MouseLeftButtonDown, brdEffectParis.MouseLeftButtonDown, brdEffectRome.MouseLeftButtonDown, brdEffectVintage.MouseLeftButtonDown
        Dim b As Border = CType(sender, Border)
        ' Each tile's Tag must hold a number that converts to an Integer matching a Filter value,
        ' or the conversion fails.
        Main.SelectedFilter = CType(CInt(b.Tag), Filter)
        SelectEffect(b)
        ' Owner must be a MainWindow, or this cast throws.
        CType(Owner, MainWindow).addFilter(True)
    End Sub

    Private Sub SelectEffect(Control As Border)
        ' On the first selection there is no earlier tile to reset to white.
        If Not PrevBorder Is Nothing Then
            PrevBorder.Background = Brushes.White
            PrevBorder.BorderBrush = Brushes.White
        End If
        Control.Background = Brushes.Blue
        Control.BorderBrush = Brushes.Blue
        PrevBorder = Control
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub brdEffect_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles brdEffectBubblegum.MouseEnter, brdEffectDelhi.MouseEnter, brdEffectEarth.MouseEnter, brdEffectEvening.MouseEnter, brdEffectHaze.MouseEnter, brdEffectKeyhole.MouseEnter, brdEffectLumina.MouseEnter, brdEffectMatrix.MouseEnter, brdEffectOldTV.MouseEnter, brdEffectParis.MouseEnter, brdEffectRome.MouseEnter, brdEffectVintage.MouseEnter
        Dim b As Border = CType(sender, Border)
        b.Background = Brushes.Blue
        b.BorderBrush = Brushes.Blue
    End Sub

    Private Sub brdEffect_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles brdEffectBubblegum.MouseLeave, brdEffectDelhi.MouseLeave, brdEffectEarth.MouseLeave, brdEffectEvening.MouseLeave, brdEffectHaze.MouseLeave, brdEffectKeyhole.MouseLeave, brdEffectLumina.MouseLeave, brdEffectMatrix.MouseLeave, brdEffectOldTV.MouseLeave, brdEffectParis.MouseLeave, brdEffectRome.MouseLeave, brdEffectVintage.MouseLeave
        Dim b As Border = CType(sender, Border)
        ' This keeps the selected tile blue after the pointer leaves it, while other tiles go back
        ' to white.
        If b.Tag <> Main.SelectedFilter Then
            b.Background = Brushes.White
            b.BorderBrush = Brushes.White
        End If
    End Sub

    Private Sub FilterWindow_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub FilterWindow_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancelling stops the window from being destroyed. Hiding it means Instance keeps handing
        ' out a window that can be shown again.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub FilterWindow_Initialized(sender As System.Object, e As System.EventArgs) Handles Me.Initialized
        ' Only non-English languages replace the title and button text from the phrase table.
        ' English keeps the text defined in the window's markup.
        If General.Lang <> "en" Then
            Me.Title = General.Phrases("298")
            btnClose.Content = General.Phrases("297")
        End If
    End Sub

    Private Sub FilterWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' This restores the highlight for a filter chosen earlier. If SelectedFilter matches none
        ' of the twelve cases, no tile is highlighted.
        Select Case Main.SelectedFilter
            Case Filter.Bubblegum : SelectEffect(brdEffectBubblegum)
            Case Filter.Delhi : SelectEffect(brdEffectDelhi)
            Case Filter.Earth : SelectEffect(brdEffectEarth)
            Case Filter.Evening : SelectEffect(brdEffectEvening)
            Case Filter.Haze : SelectEffect(brdEffectHaze)
            Case Filter.KeyHole : SelectEffect(brdEffectKeyhole)
            Case Filter.Lumina : SelectEffect(brdEffectLumina)
            Case Filter.Matrix : SelectEffect(brdEffectMatrix)
            Case Filter.OldTV : SelectEffect(brdEffectOldTV)
            Case Filter.Paris : SelectEffect(brdEffectParis)
            Case Filter.Rome : SelectEffect(brdEffectRome)
            Case Filter.Vintage : SelectEffect(brdEffectVintage)
        End Select
    End Sub

End Class
