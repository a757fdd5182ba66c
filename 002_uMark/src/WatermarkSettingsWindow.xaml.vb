#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls

Imports Xceed.Wpf.Toolkit

Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports System.Windows.Markup

#End Region

''' <summary>
''' Interaction logic for WatermarkSettingsWindow.xaml
''' </summary>
Partial Public Class WatermarkSettingsWindow
    Inherits Window
    Implements IComponentConnector

    ''' <summary>
    ''' The constructor is private, so only code inside this class can create the window; the shared
    ''' _Instance field below holds that single instance.
    ''' </summary>
    Private Sub New() 'Singletonize the class
        MyBase.New()

        ' This must run first. It connects the named controls declared below, and they stay
        ' Nothing until it has run.
        Me.InitializeComponent()

        ' Each new window replaces the shared General.AllMetadataItems with an empty list, so any
        ' items collected before the window was created are dropped.
        General.AllMetadataItems = New List(Of RawMetadataItem)
        ' Setting this last means the flag is True only after the controls and the metadata list
        ' are ready. It overwrites the False given where the field is declared, because field
        ' initializers run before this line.
        IsLoaded = True
    End Sub

    Dim _WMark As Watermark
    ''' <summary>
    ''' Unlike the fields below, assigning this property has a side effect: it always reloads the
    ''' controls, even when the same watermark is assigned again.
    ''' </summary>
    Public Property WMark As Watermark
        Set(value As Watermark)
            ' The value is stored before LoadWatermark runs, so anything that reads WMark during
            ' the reload sees the new watermark.
            _WMark = value
            LoadWatermark()
        End Set
        Get
            ' The getter never returns Nothing. If nothing was assigned, or Nothing was assigned,
            ' it creates a text watermark on first read. That watermark is created without calling
            ' LoadWatermark, so the controls are not refreshed for it.
            If _WMark Is Nothing Then _WMark = New Watermark(WatermarkType.Text)
            Return _WMark
        End Get
    End Property
    ''' <summary>
    ''' This is the single shared instance behind the private constructor. It belongs to the class,
    ''' not to any one window.
    ''' </summary>
    Private Shared _Instance As WatermarkSettingsWindow

    ''' <summary>
    ''' These are plain public fields with no checks, so callers can set any value, including zero
    ''' or a negative number.
    ''' </summary>
    Public PreviewImageWidth As Integer
    Public PreviewImageHeight As Integer
    Private ImageWidth, ImageHeight As Double
    Private FontSizeMode As String
    Private Special As String

    Private PrevLabel As Label
    ''' <summary>
    ''' This starts at TopLeft while PrevLabel starts as Nothing, so the two do not describe the
    ''' same position until a label is first stored.
    ''' </summary>
    Private PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft

    Private HeightUpdating As Boolean

    Private WidthUpdating As Boolean
    Private Change As Boolean = True
    ''' <summary>
    ''' This is True once the constructor finishes. Inside this class the name refers to this field,
    ''' not to the loaded state the window inherits. Because it is typed As Object, any value can be
    ''' stored in it.
    ''' </summary>
    Private IsLoaded As Object = False

    ''' <summary>
    ''' The WithEvents fields from here on are assigned while InitializeComponent runs. Handlers
    ''' that use the Handles clause are attached at the moment each field is assigned.
    ''' </summary>
    Friend WithEvents Scroller As System.Windows.Controls.ScrollViewer
    Friend WithEvents gbWatermarkText As System.Windows.Controls.GroupBox
    Friend WithEvents txtWatermark As System.Windows.Controls.TextBox
    Friend WithEvents cmbFont As System.Windows.Controls.ComboBox
    Friend WithEvents btnBold As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnItalic As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnUnderline As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtUnderline As System.Windows.Controls.TextBlock
    Friend WithEvents btnStrikeThrough As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtStrikethrough As System.Windows.Controls.TextBlock
    Friend WithEvents btnAlignLeft As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAlignCenter As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAlignRight As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents recFontColor As System.Windows.Shapes.Rectangle
    Friend WithEvents lblSize As System.Windows.Controls.Label
    Friend WithEvents cmbFontSize As System.Windows.Controls.ComboBox
    Friend WithEvents ProportionalFont As System.Windows.Controls.ComboBoxItem
    Friend WithEvents FixedFont As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cmbProportionalResizeType As System.Windows.Controls.ComboBox
    Friend WithEvents cmbiWidth As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cmbiHeight As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cmbiLongerSide As System.Windows.Controls.ComboBoxItem
    Friend WithEvents txtFontSize As Microsoft.Windows.Controls.IntegerUpDown
    Friend WithEvents lblFontSymbol As System.Windows.Controls.Label
    Friend WithEvents chkAddShadow As System.Windows.Controls.CheckBox
    Friend WithEvents recShadowColor As System.Windows.Shapes.Rectangle
    Friend WithEvents gbWatermarkImage As System.Windows.Controls.GroupBox
    Friend WithEvents Label1 As System.Windows.Controls.Label
    Friend WithEvents txtImage As System.Windows.Controls.TextBox
    Friend WithEvents btnBrowse As System.Windows.Controls.Button
    Friend WithEvents chkGrayscale As System.Windows.Controls.CheckBox
    Friend WithEvents chk_TransparentColor As System.Windows.Controls.CheckBox
    Friend WithEvents recTransparentColor As System.Windows.Shapes.Rectangle
    Friend WithEvents btnChangeTransparentColor As System.Windows.Controls.Button
    Friend WithEvents gbMoreText As System.Windows.Controls.GroupBox
    Friend WithEvents lbMacros As System.Windows.Controls.ListBox
    Friend WithEvents lbiAuto As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiTodayDate As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageNameWOExt As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageNameWExt As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiFolderName As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiFullPath As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiCreateDate As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiModDate As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageWidth As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageHeight As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageDPIX As System.Windows.Controls.ListBoxItem
    Friend WithEvents lbiImageDPIY As System.Windows.Controls.ListBoxItem
    Friend WithEvents btnInsertMacro As System.Windows.Controls.Button
    Friend WithEvents gbFontOptions As System.Windows.Controls.GroupBox
    Friend WithEvents svChars As System.Windows.Controls.ScrollViewer
    Friend WithEvents wpChars As System.Windows.Controls.WrapPanel
    Friend WithEvents btnInsertSpecialChar As System.Windows.Controls.Button
    Friend WithEvents gbResize As System.Windows.Controls.GroupBox
    Friend WithEvents chkResize As System.Windows.Controls.CheckBox
    Friend WithEvents rbResizePercentage As System.Windows.Controls.RadioButton
    Friend WithEvents cmbResizePercentType As System.Windows.Controls.ComboBox
    Friend WithEvents cbiWidth As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cbiHeight As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cbiLongerSize As System.Windows.Controls.ComboBoxItem
    Friend WithEvents txtResizePercentW As System.Windows.Controls.TextBox
    Friend WithEvents label31 As System.Windows.Controls.Label
    Friend WithEvents rbResizeAbsolute As System.Windows.Controls.RadioButton
    Friend WithEvents label61 As System.Windows.Controls.Label
    Friend WithEvents txtResizeAbsoluteW As System.Windows.Controls.TextBox
    Friend WithEvents label71 As System.Windows.Controls.Label
    Friend WithEvents label81 As System.Windows.Controls.Label
    Friend WithEvents txtResizeAbsoluteH As System.Windows.Controls.TextBox
    Friend WithEvents label9 As System.Windows.Controls.Label
    Friend WithEvents chkPreserveAspectRatio As System.Windows.Controls.CheckBox
    Friend WithEvents rbLongest As System.Windows.Controls.RadioButton
    Friend WithEvents txtLongSize As System.Windows.Controls.TextBox
    Friend WithEvents label77 As System.Windows.Controls.Label
    Friend WithEvents gbTextEffects As System.Windows.Controls.GroupBox
    Friend WithEvents pnlTextEffects As System.Windows.Controls.StackPanel
    Friend WithEvents EffectLabel As System.Windows.Controls.Label
    Friend WithEvents cmbEffects As System.Windows.Controls.ComboBox
    Friend WithEvents EffectNone As System.Windows.Controls.ComboBoxItem
    Friend WithEvents EffectOuterGlow As System.Windows.Controls.ComboBoxItem
    Friend WithEvents Effect3D As System.Windows.Controls.ComboBoxItem
    Friend WithEvents EffectEmboss As System.Windows.Controls.ComboBoxItem
    Friend WithEvents OutlineColorLabel As System.Windows.Controls.Label
    Friend WithEvents recOutlineColor As System.Windows.Shapes.Rectangle
    Friend WithEvents OutlineThicknessLabel As System.Windows.Controls.Label
    Friend WithEvents txtOutlineThickness As Microsoft.Windows.Controls.IntegerUpDown
    Friend WithEvents chkTransparent As System.Windows.Controls.CheckBox
    Friend WithEvents cmbShadowDirection As System.Windows.Controls.ComboBox
    Friend WithEvents txtTopLeft As System.Windows.Controls.TextBlock
    Friend WithEvents txtTopRIght As System.Windows.Controls.TextBlock
    Friend WithEvents txtBottomLeft As System.Windows.Controls.TextBlock
    Friend WithEvents txtBottomRight As System.Windows.Controls.TextBlock
    Friend WithEvents gbOptions As System.Windows.Controls.GroupBox
    Friend WithEvents Label6 As System.Windows.Controls.Label
    Friend WithEvents sldTransparency As System.Windows.Controls.Slider
    Friend WithEvents lblTransparency As System.Windows.Controls.Label
    Friend WithEvents Label8 As System.Windows.Controls.Label
    Friend WithEvents nudRotataion As Microsoft.Windows.Controls.IntegerUpDown
    Friend WithEvents cmbPresetRotation As System.Windows.Controls.ComboBox
    Friend WithEvents txtNormal As System.Windows.Controls.TextBlock
    Friend WithEvents txtDBR As System.Windows.Controls.TextBlock
    Friend WithEvents txtVD As System.Windows.Controls.TextBlock
    Friend WithEvents txtDBL As System.Windows.Controls.TextBlock
    Friend WithEvents txtInv As System.Windows.Controls.TextBlock
    Friend WithEvents txtDUL As System.Windows.Controls.TextBlock
    Friend WithEvents txtVU As System.Windows.Controls.TextBlock
    Friend WithEvents txtDUR As System.Windows.Controls.TextBlock
    Friend WithEvents gbTiling As System.Windows.Controls.GroupBox
    Friend WithEvents chkHorizontalTiling As System.Windows.Controls.CheckBox
    Friend WithEvents chkVerticalTiling As System.Windows.Controls.CheckBox
    Friend WithEvents lblHSpacing As System.Windows.Controls.Label
    Friend WithEvents lblVSpacing As System.Windows.Controls.Label
    Friend WithEvents txtHSpacing As System.Windows.Controls.TextBox
    Friend WithEvents txtVSpacing As System.Windows.Controls.TextBox
    Friend WithEvents gbPosition As System.Windows.Controls.GroupBox
    Friend WithEvents rbPresetPosition As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionTL As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionTC As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionTR As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionML As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionMC As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionMR As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionBL As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionBC As System.Windows.Controls.RadioButton
    Friend WithEvents rbPresetPositionBR As System.Windows.Controls.RadioButton
    Friend WithEvents rbCustomPosition As System.Windows.Controls.RadioButton
    Friend WithEvents lblLeft As System.Windows.Controls.Label
    Friend WithEvents lblTop As System.Windows.Controls.Label
    Friend WithEvents txtLeft As System.Windows.Controls.TextBox
    Friend WithEvents txtTop As System.Windows.Controls.TextBox
    Friend WithEvents chkPositionIsRelative As System.Windows.Controls.CheckBox
    Friend WithEvents gbPadding As System.Windows.Controls.GroupBox
    Friend WithEvents lblPaddingLeft As System.Windows.Controls.Label
    Friend WithEvents txtPaddingLeft As System.Windows.Controls.TextBox
    Friend WithEvents lblPaddingRight As System.Windows.Controls.Label
    Friend WithEvents txtPaddingRight As System.Windows.Controls.TextBox
    Friend WithEvents lblPaddingTop As System.Windows.Controls.Label
    Friend WithEvents txtPaddingTop As System.Windows.Controls.TextBox
    Friend WithEvents lblPaddingBottom As System.Windows.Controls.Label
    Friend WithEvents txtPaddingBottom As System.Windows.Controls.TextBox
    Friend WithEvents btnOK As System.Windows.Controls.Button
End Class
