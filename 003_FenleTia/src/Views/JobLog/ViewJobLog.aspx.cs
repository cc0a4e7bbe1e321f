using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Threading;
using System.Threading.Tasks;
using Telerik.Web.UI;

namespace FenleTia.Views.JobLog {
    
    
    public class ViewJobLog : System.Web.UI.Page {
        
        private static string ModuleName = "ViewJobLog";
        
        /// <summary>
        /// RadAjaxManagerProxy1 control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadAjaxManagerProxy RadAjaxManagerProxy1;
        
        /// <summary>
        /// panelPage control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.Panel panelPage;
        
        /// <summary>
        /// lblLogHeader control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.Literal lblLogHeader;
        
        /// <summary>
        /// comboJobs control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadComboBox comboJobs;
        
        /// <summary>
        /// chkShowDetails control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.CheckBox chkShowDetails;
        
        /// <summary>
        /// chkShowAdds control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.CheckBox chkShowAdds;
        
        /// <summary>
        /// chkShowReplaces control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.CheckBox chkShowReplaces;
        
        /// <summary>
        /// chkShowDeletes control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.CheckBox chkShowDeletes;
        
        /// <summary>
        /// chkShowAlters control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.CheckBox chkShowAlters;
        
        /// <summary>
        /// btnRefresh control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadButton btnRefresh;
        
        /// <summary>
        /// panelSegments control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.Panel panelSegments;
        
        /// <summary>
        /// panelSegments2 control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.Panel panelSegments2;
        
        /// <summary>
        /// lblRecordCount control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::System.Web.UI.WebControls.Literal lblRecordCount;
        
        /// <summary>
        /// comboSegments control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadComboBox comboSegments;
        
        /// <summary>
        /// WebErrorMessage control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::FenleTia.Controls.WebErrorMessage WebErrorMessage;
        
        /// <summary>
        /// gridLog control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadGrid gridLog;
        
        /// <summary>
        /// btnExportExcel control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadButton btnExportExcel;
        
        /// <summary>
        /// btnExportCSV control.
        /// </summary>
        /// <remarks>
        /// Auto-generated field.
        /// To modify move field declaration from designer file to code-behind file.
        /// </remarks>
        protected global::Telerik.Web.UI.RadButton btnExportCSV;
        
        /// <summary>
        /// The values below live in ViewState so they survive postbacks. Each returns a default of
        /// empty, 0 or "" until set.
        /// </summary>
        protected System.Guid DBGuid {
            get {
                return this.GetPropertyValue<System.Guid>("DBGuid", System.Guid.Empty);
            }
            set {
                this.ViewState["DBGuid"] = value;
            }
        }
        
        protected int ScheduleId {
            get {
                return this.GetPropertyValue<int>("ScheduleId", 0);
            }
            set {
                this.ViewState["ScheduleId"] = value;
            }
        }

        protected int RelationId {
            get {
                return this.GetPropertyValue<int>("RelationId", 0);
            }
            set {
                this.ViewState["RelationId"] = value;
            }
        }

        protected long ExecId {
            get {
                return this.GetPropertyValue<long>("ExecId", 0);
            }
            set {
                this.ViewState["ExecId"] = value;
            }
        }
        
        /// <summary>
        /// This starts at 0 and is set only after the first segment reveals the page size the
        /// service returns.
        /// </summary>
        protected int MaxRecordsPerQuery {
            get {
                return this.GetPropertyValue<int>("MaxRecordsPerQuery", 0);
            }
            set {
                this.ViewState["MaxRecordsPerQuery"] = value;
            }
        }

        protected string Scheduler {
            get {
                return this.GetPropertyValue<string>("Scheduler", "");
            }
            set {
                this.ViewState["Scheduler"] = value;
            }
        }

        /// <summary>
        /// Returns nullValue when the key is absent. Otherwise it unboxes to exactly V, so a value
        /// stored under a different numeric type would throw InvalidCastException.
        /// </summary>
        public V GetPropertyValue<V>(string propertyName, V nullValue) {
            if ((this.ViewState[propertyName] == null)) {
                return nullValue;
            }
            return ((V)(this.ViewState[propertyName]));
        }

        protected void Page_Load(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Page_Load", -2);
                
                // Query and route values are read only on the first request. Postbacks rely on the
                // copies kept in ViewState.
                if ((this.IsPostBack == false)) {
                    // ' Verify the request is for an authenticated user. If not, send user to login screen first.
                    if (string.IsNullOrEmpty(FenleTia.Models.SessionData.FindOrCreateSessionData(this.Request, this.Response, this.User.Identity).IdentityName)) {
                        // Here if we need to log in
                        this.Response.Redirect(this.ResolveClientUrl("~/Account/Login"));
                    }
                    
                    string DbGuidString = Request.QueryString["DBGuid"];
                    System.Guid DBGuidVal = System.Guid.Empty;
                    System.Guid.TryParse(DbGuidString, out DBGuidVal);
                    
                    // Guid.TryParse yields Guid.Empty on failure, which is what sends the lookup
                    // on to the route values.
                    if ((DBGuidVal == System.Guid.Empty)) {
                        // We can also get the value from route values
                        System.Guid.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["DBGuid"]), out DBGuidVal);
                    }
                    
                    DBGuid = DBGuidVal;
                    
                    string JobIdString = Request.QueryString["JobId"];
                    int JobIdVal = 0;
                    int.TryParse(JobIdString, out JobIdVal);
                    
                    // int.TryParse leaves 0 on a missing or bad query value, so the route value is
                    // tried only then. A valid query value of 0 is treated the same as a missing
                    // one.
                    if ((JobIdVal == 0)) {
                        // We can also get the value from route values
                        int.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["JobId"]), out JobIdVal);
                    }
                    
                    // A negative JobId identifies a relation rather than a job. For example,
                    // JobId=-5 gives RelationId 5 and ScheduleId 0, so only one of the two is ever
                    // non-zero.
                    int RelationIdVal = 0;
                    if ((JobIdVal < 0)) {
                        RelationIdVal = -JobIdVal;
                        JobIdVal = 0;
                    }
                    
                    // Jobs have a ScheduleId. Relations have a RelationId. All the Service needs is to see if either is non Zero
                    ScheduleId = JobIdVal;
                    RelationId = RelationIdVal;

                    string ExecIdString = Request.QueryString["ExecId"];
                    long ExecIdVal = 0;

                    long.TryParse(ExecIdString, out ExecIdVal);

                    if (ExecIdVal == 0) {
                        // We can also get the value from route values
                        long.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(Page.RouteData.Values["ExecId"]), out ExecIdVal);
                    }

                    ExecId = ExecIdVal;

                    string SchedulerString = Request.QueryString["Scheduler"];

                    if (string.IsNullOrEmpty(SchedulerString)) {
                        // We can also get the value from route values
                        SchedulerString = SPIMsgManager.cSPI.SPI_StringFromObj(Page.RouteData.Values["Scheduler"]);
                    }

                    Scheduler = SchedulerString;

                    if (SPIMsgManager.cSPI.cSPILog.LogIsActive) {
                        SPIMsgManager.cSPI.cSPILog.InsertMsg((string.Format("Scheduler={0}, ScheduleId={1:n0}, RelationId={2:n0}, ExecId={3:n0}, DBGuid={4}", SchedulerString, JobIdVal, RelationIdVal, ExecIdVal, DBGuidVal)), true, true);
                    }
                    
                    // The scheduler name comes from the request, so it is HTML-encoded before it
                    // goes into the Literal.
                    lblLogHeader.Text = string.Format("Log to display from {0}:", HttpUtility.HtmlEncode(SchedulerString));

                    // Get the list of jobs/relations to choose from the scheduler
                    this.comboJobs.DataBind();

                    // Default is to select the last log from the list
                    this.comboJobs.SelectedIndex = (this.comboJobs.Items.Count - 1);

                    if ((this.comboJobs.SelectedIndex == -1)) {
                        // Seems there are no logs to display
                        ExecIdVal = 0;
                    }
                    else {
                        // Convert the log ID to a usable log number
                        ExecIdVal = Convert.ToInt64(this.comboJobs.SelectedValue);
                    }
                }
                
                return;
            }
            catch (System.Threading.ThreadAbortException) {
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
		}
        
        protected void gridLog_NeedDataSource(object sender, GridNeedDataSourceEventArgs e) {
            int iCallID = 0;
            FenleTia.Models.SessionData SPISession;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_NeedDataSource", -2);

                // Wait for the asynchronous task to finish
                using (ManualResetEvent ReqWait = new ManualResetEvent(false)) {
                    SPISession = FenleTia.Models.SessionData.FindOrCreateSessionData(Request, Response, User.Identity);

                    // We need to use this asynch task so the ExecutionContext Flowing Guard Wrapper does not wrap the ASPLOCALCONTEXT (HttpContext), which will thow on us.
                    Task.Factory.StartNew(() => GetGridData(ReqWait, SPISession));
                    // WaitOne has no timeout, so this relies on GetGridData always calling Set in
                    // its finally block.
                    ReqWait.WaitOne();
                }
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        private void GetGridData(ManualResetEvent ReqWait, FenleTia.Models.SessionData SPISession) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".GetGridData", -2);
                // int.MinValue marks a missing cookie. A cookie that is present but unparsable
                // leaves 0, because TryParse writes 0 when it fails.
                int ZoneOffsetInMinutes = int.MinValue;
                if ((Request.Cookies["ZoneOffsetMinutes"] != null)) {
                    int.TryParse(Request.Cookies["ZoneOffsetMinutes"].Value, out ZoneOffsetInMinutes);
                }

                // A job picked in the combo takes priority over the ExecId passed in with the
                // request. The request value is used only when nothing is selected.
                long LogId = ExecId;
                if (comboJobs.SelectedIndex >= 0) {
                    LogId = Convert.ToInt64(comboJobs.SelectedValue);
                }

                SPIFileIOShared.CommandRequest Command = new SPIFileIOShared.CommandRequest() { CommandType = SPIFileIOShared.CommandRequest.CommandTypes.SPILAgtOpGetLkSchedLogRecs, DBGuid = DBGuid, ExecId = LogId, FolderId = 0, ScheduleId = ScheduleId, PermissionsGranted = SPIEnumLib.SPIEnums.PermissionGrantedFlags.None, RelationId = RelationId, Flags = SPIFileIOShared.CommandRequest.CommandFlags.None, RequestorGroups = String.Join(",", SPISession.GroupsForUser) };

                // The details box sets its bit when checked. The four event-kind boxes below set
                // their bits when unchecked, so each of those bits means "exclude this kind".
                if (this.chkShowDetails.Checked) {
                    Command.Flags |= SPIFileIOShared.CommandRequest.CommandFlags.ShowMatches;
                }

                // An unchecked box adds this bit, asking the service to leave out added-file
                // events.
                if (!(this.chkShowAdds.Checked)) {
                    Command.Flags |= SPIFileIOShared.CommandRequest.CommandFlags.NoAdds;
                }

                if (!(this.chkShowReplaces.Checked)) {
                    Command.Flags |= SPIFileIOShared.CommandRequest.CommandFlags.NoReplaces;
                }

                if (!(this.chkShowDeletes.Checked)) {
                    Command.Flags |= SPIFileIOShared.CommandRequest.CommandFlags.NoDeletes;
                }

                if (!(this.chkShowAlters.Checked)) {
                    Command.Flags |= SPIFileIOShared.CommandRequest.CommandFlags.NoAlters;
                }

                // Without a selected segment the request falls back to segment 1, which starts at
                // record 0.
                int SegmentId = 1;
                if (this.comboSegments.SelectedIndex >= 0) {
                    SegmentId = Convert.ToInt32(this.comboSegments.SelectedValue);
                }

                // Segments are 1-based. With 1,000 records per query, segment 3 starts at record
                // 2,000. On the first load MaxRecordsPerQuery is still 0, so both RangeStart and
                // RangeCount are 0.
                Command.RangeStart = ((SegmentId - 1) * MaxRecordsPerQuery);
                Command.RangeCount = this.MaxRecordsPerQuery;
                // The scheduler is looked up by computer name. An unknown name is raised as an
                // error and shown on the page.
                SPIComServiceSetLib.ComServiceItem Service = FenleTia.Models.AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);

                if (Service == null) {
                    throw new ApplicationException(string.Format("Scheduler={0} was not found. ", Scheduler));
                }

                Service.StatusSendCommand(Command);

                // An error reported by the service is shown, but any records that came back are
                // still bound below.
                if (Command.ExData != null) {
                    WebErrorMessage.Text = Command.ExData.Message;
                }

                // With no records returned, the grid is bound to an empty list rather than null.
                if (Command.LogRecords != null) {
                    List<FenleTia.Models.LogRecordModel> Records = Command.LogRecords.Select(l => new FenleTia.Models.LogRecordModel() { LogRecord = l, TimeZoneOffsetInMinutes = ZoneOffsetInMinutes }).ToList();
                    if (SPIMsgManager.cSPI.cSPILog.LogIsActive) {
                        // Spit all the log records out to the log record
                        foreach (var rec in Records) {
                            SPIMsgManager.cSPI.cSPILog.InsertMsg(rec.ToString(), true, true);
                        }
                    }
                    
                    this.gridLog.DataSource = Records;
                    
                    // If the log holds more records than we got AND we are on the first segment we need to attach any additional segments
                    if(Records.Count < Command.RangeCount && SegmentId == 1) {
                        // This persists in ViewState and sets the page size for every later
                        // segment request. For example, if segment 1 returns 1,000 of 2,500
                        // records, later requests use a RangeCount of 1,000.
                        this.MaxRecordsPerQuery = Records.Count;
                        this.panelSegments.Visible = true;
                        panelSegments2.Visible = panelSegments.Visible;

                        this.lblRecordCount.Text = string.Format("There are {0:n0} records in this log.", Command.RangeCount);
                        // The number of segments based on total count
                        int SegCount = ((Command.RangeCount - 1) / this.MaxRecordsPerQuery) + 1;

                        // Create a combo for the number of segments we expect
                        this.comboSegments.Items.Clear();

                        for (int SegIdx = 1; SegIdx <= SegCount; SegIdx++) {
                            RadComboBoxItem item = new RadComboBoxItem(string.Format("{0:n0} of {1:n0}", SegIdx, SegCount), SegIdx.ToString());

                            this.comboSegments.Items.Add(item);
                        }

                        this.comboSegments.SelectedIndex = 0;
                    }
                }
                else {
                    this.gridLog.DataSource = new List<FenleTia.Models.LogRecordModel>();
                }
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                WebErrorMessage.Text = "An unexpected error occurred. "
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex);
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
                // Set runs in finally so the request thread waiting in gridLog_NeedDataSource
                // resumes even when the service call or record mapping throws.
                ReqWait.Set();
            }
        }

        protected void btnExportExcel_Click(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportExcel_Click", -2);
                // The icon and multi-line time columns are swapped for the single-line time column
                // and the export-specific description, because a spreadsheet cannot show images or
                // the on-screen layout.
                this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                this.gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                this.gridLog.MasterTableView.ExportToExcel();
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        protected void btnExportWord_Click(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportWord_Click", -2);
                // Word export only hides the icon column and keeps the on-screen description and
                // time columns.
                this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                this.gridLog.MasterTableView.ExportToWord();
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        protected void btnExportPDF_Click(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportPDF_Click", -2);
                this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                this.gridLog.MasterTableView.ExportToPdf();
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        protected void btnExportCSV_Click(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportCSV_Click", -2);
                // CSV gets the same column swap as Excel, giving one plain text value per cell.
                this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                this.gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                this.gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                this.gridLog.MasterTableView.ExportToCSV();
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        protected void btnRefresh_Click(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnRefresh_Click", -2);
                // Rebind raises NeedDataSource, which re-reads the filters, the selected job and
                // the selected segment.
                this.gridLog.Rebind();
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }

        protected void comboJobs_DataBinding(object sender, System.EventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".comboJobs_DataBinding", -2);

                // Wait for the asynchronous task to finish
                using (ManualResetEvent ReqWait = new ManualResetEvent(false)) {
                    // We need to use this asynch task so the ExecutionContext Flowing Guard Wrapper does not wrap the ASPLOCALCONTEXT (HttpContext), which will thow on us
                    Task.Factory.StartNew(() => GetJobsList(ReqWait));
                    // This blocks until GetJobsList calls Set, so comboJobs.DataSource is assigned
                    // before data binding continues.
                    ReqWait.WaitOne();
                }

                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        private void GetJobsList(ManualResetEvent ReqWait) {
            int iCallID = 0;

            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".GetJobsList", -2);

                // int.MinValue marks a missing cookie, while a present but unparsable cookie gives
                // 0. The value travels with each job entry for local time display.
                int ZoneOffsetInMinutes = int.MinValue;
                if ((Request.Cookies["ZoneOffsetMinutes"] != null)) {
                    int.TryParse(Request.Cookies["ZoneOffsetMinutes"].Value, out ZoneOffsetInMinutes);
                }

                SPIFileIOShared.CommandRequest Command = new SPIFileIOShared.CommandRequest() { CommandType = SPIFileIOShared.CommandRequest.CommandTypes.SPILAgtOpGetLkComputerJobLkRelnExecutions, DBGuid = DBGuid, FolderId = 0, ScheduleId = ScheduleId, PermissionsGranted = SPIEnumLib.SPIEnums.PermissionGrantedFlags.None, RelationId = RelationId, NodeId = 0, Flags = SPIFileIOShared.CommandRequest.CommandFlags.None };
                    // This only supports one computer
                SPIComServiceSetLib.ComServiceItem Service = FenleTia.Models.AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);

                if (Service == null) {
                    throw new ApplicationException(string.Format("Scheduler={0} was not found. ", Scheduler));
                }

                Service.StatusSendCommand(Command);

                if ((Command.ExData != null)) {
                    WebErrorMessage.Text = Command.ExData.Message;
                }

                List<FenleTia.Models.JobListModel> JobList = new List<FenleTia.Models.JobListModel>();

                if (!string.IsNullOrEmpty(Command.CommandText)) {
                    // The service returns one execution per line. Each line is tab-separated as
                    // name, schedule flags, event time, exec id, relation id and schedule id.
                    // Lines with fewer than six fields are skipped.
                    string[] JobStrings = Command.CommandText.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var str in JobStrings) {
                        if (!string.IsNullOrEmpty(str)) {
                            var strs = str.Split('\t');

                            if (strs.Length >= 6) {
                                // Conversion uses the server's current culture. One malformed
                                // field throws, the catch below handles it, and no list is bound.
                                var job = new FenleTia.Models.JobListModel() { JobName = strs[0], SchedFlags = Convert.ToInt32(strs[1]), EventTime = Convert.ToDateTime(strs[2]), ExecId = Convert.ToInt64(strs[3]), RelationId = Convert.ToInt32(strs[4]), ScheduleId = Convert.ToInt32(strs[5]), TimeZoneOffsetInMinutes = ZoneOffsetInMinutes };
                                JobList.Add(job);
                            }
                        }
                    }
                }

                // Binding an empty list leaves the combo with no items, and Page_Load then treats
                // that as no logs to display.
                comboJobs.DataSource = JobList;
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
                // Set runs in finally so comboJobs_DataBinding is released whether or not the job
                // list loaded.
                ReqWait.Set();
            }
        }
        
        protected void gridLog_BiffExporting(object sender, Telerik.Web.UI.GridBiffExportingEventArgs e) {
            int iCallID = 0;
            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_BiffExporting", -2);
                // Row 1 is the header row of the exported sheet.
                e.ExportStructure.Tables[0].Rows[1].Style.Font.Bold = true;
                int DateColNum = 0;
                // The export structure is 1-based, and row 1 holds the column headers. The loop
                // widens every column and records which column is headed "Local Time".
                for (int ColIdx = 1; ColIdx <= e.ExportStructure.Tables[0].Columns.Count; ColIdx++) {
                    e.ExportStructure.Tables[0].Columns[ColIdx].Width *= 2;
                    if (e.ExportStructure.Tables[0].Cells[ColIdx, 1].Text == "Local Time") {
                        DateColNum = ColIdx;
                    }
                }
                for (int RecIdx = 1; RecIdx <= e.ExportStructure.Tables[0].Rows.Count; RecIdx++) {
                    // Applies the date format to every row of the column found above, including
                    // the header row.
                    e.ExportStructure.Tables[0].Cells[DateColNum, RecIdx].Format = "M/d/yyyy h:mm:ss AM/PM";
                }
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }

        protected void gridLog_ItemCommand(object sender, GridCommandEventArgs e) {
            int iCallID = 0;

            try {
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_ItemCommand", -2);

                // This mirrors the column swaps of the export buttons for exports started from the
                // grid's own command items.
                if (e.CommandName == "ExportToCsv") {
                    this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                    this.gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                }
                else if (e.CommandName == "ExportToExcel") {
                    this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                    this.gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                    this.gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                }
                else if (e.CommandName == "ExportToPdf" || e.CommandName == "ExportToWord") {
                    this.gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                }
                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
        
        protected void comboJobs_SelectedIndexChanged(object sender, Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs e) {
            int iCallID = 0;
            try {
                // Say this is on the first segment
                iCallID = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".comboJobs_SelectedIndexChanged", -2);
                // A different job starts again at one segment. This keeps a segment number from
                // the previous log from being applied to the new one and lets the first-segment
                // branch in GetGridData rebuild the list.
                panelSegments.Visible = false;
                panelSegments2.Visible = panelSegments.Visible;
                this.comboSegments.Items.Clear();
                // A single "1 of 1" entry makes the next request ask for segment 1.
                RadComboBoxItem item = new RadComboBoxItem("1 of 1", "1");

                this.comboSegments.Items.Add(item);

                this.comboSegments.SelectedIndex = 0;
                this.lblRecordCount.Text = "";

                return;
            }
            catch (Exception ex) {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                this.WebErrorMessage.Text = ("An unexpected error occurred. " 
                            + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex));
            }
            finally {
                SPIMsgManager.cSPI.SPI_RoutinePop(iCallID);
            }
        }
    }
}
