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

    ''' <summary>
    ''' The constructor is private, so only code inside this class can create the window; the shared
    ''' _Instance field below holds that single instance.
    ''' </summary>
    Private Sub New() 'Singletonize the class
        MyBase.New()

        ' This must run first. It connects the named controls of the XAML, and they stay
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

End Class
