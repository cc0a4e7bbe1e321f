' A modal WPF dialog that asks the user what to do with a rule set or its schedule: disable,
' enable, enable while blocking actions, hold, start or skip a step. DisplayEnableDisableDialog
' builds the status text and icon name, picks which buttons are visible from the current status,
' shows the window modally and returns the request type recorded by the clicked button. Each
' button handler stores its request in m_response and closes the window, so closing any other way
' leaves the result at none. The preserve-locks checkbox is read back through the ByRef argument
' after the window closes.
Imports System.Windows
Imports System.Windows.Media
Imports System.ComponentModel
Imports Telerik.Windows.Controls

Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXCommonSource
Imports SPIWPFLib.WPFScreen
Imports MELRADEXCommonLib4.MELRADEXCommon

Partial Public Class RuleSetEnableDisableWindow
    Private Const ModuleName As String = "RuleSetEnableDisableWindow"

    ''' <summary>
    ''' Stays none when the user cancels or closes the window, which tells the caller that nothing
    ''' was chosen.
    ''' </summary>
    Private m_response As MFTHubRequest.RequestTypes = MFTHubRequest.RequestTypes.none

Property StatusIconName As String
Property StatusDescription As String
''' <summary>
''' An empty or Nothing StatusIconName gives Nothing, because Len returns 0 for both; otherwise the
''' icon is looked up by name in the application resources.
''' </summary>
Public ReadOnly Property StatusImage As System.Windows.Controls.Viewbox
Get
If Len(StatusIconName) = 0 Then
	Return Nothing
Else
	Return Application.Current.Resources(StatusIconName)
End If
End Get
End Property

'Enable Rule Dialog Visibility
Property EnableVisibility As Visibility = Visibility.Collapsed
''' <summary>
''' Only the Disable and DisableActions properties default to Visible; the Select Case in
''' DisplayEnableDisableDialog switches the others on for particular statuses.
''' </summary>
Property ScheduleStartVisibility As Visibility = Visibility.Collapsed
Property ScheduleSkipStepVisibility As Visibility = Visibility.Collapsed
Property ScheduleHoldVisibility As Visibility = Visibility.Collapsed
Property DisableVisibility As Visibility = Visibility.Visible
Property DisableActionsVisibility As Visibility = Visibility.Visible
Property PreserveLocksVisibility As Visibility = Visibility.Collapsed


Public Function DisplayEnableDisableDialog(UsesLocking As Boolean, ObjectType As SyncObjectTypes, ObjectStatus As JobObjectStatus, ByRef PreserveLocks As Boolean, JobName As String, NumSteps As Integer, CurStep As Integer, Icon As ImageSource) As MFTHubRequest.RequestTypes
Dim routineLevel As Integer
Try
routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.DisplayEnableDisableDialog", -2)

Dim IconDesc As String = ""
' The dialog text puts IconDesc on the first line and the job name on the second.
StatusIconName = StatusIconInfo(ObjectType, ObjectStatus, True, False, False, IconDesc)
StatusDescription = $"{IconDesc}{vbCrLf}{JobName}"
' A step suffix is added only for multi-step jobs; for example, NumSteps 5 and CurStep 2 append "
' (2 of 5)".
If NumSteps > 1 Then
	StatusDescription &= $" ({CurStep:n0} of {NumSteps:n0})"
End If
If cMELRADEX.cMELRADEXLog.LogIsActive Then
	cMELRADEX.cMELRADEXLog.InsertMsg($"ObjectType={ObjectType}, ObjectStatus={ObjectStatus}, UsesLocking={UsesLocking}, StatusIconName={StatusIconName}{vbCrLf}{StatusDescription}", True, True)
End If
' These properties must be set before ShowDialog, because Loaded makes the window its own
' DataContext and they raise no change notification. A status with no Case here keeps the
' defaults, which show only the disable buttons.
Select Case ObjectStatus
	Case JobObjectStatus.Enabled, JobObjectStatus.Overdue, JobObjectStatus.Executing
		' The preserve-locks option appears only for running or active states whose object uses
		' locking.
		If UsesLocking Then
			PreserveLocksVisibility = Visibility.Visible
		End If

	Case JobObjectStatus.Disabled
		EnableVisibility = Visibility.Visible
		' The object is already disabled, so Disable stops being the default button and Enter no
		' longer triggers it.
		btnDisable.IsDefault = False
		DisableActionsVisibility = Visibility.Collapsed

	Case JobObjectStatus.HoldActions
		' Disable is hidden in this state, and the relabelled DisableActions button offers an
		' enable that still blocks actions.
		DisableVisibility = Visibility.Collapsed
		EnableVisibility = Visibility.Visible
		btnDisableActions.Content = "Enable, but block actions"

	Case JobObjectStatus.ScheduleHold	' Currently Start button is visible, but want to be hold
		ScheduleStartVisibility = Visibility.Visible
		ScheduleHoldVisibility = Visibility.Visible
		btnScheduleHold.Content = "Hold the Schedule"
	Case JobObjectStatus.ScheduleStopped
		ScheduleStartVisibility = Visibility.Visible
	Case JobObjectStatus.ScheduleStarted
		ScheduleHoldVisibility = Visibility.Visible
		ScheduleSkipStepVisibility = Visibility.Visible

	Case JobObjectStatus.Executing_Late
		ScheduleHoldVisibility = Visibility.Visible
End Select
Me.Icon = Icon

' ShowDialog throws if the window is already visible, so it is hidden first to allow a modal show.
Me.Hide()
Me.ShowDialog()

' The checkbox is read even when its row was collapsed, so the caller receives its value either
' way.
PreserveLocks = chkPreserveLocks.IsChecked
Return m_response

Catch ex As Exception
' After an exception the function ends without a Return and gives back the enum's default value,
' and PreserveLocks is left as passed in.
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
cMELRADEX.MELRADEX_RoutinePop(routineLevel)
End Try
    End Function

    ''' <summary>
    ''' Each handler follows the same pattern: the Finally block pops the level returned by
    ''' RoutinePush, so the routine tracking stays balanced even if the handler throws.
    ''' </summary>
    Private Sub btnDisable_Click(eventSender As Object, eventArgs As EventArgs) Handles btnDisable.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.DisableRuleSet

            Me.Close()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' While the window is disabled, every close request is cancelled, including Me.Close from the
    ''' button handlers.
    ''' </summary>
    Private Sub MELRADEXCancelJob_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            If Not Me.IsEnabled Then
                e.Cancel = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' The window is themed first, and only then is the DataContext set to itself, so the
    ''' visibility and status properties are read at that point.
    ''' </summary>
    Private Sub Win_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            Me.DataContext = Me
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    Private Sub MELRADEXCancelJob_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
' The window is moved back onto the screen whenever its size changes.
FitOntoScreen(Me, e)
End Sub

    ''' <summary>
    ''' Closes without setting m_response, so the caller receives none.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reached from the button that reads "Enable, but block actions" in the HoldActions state.
    ''' </summary>
    Private Sub btnDisableActions_Click(sender As Object, e As RoutedEventArgs) Handles btnDisableActions.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.EnableRuleSetNoActions

            Me.Close()
        Catch ex As Exception
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' The enable button is shown only for the Disabled and HoldActions states.
    ''' </summary>
    Private Sub btnEnable_Click(sender As Object, e As RoutedEventArgs) Handles btnEnable.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.EnableRuleSet

            Me.Close()
        Catch ex As Exception
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Visible for the ScheduleHold, ScheduleStarted and Executing_Late states.
    ''' </summary>
    Private Sub btnScheduleHold_Click(sender As Object, e As RoutedEventArgs) Handles btnScheduleHold.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.ScheduleHold

            Me.Close()
        Catch ex As Exception
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Offered when the schedule is stopped or on hold.
    ''' </summary>
    Private Sub btnScheduleStart_Click(sender As Object, e As RoutedEventArgs) Handles btnScheduleStart.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.ScheduleStart

            Me.Close()
        Catch ex As Exception
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Offered only while the schedule is started.
    ''' </summary>
    Private Sub btnScheduleSkipStep_Click(sender As Object, e As RoutedEventArgs) Handles btnScheduleSkipStep.Click
        Dim routineLevel As Integer
        Try
            routineLevel = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.{System.Reflection.MethodBase.GetCurrentMethod().Name}", -2)

            m_response = MFTHubRequest.RequestTypes.ScheduleSkipStep

            Me.Close()
        Catch ex As Exception
g_WPFThemes.DebugNotify(ex, Me, "", "")
Finally
            cMELRADEX.MELRADEX_RoutinePop(routineLevel)
        End Try
    End Sub
End Class
