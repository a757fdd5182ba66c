Imports System.Windows
Imports System.Windows.Shell
Imports System.Windows.Media
Imports Gma.QrCodeNet.Encoding
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Drawing.Imaging
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Web
Imports System.Xml.XPath
Imports PhotoEngine
Imports System.Security
Imports Ionic.Zip
Imports System.Windows.Automation



Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Xps.Packaging

Imports FilterEffects
Imports System.Drawing.Text
Imports AForge.Imaging.Filters
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.Windows.Media.Animation
Imports AForge
Imports System.Drawing.Imaging.BitmapData
Imports SysPoint = System.Drawing.Point
Imports System.Web.Services

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Properties"
#Region "System Defined"
#End Region
#End Region

End Class
