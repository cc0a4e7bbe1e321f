/*
 * Shows the alerts for one schedule, job relation or rule set on a named scheduler, and lets the
 * user mark selected alerts to be retried or resolved. On the first request, Page_Load reads the
 * database guid, job id and scheduler name from the query string or route data and stores them in
 * ViewState, so later postbacks reuse them. The grid's NeedDataSource handler checks the time
 * range and runs GetGridData on a worker task. btnPerformActions_Click gathers the checked rows
 * into comma-separated id lists and runs PerformActions in the same way. In both cases the request
 * thread waits on a ManualResetEvent that the worker sets in its finally block, and the worker
 * sends a CommandRequest to a service found by scheduler name.
 */
using SPICommonLib4;
using SPIComServiceSetLib;
using SPIEnumLib;
using SPIFileIOShared;
using FenleTia.Controls;
using FenleTia.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI;

namespace FenleTia.Views.Alerts
{
    /// <summary>Displays a console to view alerts pertaining to a schedule and execution time.
    /// </summary>
    public class ViewAlerts : System.Web.UI.Page
    {
        protected RadAjaxManagerProxy RadAjaxManagerProxy1;
        protected Panel panelPage;
        protected Literal lblJobName;
        protected Literal lblServer;
        protected CheckBox chkIncludeResolved;
        protected CheckBox chkOnlyLastExec;
        protected RadDateTimePicker timeLow;
        protected RadDateTimePicker timeHigh;
        protected RadButton btnRefresh;
        protected RadButton btnCheckAllRetry;
        protected RadButton btnCheckAllResolved;
        protected RadButton btnPerformActions;
        protected WebErrorMessage WebErrorMessage;
        protected RadGrid gridAlerts;

        /// <summary>Guid of the DB hosting the schedule.
        /// </summary>
        protected Guid DBGuid
        {
            // Each id property is kept in ViewState rather than a field, because Page_Load assigns
            // them only on the first request and postbacks rebuild the page object.
            get { return GetPropertyValue("DBGuid", Guid.Empty); }
            set { ViewState["DBGuid"] = value; }
        }
        /// <summary>ID of the rule set that owns this alert. This value is empty if ScheduleId or RelationId is not zero. 
        /// .
        /// </summary>
        protected Guid RuleSetId
        {
            get { return GetPropertyValue("RuleSetId", Guid.Empty); }
            set { ViewState["RuleSetId"] = value; }
        }
        /// <summary>ID of the job that owns this alert. This value is zero if RuleSetId is not empty. 
        /// .
        /// </summary>
        protected int ScheduleId
        {
            // Page_Load sets this from a positive numeric JobId; a negative JobId goes to
            // RelationId instead.
            get { return GetPropertyValue("ScheduleId", 0); }
            set { ViewState["ScheduleId"] = value; }
        }
        /// <summary>ID of the JobRelation that owns this alert. This value is zero if ScheduleId is not zero. 
        /// .
        /// </summary>
        protected int RelationId
        {
            // Holds the magnitude of a negative JobId: a JobId of -42 gives RelationId 42 and
            // ScheduleId 0.
            get { return GetPropertyValue("RelationId", 0); }
            set { ViewState["RelationId"] = value; }
        }
        /// <summary>Scheduler computer to pull alerts from. 
        /// .
        /// </summary>
        protected string Scheduler
        {
            // Used to find the service for every command, so an empty or unknown name makes each
            // command path throw "was not found".
            get { return GetPropertyValue("Scheduler", ""); }
            set { ViewState["Scheduler"] = value; }
        }

        /// <summary>Retrieves the current view state value. </summary>
        public V GetPropertyValue<V>(string propertyName, V nullValue)
        {
            // A key that was never stored returns the caller's default, so a postback before any
            // assignment reads Guid.Empty, 0 or "".
            if (this.ViewState[propertyName] == null)
                return nullValue;
            // The unboxing cast requires the stored object to be exactly V; a mismatched type
            // throws InvalidCastException.
            return (V)this.ViewState[propertyName];
        }

        /// <summary>
        /// Written by the PerformActions worker in its finally block and read by
        /// btnPerformActions_Click only after the wait returns, which is how the worker's result
        /// text reaches the request thread.
        /// </summary>
        private string m_ActionCompletionMessage = "";
        private static string ModuleName = "ViewAlerts";

        /// <summary>This routine parses input parameters on initial entry. On postback we do no additional work. 
        /// .
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            int SPRow = 0;

            try
            {
                // The row number returned by the push is handed back to SPI_RoutinePop in finally,
                // so the entry is popped even when an exception is thrown.
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.Page_Load", -2);

                // Parameters are parsed only on the first request; postbacks rely on the
                // ViewState-backed properties.
                if (!IsPostBack)
                {
                    // Response.Redirect ends the response by raising ThreadAbortException, which
                    // the first catch below swallows so a redirect is not reported as an error.
                    if (string.IsNullOrEmpty(SessionData.FindOrCreateSessionData(Request, Response, User.Identity).IdentityName))
                        Response.Redirect(this.ResolveClientUrl("~/Account/Login"));

                    // A missing or unparsable query value leaves Guid.Empty, which triggers the
                    // fallback to route data.
                    string DBGuidString = Request.QueryString["DBGuid"];
                    Guid DBGuidOut = Guid.Empty;
                    Guid.TryParse(DBGuidString, out DBGuidOut);
                    if (DBGuidOut == Guid.Empty)
                    {
                        DBGuidString = SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["DBGuid"]);
                        Guid.TryParse(DBGuidString, out DBGuidOut);
                    }
                    // Stays Guid.Empty if neither source parses.
                    DBGuid = DBGuidOut;

                    Guid RuleSetIdOut = Guid.Empty;
                    string JobIdString = Request.QueryString["JobId"];
                    if (string.IsNullOrEmpty(JobIdString))
                        JobIdString = SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["JobId"]);

                    // A JobId that parses as a Guid selects rule-set mode and leaves ScheduleId
                    // and RelationId at 0. Any other value is read as an integer.
                    if (Guid.TryParse(JobIdString, out RuleSetIdOut))
                    {
                        RuleSetId = RuleSetIdOut;
                    }
                    else
                    {
                        int ScheduleIdOut = 0;
                        int RelationIdOut = 0;
                        // A non-numeric JobId fails the parse and leaves both ids at 0.
                        int.TryParse(JobIdString, out ScheduleIdOut);

                        if (ScheduleIdOut < 0)
                        {
                            RelationIdOut = -ScheduleIdOut;
                            ScheduleIdOut = 0;
                        }
                        ScheduleId = ScheduleIdOut;
                        RelationId = RelationIdOut;
                    }

                    // Same order as the other parameters: query string first, then route data.
                    string SchedulerString = Request.QueryString["Scheduler"];
                    if (string.IsNullOrEmpty(SchedulerString))
                        SchedulerString = SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["Scheduler"]);

                    Scheduler = SchedulerString;

                    // The message is built only when logging is active, so it costs nothing
                    // otherwise.
                    if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                        SPIMsgManager.cSPI.cSPILog.InsertMsg($"Scheduler={SchedulerString}, ScheduleId={ScheduleId:n0}, RelationId={RelationId:n0}, RuleSetId={RuleSetIdOut}, DBGuid={DBGuidOut}", true, true);

                    // The default low bound is day 1 of the month three months before the current
                    // UTC month. AddMonths handles year rollover.
                    timeLow.SelectedDate = new DateTime(DateTime.UtcNow.Year, DateTime.UtcNow.Month, 1).AddMonths(-3);
                    // The high bound starts at the database-safe maximum, so by default there is
                    // no upper limit.
                    timeHigh.SelectedDate = SPICommon.DBDateSafeMax;

                    // The scheduler name is upper-cased before the job name lookup.
                    lblJobName.Text = Hubs.JobStatusHub.FindJobName(ScheduleId, RelationId, RuleSetIdOut, SchedulerString.ToUpperInvariant());
                    // The Literal renders its text unencoded, so the scheduler name taken from the
                    // request is HTML-encoded here.
                    lblServer.Text = $"Reported from {HttpUtility.HtmlEncode(SchedulerString)}";
                }
            }
            catch (System.Threading.ThreadAbortException) 
            {
                // Do not report thread aborts
            }
            catch (Exception Excp)
            {
                // Any other failure is attached to the message manager and shown on the page
                // instead of propagating.
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
            }
        }

        /// <summary>Responds to the users desire to rebind the grid with new alert data. 
        /// .
        /// </summary>
        protected void btnRefresh_Click(object sender, EventArgs e)
        {
            int SPRow = 0;

            try
            {
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.btnRefresh_Click", -2);
                // Rebind raises NeedDataSource again, which re-reads the checkboxes and time
                // pickers as they were posted.
                gridAlerts.Rebind();
            }
            catch (Exception Excp)
            {
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
            }
        }

        /// <summary>Creates strings of AlertIds where CheckBoxes were checked 
        /// .
        /// </summary>
        protected void btnPerformActions_Click(object sender, EventArgs e)
        {
            int SPRow = 0;
            StringBuilder RetryIdList;
            StringBuilder ResolveIdList;
            SessionData SPISession;

            try
            {
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.btnPerformActions_Click", -2);
                // The session is fetched on the request thread and passed to the worker, which
                // uses its groups for RequestorGroups.
                SPISession = SessionData.FindOrCreateSessionData(Request, Response, User.Identity);
                RetryIdList = new StringBuilder();
                ResolveIdList = new StringBuilder();

                // Only rows of the current grid page are visited, so checks on other pages are not
                // collected.
                foreach (GridDataItem GridRow in gridAlerts.MasterTableView.Items)
                {
                    // Both direct casts need AlertId and MFTAlertId in the grid's DataKeyNames,
                    // holding an int and a Guid.
                    Int32 nAlertId = (Int32)gridAlerts.MasterTableView.DataKeyValues[GridRow.ItemIndex]["AlertId"];
                    Guid AlertKeyId = (Guid)gridAlerts.MasterTableView.DataKeyValues[GridRow.ItemIndex]["MFTAlertId"];
                    CheckBox chkRetry = (CheckBox)GridRow.FindControl("chkRetry");
                    CheckBox chkResolved = (CheckBox)GridRow.FindControl("chkResolved");
                    // Retry takes precedence: a row with both boxes checked goes only into the
                    // retry list.
                    if (chkRetry.Checked)
                    {
                        if (RetryIdList.Length != 0)
                            RetryIdList.Append(",");
                        // A non-empty MFTAlertId is preferred; otherwise the integer id is used.
                        // For example, two retry rows with empty guids and ids 7 and 9 give "7,9".
                        if (AlertKeyId != Guid.Empty)
                            RetryIdList.Append(AlertKeyId.ToString());
                        else
                            RetryIdList.Append(nAlertId.ToString());
                    }
                    else if (chkResolved.Checked)
                    {
                        if (ResolveIdList.Length != 0)
                            ResolveIdList.Append(",");
                        if (AlertKeyId != Guid.Empty)
                            ResolveIdList.Append(AlertKeyId.ToString());
                        else
                            ResolveIdList.Append(nAlertId.ToString());
                    }
                }

                // With nothing checked, no command is sent and the grid is not rebound.
                if ((RetryIdList.Length == 0) && (ResolveIdList.Length == 0))
                {
                    WebErrorMessage.Text = "No items have been marks with actions. ";
                    return;
                }

                // The request thread blocks here until PerformActions sets the event in its
                // finally block. The using disposes the event only after WaitOne returns, so the
                // worker never signals a disposed handle.
                using (ManualResetEvent ReqWait = new ManualResetEvent(false))
                {
                    Task.Factory.StartNew(() => { PerformActions(ReqWait, RetryIdList.ToString(), ResolveIdList.ToString(), SPISession); });
                    ReqWait.WaitOne();
                }

                // The grid is rebound after the actions so it shows the alerts' new state.
                gridAlerts.Rebind();
                // Any text the worker produced, including text from a caught exception, replaces
                // the page message.
                WebErrorMessage.Text = m_ActionCompletionMessage;
            }
            catch (Exception Excp)
            {
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
            }
        }

        /// <summary>Reusable method to perform the retry and resolve actions. 
        /// .
        /// </summary>
        /// <param name="ReqWait">Signaled when the actions are complete.</param>
        /// <param name="RetryIdList">Comma separated list of alert ids to retry.</param>
        /// <param name="ResolveIdList">Comma separated list of alert ids to resolve.</param>
        /// <param name="SPISession">Session of the requesting user.</param>
        private void PerformActions(ManualResetEvent ReqWait, string RetryIdList, string ResolveIdList, SessionData SPISession)
        {
            int SPRow = 0;

            try
            {
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.PerformActions", -2);
                // Retry and resolve are sent as two separate commands, and either is skipped when
                // its list is empty.
                if (!string.IsNullOrEmpty(RetryIdList))
                {
                    // CommandText carries the comma-separated id list. The job is identified by
                    // RuleSetId and ScheduleId.
                    CommandRequest CommReq = new CommandRequest
                    {
                        CommandText = RetryIdList,
                        CommandType = CommandRequest.CommandTypes.AlertRetryIdList,
                        DBGuid = DBGuid,
                        Flags = CommandRequest.CommandFlags.None,
                        FolderId = 0,
                        JobId = RuleSetId,
                        JobKey = Guid.Empty,
                        ScheduleId = ScheduleId,
                        PermissionsGranted = SPIEnums.PermissionGrantedFlags.None,
                        RelationId = 0,
                        RequestorGroups = string.Join(",", SPISession.GroupsForUser)
                    };

                    ComServiceItem Service;
                    // The service set is chosen by mode: an empty RuleSetId uses the first set and
                    // a rule-set id uses the MFTHub set. Both are then searched by scheduler name.
                    if (RuleSetId == Guid.Empty)
                        Service = AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);
                    else
                        Service = AgentAccess.MFTHubServiceSet.FindServiceByComputerName(Scheduler);

                    // Throwing here skips any remaining command and lands in the catch, which
                    // replaces all accumulated message text.
                    if (Service == null)
                        throw new ApplicationException($"Scheduler={Scheduler} was not found. ");

                    // The call fills ExData on failure, or may put reply text back into
                    // CommandText, and both are read below.
                    Service.StatusSendCommand(CommReq);

                    // Messages are appended on new lines, so output from the retry and resolve
                    // commands accumulates in one block.
                    if (CommReq.ExData != null)
                    {
                        if (!string.IsNullOrEmpty(WebErrorMessage.Text))
                            WebErrorMessage.Text += Environment.NewLine;
                        if (RuleSetId == Guid.Empty)
                            WebErrorMessage.Text += $"The attempt to retry for alerts on '{ScheduleId}' failed. " + Environment.NewLine + CommReq.ExData.Message;
                        else
                            WebErrorMessage.Text += $"The attempt to retry for alerts on RuleSetId {RuleSetId} failed. " + Environment.NewLine + CommReq.ExData.Message;
                    }
                    else if (!string.IsNullOrEmpty(CommReq.CommandText))
                    {
                        if (!string.IsNullOrEmpty(WebErrorMessage.Text))
                            WebErrorMessage.Text += Environment.NewLine;
                        WebErrorMessage.Text += CommReq.CommandText;
                    }
                }

                // Runs even when the retry command reported a failure through ExData, because only
                // thrown exceptions stop this method.
                if (!string.IsNullOrEmpty(ResolveIdList))
                {
                    CommandRequest CommReq = new CommandRequest
                    {
                        CommandText = ResolveIdList,
                        CommandType = CommandRequest.CommandTypes.AlertResolveIdList,
                        DBGuid = DBGuid,
                        Flags = CommandRequest.CommandFlags.None,
                        FolderId = 0,
                        JobId = RuleSetId,
                        JobKey = Guid.Empty,
                        ScheduleId = ScheduleId,
                        PermissionsGranted = SPIEnums.PermissionGrantedFlags.None,
                        RelationId = 0,
                        RequestorGroups = string.Join(",", SPISession.GroupsForUser)
                    };

                    ComServiceItem Service;
                    if (RuleSetId == Guid.Empty)
                        Service = AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);
                    else
                        Service = AgentAccess.MFTHubServiceSet.FindServiceByComputerName(Scheduler);

                    if (Service == null)
                        throw new ApplicationException($"Scheduler={Scheduler} was not found. ");

                    Service.StatusSendCommand(CommReq);

                    if (CommReq.ExData != null)
                    {
                        if (!string.IsNullOrEmpty(WebErrorMessage.Text))
                            WebErrorMessage.Text += Environment.NewLine;
                        WebErrorMessage.Text += $"The attempt to retry alerts on Scheduler={Scheduler} failed. " + Environment.NewLine + CommReq.ExData.Message;
                    }
                    else if (!string.IsNullOrEmpty(CommReq.CommandText))
                    {
                        if (!string.IsNullOrEmpty(WebErrorMessage.Text))
                            WebErrorMessage.Text += Environment.NewLine;
                        WebErrorMessage.Text += CommReq.CommandText;
                    }
                }
            }
            catch (Exception Excp)
            {
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                // The final message is copied into the field before the event is set, so the
                // waiting thread sees it once WaitOne returns.
                m_ActionCompletionMessage = WebErrorMessage.Text;
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
                // Set last, in finally, so the request thread is released on every path, including
                // exceptions.
                ReqWait.Set();
            }
        }

        /// <summary>This routine validates the requested time range and fills the grid by querying the system on a worker task. 
        /// .
        /// </summary>
        protected void gridAlerts_NeedDataSource(object sender, GridNeedDataSourceEventArgs e)
        {
            int SPRow = 0;
            DateTime LowTime;
            DateTime HighTime;

            try
            {
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.gridAlerts_NeedDataSource", -2);
                // These bounds are used as they are when only the last execution is wanted, and
                // they also set the limits the pickers must fall within.
                LowTime = SPICommon.DBDateZero;
                HighTime = SPICommon.DBDateSafeMax;
                // When only the last execution is wanted, the picker values are ignored and not
                // validated.
                if (!chkOnlyLastExec.Checked)
                {
                    // An invalid range returns without assigning DataSource, and the message
                    // explains why.
                    if ((timeLow.SelectedDate == null) || (timeLow.SelectedDate.Value < LowTime))
                    {
                        WebErrorMessage.Text = $"The Low Date/Time value must be set to a valid value. ";
                        return;
                    }
                    if ((timeHigh.SelectedDate == null) || (timeHigh.SelectedDate.Value > HighTime))
                    {
                        WebErrorMessage.Text = $"The High Date/Time value must be set to a valid value. ";
                        return;
                    }
                    LowTime = timeLow.SelectedDate.Value;
                    HighTime = timeHigh.SelectedDate.Value;
                }

                // This check can only fail with picker values, since the default bounds are
                // ordered.
                if (HighTime < LowTime)
                {
                    WebErrorMessage.Text = $"The High Date/Time value must be greater than the Low Date/Time value. ";
                    return;
                }

                // Same pattern as the actions: the query runs on a worker task and the request
                // thread waits for the event set in GetGridData's finally block.
                using (ManualResetEvent ReqWait = new ManualResetEvent(false))
                {
                    Task.Factory.StartNew(() => { GetGridData(ReqWait, LowTime, HighTime); });
                    ReqWait.WaitOne();
                }
            }
            catch (Exception Excp)
            {
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
            }
        }

        /// <summary>This routine makes a query of the system and fills the grid. This method must be called by a custom waiting mechanism to prevent blocking of the main thread. 
        /// .
        /// </summary>
        /// <param name="ReqWait">Signaled when the query is complete.</param>
        /// <param name="LowTime">Lowest event time to include.</param>
        /// <param name="HighTime">Highest event time to include.</param>
        private void GetGridData(ManualResetEvent ReqWait, DateTime LowTime, DateTime HighTime)
        {
            int SPRow = 0;

            try
            {
                SPRow = SPIMsgManager.cSPI.SPI_RoutinePush($"{ModuleName}.GetGridData", -2);
                // Load the other values
                int ZoneOffsetInMinutes = Int32.MinValue;
                // Int32.MinValue marks only an absent cookie. A cookie whose value does not parse
                // makes TryParse store 0, which shifts by zero minutes.
                if (Request.Cookies["ZoneOffsetMinutes"] != null)
                    Int32.TryParse(Request.Cookies["ZoneOffsetMinutes"].Value, out ZoneOffsetInMinutes);

                // Times are shifted by the negated cookie minutes, so 300 moves 10:00 back to
                // 05:00. The open-ended bounds DBDateZero and DBDateSafeMax are left unshifted.
                if (LowTime != SPICommon.DBDateZero && ZoneOffsetInMinutes != Int32.MinValue)
                    LowTime = LowTime.AddMinutes(-ZoneOffsetInMinutes);
                if (HighTime < SPICommon.DBDateSafeMax && ZoneOffsetInMinutes != Int32.MinValue)
                    HighTime = HighTime.AddMinutes(-ZoneOffsetInMinutes);

                // Target URIs are always requested, and the alert types are limited to the listed
                // scan, synchronization, job and drive failures.
                StatusAlertQuery SAQ = new StatusAlertQuery
                {
                    LowEventTime = LowTime,
                    HighEventTime = HighTime,
                    Flags = StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_IncludeTargetUris,
                    AlertTypes = new List<MFTEnums.AlertFilter_FilterTypes>
                    {
                        MFTEnums.AlertFilter_FilterTypes.Folder_FailedScan,
                        MFTEnums.AlertFilter_FilterTypes.Folder_FailedSynchronization,
                        MFTEnums.AlertFilter_FilterTypes.Job_Aborted,
                        MFTEnums.AlertFilter_FilterTypes.Job_PreExecuteFail,
                        MFTEnums.AlertFilter_FilterTypes.Job_CompletedWithErrors,
                        MFTEnums.AlertFilter_FilterTypes.Folder_DriveIsNotReady,
                        MFTEnums.AlertFilter_FilterTypes.Folder_FreeSpaceCheckFailed,
                        MFTEnums.AlertFilter_FilterTypes.Job_VerificationFailed
                    }
                };
                // The checkboxes add further flags to the query: active only for the last
                // execution, and resolved alerts when the user asks for them.
                if (chkOnlyLastExec.Checked)
                    SAQ.Flags |= StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_ActiveOnly;
                if (chkIncludeResolved.Checked)
                    SAQ.Flags |= StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_IncludeResolved;
                // With no schedule id, which covers the rule-set and relation cases, the query
                // also asks for live data.
                if (ScheduleId == 0)
                    SAQ.Flags |= StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_GetFromLive;

                SessionData SPISession = SessionData.FindOrCreateSessionData(Request, Response, User.Identity);

                // Unlike the action commands, this one passes RelationId, so a relation page
                // queries its own alerts.
                CommandRequest CommReq = new CommandRequest
                {
                    CommandType = CommandRequest.CommandTypes.AlertsGet,
                    DBGuid = DBGuid,
                    Flags = CommandRequest.CommandFlags.None,
                    FolderId = 0,
                    JobId = RuleSetId,
                    JobKey = Guid.Empty,
                    ScheduleId = ScheduleId,
                    PermissionsGranted = SPIEnums.PermissionGrantedFlags.None,
                    RelationId = RelationId,
                    RequestorGroups = string.Join(",", SPISession.GroupsForUser),
                    StatusAlertQuery = SAQ
                };

                ComServiceItem Service;
                if (RuleSetId == Guid.Empty)
                    Service = AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);
                else
                    Service = AgentAccess.MFTHubServiceSet.FindServiceByComputerName(Scheduler);

                if (Service == null)
                    throw new ApplicationException($"Scheduler={Scheduler} was not found. ");

                Service.StatusSendCommand(CommReq);

                // An error message is shown here, but alerts returned with it are still bound
                // below.
                if (CommReq.ExData != null)
                {
                    WebErrorMessage.Text = CommReq.ExData.Message;
                }
                // Each alert is wrapped with its resolved state copied twice, once as editable and
                // once as the original, plus the offset so the model can convert times.
                if (CommReq.StatusAlerts != null)
                {
                    List<AlertModel> AList = 
                        CommReq.StatusAlerts
                            .Select(a => new AlertModel
                                            {
                                                StatusAlert = a,
                                                IsResolved = a.IsResolved,
                                                IsResolvedOriginal = a.IsResolved,
                                                TimeZoneOffsetInMinutes = ZoneOffsetInMinutes,
                                            })
                            .ToList();

                    gridAlerts.DataSource = AList;
                }
                else
                {
                    // A null result still gets an empty list, so the grid renders with no rows
                    // instead of lacking a data source.
                    gridAlerts.DataSource = new List<AlertModel>();
                    WebErrorMessage.Text = $"No Alerts matched your search criteria. ";
                }
            }
            catch (Exception Excp)
            {
                SPIMsgManager.SPI_AssertErrAttach(Excp, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(Excp);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(SPRow);
                ReqWait.Set();
            }
        }
    }
}
