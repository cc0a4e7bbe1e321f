' Shows a modal dialog that asks the user to enable the server, disable it, or enable it while
' blocking actions. DisplayEnableDisableDialog stores the current state in fields and then shows
' the window modally. It returns whatever request type a button handler wrote into m_response
' before calling Close. Win_Loaded reads those fields to decide which buttons appear, so they must
' be set before ShowDialog runs. Cancelling or closing the window without a choice leaves the
' enum's zero value.
Imports System.Windows
Imports System.Windows.Media
Imports SPIWPFLib

Partial Public Class ServerEnableDisableWindow

   Private Const ModuleName As String = "ServerEnableDisableWindow"

   ''' <summary>
   ''' Setting Nothing on an enum gives its zero value, which is what the caller receives if no
   ''' choice button is pressed.
   ''' </summary>
   Private m_response As MFTHubRequest.RequestTypes = Nothing
   Dim m_IsEnabled As Boolean
   Dim m_ActionsAreBlocked As Boolean

   Public Sub New()

      ' This call is required by the designer.
      InitializeComponent()

   End Sub

   Public Function DisplayEnableDisableDialog(IsEnabled As Boolean, ActionsAreBlocked As Boolean, Icon As ImageSource) As MFTHubRequest.RequestTypes
      Dim iRc% = 0
      Dim ResponseType As MFTHubRequest.RequestTypes = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & ".DisplayEnableDisableDialog", -2)
         m_IsEnabled = IsEnabled
         m_ActionsAreBlocked = ActionsAreBlocked

         Me.Icon = Icon
         ' WPF's ShowDialog throws on a window that is already visible, so the window is hidden
         ' first.
         Me.Hide()
         Me.ShowDialog()

         ' Read after ShowDialog returns, which happens only once a handler or the user has closed
         ' the window.
         ResponseType = m_response

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

      Return ResponseType
   End Function

   Private Sub btnDisable_Click(eventSender As Object, eventArgs As EventArgs) Handles btnDisable.Click
      Dim iRc% = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)
         m_response = MFTHubRequest.RequestTypes.DisableServer
         Close()

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

   End Sub

   ''' <summary>
   ''' Tests the window's own IsEnabled property, not m_IsEnabled, so closing is cancelled only
   ''' while the window itself is disabled.
   ''' </summary>
   Private Sub MELRADEXCancelJob_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
      Dim iRc% = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & ".MELRADEXCancelJob_Closing", -2)
         If Not IsEnabled Then
            e.Cancel = True
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

   End Sub

   Private Sub Win_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      Dim iRc% = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & ".Win_Loaded", -2)
         g_WPFThemes.SetWindowToTheme(Me)

         g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

         ' When the server is enabled and not blocked, the buttons stay as declared. When it is
         ' enabled but blocked, Enable is offered and the block option is hidden. When it is
         ' disabled, Disable is hidden and the block option is relabelled.
         If m_IsEnabled Then
            If m_ActionsAreBlocked Then
               btnEnable.Visibility = Visibility.Visible
               btnDisable.IsDefault = False
               btnDisableActions.Visibility = Visibility.Collapsed
            End If
         Else
            btnDisable.Visibility = Visibility.Collapsed
            btnEnable.Visibility = Visibility.Visible
            btnDisableActions.Content = "Enable, but block actions"
         End If

      Catch ex As Exception
         MELRADEX_AssertNotify(ex, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

   End Sub

   Private Sub MELRADEXCancelJob_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
      WPFScreen.FitOntoScreen(Me, e)
   End Sub

   ''' <summary>
   ''' Closes without writing m_response, so the dialog returns the zero value.
   ''' </summary>
   Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
      Close()
   End Sub

   Private Sub btnDisableActions_Click(sender As Object, e As RoutedEventArgs) Handles btnDisableActions.Click
      Dim iRc% = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)
         m_response = MFTHubRequest.RequestTypes.EnableServerNoActions
         Close()

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

   End Sub

   Private Sub btnEnable_Click(sender As Object, e As RoutedEventArgs) Handles btnEnable.Click
      Dim iRc% = 0

      Try
         iRc = MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)
         m_response = MFTHubRequest.RequestTypes.EnableServer
         Close()

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         MELRADEX_RoutinePop(iRc)
      End Try

   End Sub

End Class
