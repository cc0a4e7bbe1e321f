''' <summary>
''' Enable disable dialog for a root path
''' </summary>
Partial Public Class RootPathEnableDisableWindow
    ''' <summary>
    ''' Prefixes the routine names pushed to SPI_RoutinePush, so each handler can be identified in
    ''' the routine trace.
    ''' </summary>
    Private Const ModuleName As String = "RootPathEnableDisableWindow"

#Region "Class Data Definitions"
    ''' <summary>
    ''' Nothing converts to the enum's zero value, and it stays that way unless a choice button sets
    ''' it, so Cancel or closing the window returns that value.
    ''' </summary>
    Private m_response As MFTHubRequest.RequestTypes = Nothing
    ''' <summary>
    ''' Set by DisplayEnableDisableDialog before the window is shown, and read in Win_Loaded to
    ''' decide which buttons appear.
    ''' </summary>
    Private m_IsEnabled As Boolean
    Private m_ActionsAreBlocked As Boolean

#End Region


#Region "Constructor"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
#End Region


#Region "Display Selection Dialog"
    ''' <summary>
    ''' Stores the state and shows the window modally. Each choice handler sets m_response and
    ''' closes the window, which ends ShowDialog, and the value is then returned. If anything
    ''' throws, the default Nothing is returned.
    ''' </summary>
    Public Function DisplayEnableDisableDialog(IsEnabled As Boolean, ActionsAreBlocked As Boolean, Icon As System.Windows.Media.ImageSource) As MFTHubRequest.RequestTypes
        Dim RoutineNumber As Integer

        Dim response As MFTHubRequest.RequestTypes = Nothing
        Try
            ' The number from the push is handed to the pop in Finally, so the trace stack unwinds
            ' even when an exception is caught here.
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & ".DisplayEnableDisableDialog", -2)

            m_IsEnabled = IsEnabled
            m_ActionsAreBlocked = ActionsAreBlocked
            Me.Icon = Icon

            ' WPF's ShowDialog throws if the window is already visible, so it is hidden first.
            Me.Hide()
            Me.ShowDialog()

            response = m_response

        Catch ex As Exception
            MFTConnectorSet.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
        DisplayEnableDisableDialog = response
    End Function
#End Region


#Region "Button Click Events"


    Private Sub btnDisable_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnDisable.Click
        Dim RoutineNumber As Integer

        Try
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            ' The response must be set before Close, because Close ends ShowDialog and the caller
            ' reads m_response right after.
            m_response = MFTHubRequest.RequestTypes.DisableRootPath
            Me.Close()

        Catch ex As Exception
            MFTConnectorSet.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
    End Sub


    Private Sub SPICancelJob_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim RoutineNumber As Integer
        Try
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & ".SPICancelJob_Closing", -2)

            ' Me.IsEnabled here is the window's own WPF IsEnabled, not m_IsEnabled. While the
            ' window is disabled, attempts to close it are cancelled.
            If Me.IsEnabled = False Then
                e.Cancel = True
            End If

        Catch ex As Exception
            MFTConnectorSet.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
    End Sub

    Private Sub Win_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim RoutineNumber As Integer
        Try
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & ".Win_Loaded", -2)

            MFTConnectorSet.g_WPFThemes.SetWindowToTheme(Me)
            MFTConnectorSet.g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' Enabled and blocked: show Enable, drop Disable as the default and hide
            ' DisableActions. Enabled and not blocked: the XAML layout stands. Disabled: hide
            ' Disable, show Enable and relabel DisableActions.
            If m_IsEnabled Then
                If m_ActionsAreBlocked Then
                    Me.btnEnable.Visibility = Windows.Visibility.Visible        'Enable, and enable actions
                    Me.btnDisable.IsDefault = False
                    Me.btnDisableActions.Visibility = Windows.Visibility.Collapsed
                End If
            Else
                Me.btnDisable.Visibility = Windows.Visibility.Collapsed     'This button is disabled, so you cannot disable it further
                Me.btnEnable.Visibility = Windows.Visibility.Visible        'Enable, and enable actions
                Me.btnDisableActions.Content = "Enable, but block actions"  'Enable root, but disable all actions

            End If


        Catch ex As Exception
            ' This handler reports through SPI_AssertNotify, unlike the others, which use the
            ' theme's DebugNotify.
            Call SPICommonSource.SPI_AssertNotify(ex, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
    End Sub

    Private Sub SPICancelJob_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        SPIWPFLib.WPFScreen.FitOntoScreen(Me, e)
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Closes without touching m_response, so the caller gets the unchanged default.
        Me.Close()
    End Sub


    Private Sub btnDisableActions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnDisableActions.Click
        Dim RoutineNumber As Integer

        Try
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            ' The same request is sent under either label of this button, including the "Enable,
            ' but block actions" text set in Win_Loaded.
            m_response = MFTHubRequest.RequestTypes.EnableRootPathNoActions
            Me.Close()

        Catch ex As Exception
            MFTConnectorSet.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
    End Sub

    Private Sub btnEnable_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnEnable.Click
        Dim RoutineNumber As Integer

        Try
            RoutineNumber = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            ' Enable is shown both for a disabled root and for an enabled root whose actions are
            ' blocked, so in both cases it asks for the root to be enabled with actions allowed.
            m_response = MFTHubRequest.RequestTypes.EnableRootPath
            Me.Close()

        Catch ex As Exception
            MFTConnectorSet.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineNumber)
        End Try
    End Sub

#End Region

End Class
