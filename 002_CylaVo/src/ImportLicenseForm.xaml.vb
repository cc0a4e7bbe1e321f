' Shows a modal dialog where the user picks a license file, checks that it loads and covers the
' running product, and installs it into the product's shared data folder. DisplayLicenseImport
' blocks in ShowDialog and then hands m_LicMsgs back to the caller. ImportLicenseFile clears that
' field and fills it with any rejection text. ImportLicense_Click checks the path and then calls
' ImportLicenseFile, which reads and checks the XML, renames an already installed license to a
' backup and writes the new one.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.IO
Imports MELRADEXCommonLib4.MELRADEXCommon
Imports MELRADEXFileIOShared.MELRADEXFileIOShared
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports SPIWPFLib
Imports SPIWPFLib.WPFWrappers
Imports SPIWPFLib.SPIWPFThemes
Public Class ImportLicenseForm
    Const ModuleName = "ImportLicenseForm"

    ''' <summary>
    ''' Holds the rejection text from the last ImportLicenseFile run. It is reset to empty at the
    ''' start of that run, so a file rejected for not starting with &lt;? leaves it empty.
    ''' </summary>
    Private m_LicMsgs As String

    ''' <summary>
    ''' LicMsgs is copied out only after the dialog closes. It reflects the last import attempt made
    ''' while the dialog was open, or Nothing if no attempt got that far.
    ''' </summary>
    Public Sub DisplayLicenseImport(ByRef LicMsgs As String)
        ShowDialog()
        LicMsgs = m_LicMsgs
    End Sub

    ' command buttons
    Private Sub Cancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub Browse_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim OFD As New Microsoft.Win32.OpenFileDialog
            OFD.Title = MELRADEX_Msg(4161)

            txtPath.Text = Trim$(txtPath.Text)
            If Len(txtPath.Text) > 0 Then
                ' Reopening the picker starts in the folder, and on the file, of the path already
                ' typed.
                OFD.InitialDirectory = cMELRADEX.MELRADEX_GetDirFromPath(txtPath.Text, True)
                OFD.FileName = cMELRADEX.MELRADEX_GetFileFromPath(txtPath.Text)
            End If

            OFD.DefaultExt = ".lic"
            OFD.Filter = "License Files (*.lic)|*.lic|All Files (*.*)|*.*"
            OFD.FilterIndex = 0
            OFD.CheckFileExists = True
            OFD.CheckPathExists = True

            ' ShowDialog returns a Nullable(Of Boolean). Only True updates the path; False or
            ' Nothing leave it as it was.
            If OFD.ShowDialog(Me) Then
                txtPath.Text = OFD.FileName
            End If
            OFD = Nothing
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub ImportLicense_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim stk As Integer = -2
        Try

            stk = cMELRADEX.MELRADEX_RoutinePush("ImportLicenseForm.ImportLicense_Click", stk)

            txtPath.Text = Trim$(txtPath.Text)
            If Len(txtPath.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4162), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.Focus()
                Exit Sub
            End If

            ' Checking existence here gives the user a message and selects the text for retyping,
            ' instead of letting the read throw later.
            If Not File.Exists(txtPath.Text) Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4163), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtPath.SelectAll()
                txtPath.Focus()
                Exit Sub
            End If

            ' The busy flag is set only after the path checks pass, and Finally clears it on every
            ' path.
            BusyIndicator.IsBusy = True
            ImportLicenseFile(txtPath.Text)

            ' if we got this far then we have a good license
            Me.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            BusyIndicator.IsBusy = False
            cMELRADEX.MELRADEX_RoutinePop(stk)
        End Try
    End Sub

    Private Function ImportLicenseFile(Path As String) As Boolean
        Dim stk As Integer = -2
        Dim RetVal As Boolean = False

        Try

            stk = cMELRADEX.MELRADEX_RoutinePush("ImportLicenseForm.ImportLicenseFile", stk)

            m_LicMsgs = ""
            ' The first read detects a byte-order mark and otherwise reads UTF-8. If the text does
            ' not begin with the <? XML declaration marker, the file is reread as UTF-16
            ' little-endian, which handles a Unicode file with no mark. Text that fails both reads
            ' is rejected.
            Dim Buf As String = File.ReadAllText(Path)
            If Not Buf.StartsWith("<?") Then
                Buf = File.ReadAllText(Path, New System.Text.UnicodeEncoding)
            End If
            If Not Buf.StartsWith("<?") Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4171), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Function
            End If

            ' The inner Try keeps a load failure away from the outer handler. The exception text
            ' becomes a user message in m_LicMsgs instead.
            Try
                Dim cLicense As New MELRADEXLicenseLib4.MELRADEXLicense(cMELRADEX)
                cLicense.LoadLicenseString(Buf, False)
                ' A license whose summary for the running product shows zero servers is refused.
                ' When the license names a nonzero primary product, that product's name and
                ' version are appended to the message.
                If cLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId).Servers = 0 Then
                    m_LicMsgs = String.Format(MELRADEX_Msg(6441), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cMELRADEX.MELRADEX_ProductId))
                    If cLicense.PrimaryProductId Then
                        m_LicMsgs &= String.Format(MELRADEX_Msg(6442), cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cLicense.PrimaryProductId))
                    End If

                    ' hmmm - might be a valid license
                    m_LicMsgs &= vbCrLf & vbCrLf & MELRADEX_Msg(6729)
                End If

            Catch ex As Exception
                m_LicMsgs = MELRADEX_Msg(6444) & vbCrLf & MELRADEXCommonLib4.MELRADEXException.MELRADEX_ExceptionMessage(ex)
            End Try

            ' Any message, whether from the server check or from a load exception, stops the
            ' import before anything on disk is changed.
            If Len(m_LicMsgs) > 0 Then
                g_WPFThemes.DisplayAlert(m_LicMsgs, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Function
            End If

            ' save the data
            Dim Fname = "SureSyncWebLicense.lic"
            ' The license is installed in the shared data folder for the current product version.
            ' The write below uses a UTF-8 encoding that emits a byte-order mark and throws on
            ' invalid characters; a failure there reaches the outer Catch.
            Dim FolderPath As String = cMELRADEX.SharedDataFolderForProductVersion()
            ' Only one previous copy is kept: any older .bak is deleted first, and then, for
            ' example, SureSyncWebLicense.lic becomes SureSyncWebLicense.lic.bak.
            If File.Exists(FolderPath & Fname) Then
                Dim BakName = Fname & ".bak"
                If File.Exists(FolderPath & BakName) Then File.Delete(FolderPath & BakName)
                ' this moves - replacing existing file if needed
                cMELRADEX.MoveFileWithRetry(FolderPath & Fname, FolderPath & BakName)
            End If
            ' always save with UTF8 encoding
            File.WriteAllText(FolderPath & Fname, Buf, New System.Text.UTF8Encoding(True, True))
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(4164), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(stk)
        End Try

        Return RetVal
    End Function

    Private Sub ImportLicenseForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
    End Sub

    Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        DisplayHelpTopic("305")
    End Sub

    Private Sub ImportLicenseForm_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
