Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    'Mouse Events
    Dim DragInProgress As Boolean
    ''' <summary>
    ''' Set when the pressed label has moved, so that a plain click leaves its watermark as it was.
    ''' </summary>
    Dim DragMoved As Boolean
    Dim DoubleClickinProgress As Boolean
    Dim DragLabel As Label
    Dim OriginalLabelMousePos As System.Windows.Point

    Dim WMarkCount, ShapeCount As Integer
    Public ImageActualWidth As Integer
    Public ImageActualHeight As Integer
    Public CurrentImage As Integer

    Dim FitScreenMode As Boolean
    ''' <summary>
    ''' The list is created with the window and starts empty.
    ''' </summary>
    Public LoadedSettings As New List(Of String)

    Dim MoveFlag As Boolean
    Dim PhotoEffect As New PhotoEffects()
    Dim CopyrightData As CopyRight = Nothing
    Dim WaterMarkInProgress As Boolean 'Identifies whether WaterMarking Process is in Progress
    Private OutputFormat As New OutputOptions 'Instance that contains Output Format
    Private FailedImages As Integer
    Private SuccessiveFailed As Integer

    'Settings
    Private PreviousWatermark As Watermark
    Private SaveError As String

    'Image Player Task
    Private PlayPauseMode As String = "P"
    ''' <summary>
    ''' It is typed As Object, so comparisons with it use late binding on the boxed Boolean.
    ''' </summary>
    Private LoadingComplete As Object = False
    Private SaveLastWatermark As Boolean = False
    'Default Preview Canvas Width & Height when the Program Loads

    Dim originalWidth As Double
    Dim originalHeight As Double
    Dim LabelHeight As Double = 0
    Dim LabelWidth As Double = 0
    Dim OutputImages As String = ""
    Dim Rotation As Integer

    'List of Input Images which are to processed and saved
    Public InputImageList As New List(Of InputImage)

    Dim doc As PdfSharp.Pdf.PdfDocument
    Dim PDFFileStream As System.IO.FileStream
    Dim FilterListItem As ListViewItem
    ''' <summary>
    ''' Its Handles clauses take effect only once an instance is assigned to this field, which
    ''' this constructor never does.
    ''' </summary>
    Friend WithEvents BGWorker_SaveImages As BackgroundWorker
    ''' <summary>
    ''' It starts non-signaled, so any thread waiting on it blocks until Set is called. As a
    ''' ManualResetEvent, it stays signaled for every waiter until Reset is called.
    ''' </summary>
    Public resetevent As New ManualResetEvent(False) '' for resume and pause purpose
    ''' <summary>
    ''' This nullable Boolean can hold True, False or Nothing, and it starts as True.
    ''' </summary>
    Dim ResetWorker As Boolean? = True
    Dim _Process_Started As Boolean = False
    Dim Blank_Image As System.Drawing.Image

    ''' <summary>
    ''' InitializeComponent loads the XAML and assigns the WithEvents control fields. The fields
    ''' are Nothing until it runs, and their Handles clauses attach only at that point.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The setter discards any assigned value, so the path always comes from Main.SettingsDir.
    ''' </summary>
    Public Property SettingsDir As String
        Get
            ' A read of this property creates both the parent folder and Settings if they are
            ' missing.
            Return Main.SettingsDir
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' The setter discards any assigned value, so the path always comes from Main.AppdataFolder.
    ''' </summary>
    Public Property AppDataDir As String
        Get
            ' This is the per-user roaming application data folder. The trailing separator
            ' lets callers append a file name directly, and each read recreates the folder if it
            ' was deleted while the app was running.
            Return Main.AppdataFolder
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Ends the whole application, not only this window, after the temp files are removed.
    ''' Shutdown ends the process even when other windows are still open, so the cleanup has to
    ''' come first.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim IMG_FROM_DIR As String = Environment.GetEnvironmentVariable("temp") & "\uMark\"

        If Directory.Exists(IMG_FROM_DIR) Then

            Dim DirInfo As DirectoryInfo = New DirectoryInfo(IMG_FROM_DIR)
            Dim Files() As FileInfo = DirInfo.GetFiles()

            For Each _F As FileInfo In Files
                _F.Delete()
            Next
        End If

        Application.Current.Shutdown()
    End Sub

End Class
