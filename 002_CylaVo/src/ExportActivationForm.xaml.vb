' Shows a modal dialog that writes the pending license request XML, held in g_cLicenseData, into a
' folder the user chooses. DisplayExport sets the owner and blocks in ShowDialog. Browse_Click
' fills txtPath from a folder picker, and Export_Click checks that path, writes the file and
' closes the dialog by setting DialogResult. Each routine that calls MELRADEX_RoutinePush calls
' MELRADEX_RoutinePop in Finally with the value the push returned, so the pairing holds even when
' an exception is caught.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.IO
Imports MELRADEXCommonLib4.MELRADEXCommon
Imports MELRADEXFileIOShared.MELRADEXFileIOShared
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports SPIWPFLib
Imports SPIWPFLib.WPFWrappers
Imports SPIWPFLib.SPIWPFThemes
Public Class ExportActivationForm
    Const ModuleName = "ExportActivationForm"

    ''' <summary>
    ''' Owner must be set before ShowDialog so the dialog stays tied to the parent window. The call
    ''' returns only after Cancel or Export sets DialogResult, or the window is closed.
    ''' </summary>
    Public Sub DisplayExport(ParentForm As Window)
        ' If the push throws, stk keeps this starting value, and that value is what the pop in
        ' Finally receives.
        Dim stk As Integer = -2
        Try

            stk = cMELRADEX.MELRADEX_RoutinePush("ExportActivationForm.DisplayExport", stk)

            Owner = ParentForm
            ShowDialog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(stk)
        End Try
    End Sub

    ' command buttons
    Private Sub Cancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Setting DialogResult on a window shown with ShowDialog also closes it.
        DialogResult = False
    End Sub

    Private Sub Export_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim stk As Integer = -2
        Try

            stk = cMELRADEX.MELRADEX_RoutinePush("ExportActivationForm.cmdExport_Click", stk)
            ' The busy indicator is cleared in Finally, so the early Exit Sub paths below reset it
            ' as well.
            BusyIndicator.IsBusy = True

            txtPath.Text = Trim$(txtPath.Text)
            If Len(txtPath.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4156), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.Focus()
                Exit Sub
            End If

            ' The normalised folder is written back to the text box and then joined directly to
            ' the file name in the write below, so it has to end in a separator.
            txtPath.Text = cMELRADEX.MELRADEX_BackslashAtEnd(txtPath.Text, "\")
            If Not Directory.Exists(txtPath.Text) Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4157), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.Focus()
                Exit Sub
            End If

            ' WriteAllText creates or overwrites the request file as UTF-8. An IO failure goes to
            ' the Catch, which reports it and closes the dialog with False.
            File.WriteAllText(txtPath.Text & "MELRADEXStatusWebActivationRequest.lic", g_cLicenseData.cMELRADEXLicense.TempLicenseXML)
            g_WPFThemes.DisplayAlert("Your license request file has been successfully exported. Please e-mail the MELRADEXStatusWebActivationRequest.lic file to support@vendor.example. A new license file will be returned to you. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            DialogResult = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
            DialogResult = False
        Finally
            BusyIndicator.IsBusy = False
            cMELRADEX.MELRADEX_RoutinePop(stk)
        End Try
    End Sub

    Private Sub Browse_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' The WinForms folder picker starts at the trimmed path already typed and replaces it
            ' only when the user confirms with OK.
            Dim dlgBrowse As New System.Windows.Forms.FolderBrowserDialog
            With dlgBrowse
                .Description = MELRADEX_Msg(4155)

                txtPath.Text = Trim$(txtPath.Text)
                .SelectedPath() = txtPath.Text
                .ShowNewFolderButton = True

                If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' return to field
                    txtPath.Text = .SelectedPath()
                End If

            End With
            dlgBrowse.Dispose()
            dlgBrowse = Nothing
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub ExportActivationForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
    End Sub

    Private Sub ExportActivationForm_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
