Imports System.Drawing.Drawing2D
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing


Partial Public Class WatermarkSettingsWindow
    Inherits System.Windows.Window

#Region "Watermark Editor Dialog"

#End Region


End Class
