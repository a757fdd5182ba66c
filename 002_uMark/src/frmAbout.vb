''' <summary>
''' The About box that frmMain's About button opens: the product name and version, and a button
''' that closes it.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        Me.lblProduct = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblProduct.Location = New System.Drawing.Point(16, 16)
        Me.lblProduct.Size = New System.Drawing.Size(256, 23)
        Me.lblProduct.Text = "uMark Lite " & MarketVersion
        ' The label's version comes from MarketVersion, read once when the form is built, so it
        ' does not follow any later change to that value.
        Me.btnOK.Location = New System.Drawing.Point(106, 56)
        Me.btnOK.Text = "OK"
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.btnOK)
        ' With one button as both accept and cancel button, Enter and Esc both press OK and so
        ' reach btnOK_Click.
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(288, 96)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
