''' <summary>
''' A modal dialog that asks for a computer name to add to the server list and returns it to the
''' caller. AddNewServer blocks in ShowDialog while the save handler trims the name, strips a
''' leading "\\", rejects empty names and names already in g_Servers, and asks for confirmation when
''' the name contains a dot. Only an accepted save stores the name in m_ServerName before closing,
''' so cancelling or closing the window returns "". Each handler brackets its work with
''' MELRADEX_RoutinePush and a Pop in Finally, passing the returned mark back.
''' </summary>
Class ServerAddForm

    Private Const ModuleName As String = "ServerAddForm"
    ''' <summary>
    ''' Stays "" unless btnSaveAdd_Click accepts a name; AddNewServer returns it.
    ''' </summary>
    Private m_ServerName As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ServerAddForm_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim nMark As Integer
        Try
            nMark = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.ServerAddForm_Loaded", -2)
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' Focus goes to the name box so the user can type at once.
            txtComputerName.Focus()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMark)
        End Try
    End Sub

    Public Function AddNewServer() As String
        Dim rtn As String
        Dim nMark As Integer
        Try
            nMark = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.AddNewServer", -2)
            ' ShowDialog blocks until a button handler or the user closes the window.
            Me.ShowDialog()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' Read in Finally so the caller gets the stored name, or "", even if showing the
            ' dialog threw.
            rtn = m_ServerName
            cMELRADEX.MELRADEX_RoutinePop(nMark)
        End Try
        Return rtn
    End Function

    Private Sub btnSaveAdd_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSaveAdd.Click
        Dim nMark As Integer
        Dim bExists As Boolean
        Dim tmpService As SchedulerServiceItem
        Try
            nMark = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.btnSaveAdd_Click", -2)
            ' Normalized back into the box, e.g. " \\server01 " becomes "server01", so the checks
            ' below and the saved name use the same text.
            txtComputerName.Text = txtComputerName.Text.Trim
            If txtComputerName.Text.StartsWith("\\") = True Then
                txtComputerName.Text = txtComputerName.Text.Substring(2)
            End If

            If Len(txtComputerName.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(cMELRADEX.Msgs.MSG_CONFIG_ENTER_COMPUTER), Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                ' Exit Try leaves the dialog open so the user can correct the entry; Finally still
                ' pops the routine mark.
                Exit Try
            End If

            For Each tmpService In g_Servers
                ' Case-insensitive match, so "SERVER01" counts as a duplicate of "server01".
                If tmpService.ComService.MachineName.ComputerName.Equals(txtComputerName.Text, StringComparison.InvariantCultureIgnoreCase) Then
                    bExists = True
                    Exit For
                End If
            Next
            If bExists = True Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(cMELRADEX.Msgs.MSG_CONFIG_SERVER_LIST_DUPLICATE) & MELRADEX_Msg(cMELRADEX.Msgs.MSG_PLEASE_ENTER_DIFFERENT), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Try
            End If

            ' A dot suggests a domain-qualified name or address, so the user must confirm before
            ' it is accepted.
            If txtComputerName.Text.Contains(".") = True Then
                Dim msg As String
                msg = MELRADEX_Msg(cMELRADEX.Msgs.MSG_CONFIG_SERVER_WARN_DOMAIN)
                msg &= MELRADEX_Msg(cMELRADEX.Msgs.MSG_CONFIG_SERVER_WARN_DOMAIN_2)
                msg &= MELRADEX_Msg(cMELRADEX.Msgs.MSG_IF_YOU_UNSURE_CONTACT_SUPPORT)
                If g_WPFThemes.DisplayConfirm(msg, Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) = False Then
                    Exit Try
                End If
            End If
            m_ServerName = txtComputerName.Text
            ' Closing here ends ShowDialog in AddNewServer, which then returns m_ServerName.
            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMark)
        End Try
    End Sub

    Private Sub btnCancelAdd_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancelAdd.Click
        Dim nMark As Integer
        Try
            nMark = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.btnCancelAdd_Click", -2)
            ' Closes without setting m_ServerName, so AddNewServer returns "".
            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nMark)
        End Try
    End Sub

    Private Sub ServerAddForm_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Runs on every resize so the window is kept within the visible screen.
        SPIWPFLib.WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
