' Holds per-side border colors and thicknesses plus shadow color, direction, spread and size as
' plain public fields with defaults; nothing in this class reads or applies them.
Imports System.Windows.Media

Public Class PhotoEffects

#Region "Properties"
    Public TopBorderColor As Color = Colors.Black
    Public LeftBorderColor As Color = Colors.Black
    Public RightBorderColor As Color = Colors.Black
    Public BottomBorderColor As Color = Colors.Black
    ''' <summary>
    ''' Every side starts at zero thickness and black, so a new instance describes no border width
    ''' until a caller sets one.
    ''' </summary>
    Public TopBorderThickness As Integer = 0
    Public LeftBorderThickness As Integer = 0
    Public RightBorderThickness As Integer = 0
    Public BottomBorderThickness As Integer = 0
    Public ApplyWatermarkOnBorder As Boolean = False
    Public SameBorder As Boolean = True
    Public ShadowColor As Color = Colors.Black
    Public ShadowDirection As Integer = 0
    Public ShadowSpread As Integer = 0
    ''' <summary>
    ''' EnableShadow defaults to True while size and spread default to zero.
    ''' </summary>
    Public ShadowSize As Integer = 0
    Public EnableShadow As Boolean = True
#End Region
End Class
