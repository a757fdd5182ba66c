Imports System.Windows.Controls

Partial Public Class WatermarkSettingsWindow
    Inherits System.Windows.Window

End Class
