Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Partial Public Class WatermarkSettingsWindow
    Inherits System.Windows.Window

End Class
