Imports System.Windows

Public Class CopyrightMetadata

    ''' <summary>
    ''' Nothing here means no prior metadata; Button_Click creates a fresh object in that case, so
    ''' after saving it is never Nothing.
    ''' </summary>
    Public CopyRightData As CopyRight

    ''' <summary>
    ''' Each text field overwrites its stored value, even when the box is blank, so clearing a box
    ''' clears that value.
    ''' </summary>
    Private Sub Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If CopyRightData Is Nothing Then
            CopyRightData = New CopyRight
        End If
        CopyRightData.CopyrightText = txtCopyright.Text.Trim
        ' Unlike the text boxes, the status is changed only when an item is selected; with no
        ' selection the previous status stays.
        If cmbCopyrightStatus.SelectedValue IsNot Nothing Then
            CopyRightData.CopyrightTextStatus = cmbCopyrightStatus.SelectedValue.ToString.Trim
        End If
        CopyRightData.CopyrightURL = txtCopyRightURL.Text.Trim
        CopyRightData.RightsUsageTerms = txtUsageTerms.Text.Trim

        CopyRightData.Creator = txtCreator.Text.Trim
        CopyRightData.CreatorAddress = txtCreatorAddress.Text.Trim
        CopyRightData.CreatorCity = txtCreatorCity.Text.Trim
        CopyRightData.CreatorCountry = txtCreatorCountry.Text.Trim
        CopyRightData.CreatorEmail = txtCreatorEmail.Text.Trim
        CopyRightData.CreatorJobTitle = txtCreatorJobTitle.Text.Trim
        CopyRightData.CreatorPhone = txtCreatorPhone.Text.Trim
        CopyRightData.CreatorPostalCode = txtCreatorPostalCode.Text.Trim
        CopyRightData.CreatorState = txtCreatorState.Text.Trim
        CopyRightData.CreatorWebsite = txtCreatorWebsite.Text.Trim

        ' Saving marks the data enabled whether or not any field was filled in.
        CopyRightData.Enabled = True

        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Aligns the window's right edge 5 pixels from the primary screen's right edge, e.g. a
        ' 1920-wide screen and a 400-wide window give Left = 1515.
        Me.Left = SystemParameters.PrimaryScreenWidth - Me.Width - 5
        If CopyRightData IsNot Nothing Then
            ' Null or empty values are skipped so the controls keep their default content rather
            ' than being set to blank.
            If Not String.IsNullOrEmpty(CopyRightData.CopyrightText) Then
                txtCopyright.Text = CopyRightData.CopyrightText
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CopyrightTextStatus) Then
                ' Selection happens by value, so the stored status must equal a combo item's value
                ' for anything to appear selected.
                cmbCopyrightStatus.SelectedValue = CopyRightData.CopyrightTextStatus
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CopyrightURL) Then
                txtCopyRightURL.Text = CopyRightData.CopyrightURL
            End If
            If Not String.IsNullOrEmpty(CopyRightData.Creator) Then
                txtCreator.Text = CopyRightData.Creator
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorAddress) Then
                txtCreatorAddress.Text = CopyRightData.CreatorAddress
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorCity) Then
                txtCreatorCity.Text = CopyRightData.CreatorCity
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorCountry) Then
                txtCreatorCountry.Text = CopyRightData.CreatorCountry
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorEmail) Then
                txtCreatorEmail.Text = CopyRightData.CreatorEmail
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorJobTitle) Then
                txtCreatorJobTitle.Text = CopyRightData.CreatorJobTitle
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorPhone) Then
                txtCreatorPhone.Text = CopyRightData.CreatorPhone
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorPostalCode) Then
                txtCreatorPostalCode.Text = CopyRightData.CreatorPostalCode
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorState) Then
                txtCreatorState.Text = CopyRightData.CreatorState
            End If
            If Not String.IsNullOrEmpty(CopyRightData.CreatorWebsite) Then
                txtCreatorWebsite.Text = CopyRightData.CreatorWebsite
            End If
            If Not String.IsNullOrEmpty(CopyRightData.RightsUsageTerms) Then
                txtUsageTerms.Text = CopyRightData.RightsUsageTerms
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initialized runs before Loaded, so labels are translated before stored values are filled in.
    ''' </summary>
    Private Sub Window_Initialized(sender As System.Object, e As System.EventArgs)
        SetLanguage()
    End Sub

#Region "Translations"

    ''' <summary>
    ''' Each label takes its text from General.Phrases by key; the title and lblCopyRight share key
    ''' 337.
    ''' </summary>
    Private Sub SetLanguage()
        Me.Title = General.Phrases("337")
        lblCopyRight.Content = General.Phrases("337")
        lblCopyrightStatus.Content = General.Phrases("338")
        lblRightsUsageTerms.Content = General.Phrases("339")
        lblCopyrightURL.Content = General.Phrases("340")
        lblCreator.Content = General.Phrases("341")
        lblCreatorAddress.Content = General.Phrases("342")
        lblCreatorCity.Content = General.Phrases("343")
        lblCreatorState.Content = General.Phrases("344")
        lblCreatorPostalCode.Content = General.Phrases("345")
        lblCreatorCountry.Content = General.Phrases("346")
        lblCreatorPhone.Content = General.Phrases("347")
        lblCreatorEmail.Content = General.Phrases("348")
        lblCreatorWebsite.Content = General.Phrases("349")
        lblCreatorJobTitle.Content = General.Phrases("350")
        cmbCopyrighted.Content = General.Phrases("351")
        cmbUnknown.Content = General.Phrases("352")
        cmbPublic.Content = General.Phrases("353")
    End Sub

#End Region

End Class
