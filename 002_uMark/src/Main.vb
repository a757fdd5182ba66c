Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Program-wide state and helpers: registry, folders, error log, licence and activation, the
''' Explorer menu entry. No field holds a WPF type, so Windows Forms code and tests load it without
''' WPF; only some methods use WPF.
''' </summary>
Partial Module Main

    ''' <summary>
    ''' "Free" unless a licence key that the licence service accepts is stored (CheckLicense).
    ''' </summary>
    Public Mode As String = "Free"
    Public IsRegistered As Boolean
    Public IsActivated As Boolean
    ''' <summary>
    ''' True on the first start only (SetFirstRunRegistry).
    ''' </summary>
    Public FirstRun As Boolean
    ''' <summary>
    ''' Set once the Free-mode image limit message has been shown for images passed from Explorer
    ''' (ExplorerImageAmountMsg) or added in the window (ImageAmountMsg).
    ''' </summary>
    Public ExplorerImageAmountMsg As Boolean
    Public ImageAmountMsg As Boolean
    Public SelectedFilter As Filter = Filter.None
    ''' <summary>
    ''' Base address of the maker's services (activation, licence key, latest version, error reports,
    ''' language packs), from the
    ''' appSettings key "ServiceAddress" of the program's .config, e.g. "http://127.0.0.1:8321/".
    ''' </summary>
    Public ServiceAddress As String = Configuration.ConfigurationManager.AppSettings("ServiceAddress")

    Private Const ExplorerMenuKey As String = "Software\Classes\SystemFileAssociations\image\shell\uMark"

#Region "Registry"

    ''' <summary>
    ''' Reads a value under the given key as a string. CreateSubKey opens the subkey, or creates it if
    ''' it is missing. A missing value comes back as Nothing and any exception as an empty string, so
    ''' callers test with String.IsNullOrEmpty.
    ''' </summary>
    Public Function GetRegValue(ByVal HKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String) As String
        Dim Value As String
        Try
            Using Key As RegistryKey = HKey.CreateSubKey(SubKey)
                Value = CType(Key.GetValue(ValueName), String)
            End Using
        Catch ex As Exception
            Value = ""
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Stores the value as text. An enum is stored as its number, so CInt reads every number and
    ''' enum back, and CDbl every Double.
    ''' </summary>
    Public Sub SetRegValue(ByVal HKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByVal Value As Object)
        If TypeOf Value Is [Enum] Then Value = Convert.ToInt32(Value)
        Using Key As RegistryKey = HKey.CreateSubKey(SubKey)
            Key.SetValue(ValueName, CStr(Value))
        End Using
    End Sub

    Public Sub DeleteRegValue(ByVal HKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String)
        Using Key As RegistryKey = HKey.CreateSubKey(SubKey)
            Key.DeleteValue(ValueName, False)
        End Using
    End Sub

#End Region

#Region "Folders"

    ''' <summary>
    ''' The per-user folder of the program's files (OutputSettings.xml, the error log), ending with a
    ''' path separator. Each read creates it if it is missing.
    ''' </summary>
    Public ReadOnly Property AppdataFolder As String
        Get
            Dim DIR As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "uMark") & Path.DirectorySeparatorChar
            If Not Directory.Exists(DIR) Then Directory.CreateDirectory(DIR)
            Return DIR
        End Get
    End Property

    ''' <summary>
    ''' The folder of the saved settings (*.ucs) under AppdataFolder, ending with a path separator.
    ''' </summary>
    Public ReadOnly Property SettingsDir As String
        Get
            Dim DIR As String = AppdataFolder & "Settings" & Path.DirectorySeparatorChar
            If Not Directory.Exists(DIR) Then Directory.CreateDirectory(DIR)
            Return DIR
        End Get
    End Property

    ''' <summary>
    ''' Older versions kept OutputSettings.xml and the Settings folder beside the program. Whatever is
    ''' still there moves into AppdataFolder and SettingsDir, unless a file of that name is there
    ''' already. A file that can't be moved stays and is tried again at the next start.
    ''' </summary>
    Public Sub MoveSettings()
        Dim OldDir As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            If Directory.Exists(Path.Combine(OldDir, "Settings")) Then
                For Each OldFile As String In Directory.GetFiles(Path.Combine(OldDir, "Settings"), "*.ucs")
                    If Not File.Exists(SettingsDir & Path.GetFileName(OldFile)) Then File.Move(OldFile, SettingsDir & Path.GetFileName(OldFile))
                Next
            End If
            If File.Exists(Path.Combine(OldDir, "OutputSettings.xml")) AndAlso Not File.Exists(AppdataFolder & "OutputSettings.xml") Then
                File.Move(Path.Combine(OldDir, "OutputSettings.xml"), AppdataFolder & "OutputSettings.xml")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the saved settings of the older Pro program (its InstallPath\Settings\*.ucs) into
    ''' SettingsDir, replacing files of the same name. Without that program or folder it imports nothing.
    ''' </summary>
    Public Sub ImportOldSettings()
        Dim OldSettingsDir As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath") & "\Settings"
        If OldSettingsDir = "\Settings" OrElse Not Directory.Exists(OldSettingsDir) Then Return
        For Each OldFile As String In Directory.GetFiles(OldSettingsDir, "*.ucs")
            File.Copy(OldFile, SettingsDir & Path.GetFileName(OldFile), True)
        Next
    End Sub

#End Region

#Region "Errors and messages"

    ''' <summary>
    ''' Appends the exception to ErrorLog.txt in AppdataFolder and, when a WPF application runs on the
    ''' calling thread, shows it in ErrorWindow. Never throws.
    ''' </summary>
    Public Sub LogError(ByVal ex As Exception)
        Try
            File.AppendAllText(AppdataFolder & "ErrorLog.txt", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString & Environment.NewLine)
        Catch logEx As Exception

        End Try
        ' Kept in its own method, so that without WPF (Mono) only that call fails.
        Try
            ShowErrorWindow(ex.ToString)
        Catch showEx As Exception

        End Try
    End Sub

    Private Sub ShowErrorWindow(ByVal ErrorText As String)
        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher.CheckAccess Then
            Dim ErrWindow As New ErrorWindow
            ErrWindow.txtErrorMessage.Text = ErrorText
            ErrWindow.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Tells that a feature or amount is for Pro only: ProFeature with the message in its warning.
    ''' </summary>
    Public Sub ProFeatureLimitation(ByVal Message As String)
        Dim ProWindow As New ProFeature
        ProWindow.lblWarning.Text = Message
        ProWindow.ShowDialog()
    End Sub

#End Region

#Region "Licence and activation"

    ''' <summary>
    ''' Sets Mode, IsRegistered and IsActivated from the licence key that the Key window stored in the
    ''' registry value LicenseKey: "Pro" and registered (and so activated) only when the licence
    ''' service accepts that key, "Free" otherwise.
    ''' </summary>
    Public Sub CheckLicense()
        Dim StoredKey As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LicenseKey")
        IsRegistered = Not String.IsNullOrEmpty(StoredKey) AndAlso CheckLicenseKey(StoredKey)
        If IsRegistered Then
            Mode = "Pro"
            IsActivated = True
        Else
            Mode = "Free"
        End If
    End Sub

    ''' <summary>
    ''' Asks the licence service whether the key is valid (POST checkkey, key=...). True only when it
    ''' answers "valid"; a refusal, an error or no answer gives False.
    ''' </summary>
    Public Function CheckLicenseKey(ByVal LicenseKey As String) As Boolean
        Try
            Return PostToService("checkkey", "key", LicenseKey) = "valid"
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the address to the activation service (POST activate, email=...). Returns "0" when the
    ''' service can't be reached, else its answer. A 19-character answer is the activation code: it is
    ''' stored in the registry value Activated, which Splash reads, and IsActivated becomes True.
    ''' </summary>
    Public Function ActivateuMark(ByVal Email As String) As String
        Dim Answer As String
        Try
            Answer = PostToService("activate", "email", Email)
        Catch ex As Exception
            Return "0"
        End Try
        If Answer.Length = 19 Then
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Activated", Answer)
            IsActivated = True
        End If
        Return Answer
    End Function

    Private Function PostToService(ByVal Service As String, ByVal FieldName As String, ByVal FieldValue As String) As String
        Using ws As New Net.WebClient()
            Dim Fields As New Specialized.NameValueCollection()
            Fields.Add(FieldName, FieldValue)
            Return New System.Text.UTF8Encoding().GetString(ws.UploadValues(ServiceAddress & Service, "POST", Fields)).Trim
        End Using
    End Function

    ''' <summary>
    ''' FirstRun is True only on the first start, when the registry value FirstRun is still empty;
    ''' the value is set here.
    ''' </summary>
    Public Sub SetFirstRunRegistry()
        FirstRun = String.IsNullOrEmpty(GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "FirstRun"))
        If FirstRun Then SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "FirstRun", "0")
    End Sub

    Public Function IsEmail(ByVal Email As String) As Boolean
        Return Regex.IsMatch(Email, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

#End Region

#Region "Explorer and images"

    ''' <summary>
    ''' Adds "Watermark with uMark" to the Explorer context menu of image files (for the current user),
    ''' opening uMark.exe with the file, and sets the value Add that MainWindow reads back.
    ''' </summary>
    Public Sub AddToExplorer()
        Using MenuKey As RegistryKey = Registry.CurrentUser.CreateSubKey(ExplorerMenuKey)
            MenuKey.SetValue("", "Watermark with uMark")
            ' Player passes any number of selected files, one launch each; the single instance collects them.
            MenuKey.SetValue("MultiSelectModel", "Player")
            Using CommandKey As RegistryKey = MenuKey.CreateSubKey("command")
                CommandKey.SetValue("", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "uMark.exe") & """ ""%1""")
            End Using
        End Using
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Add", "1")
    End Sub

    Public Sub RemoveFromExplorer()
        Registry.CurrentUser.DeleteSubKeyTree(ExplorerMenuKey, False)
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Add", "0")
    End Sub

    ''' <summary>
    ''' A frozen WPF copy of the bitmap, transparency kept (through PNG).
    ''' </summary>
    Public Function GetBitmapSource(ByVal Bmp As System.Drawing.Bitmap) As BitmapSource
        Using ms As New MemoryStream
            Bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            Dim Source As New BitmapImage
            Source.BeginInit()
            Source.CacheOption = BitmapCacheOption.OnLoad
            Source.StreamSource = ms
            Source.EndInit()
            Source.Freeze()
            Return Source
        End Using
    End Function

#End Region

End Module
