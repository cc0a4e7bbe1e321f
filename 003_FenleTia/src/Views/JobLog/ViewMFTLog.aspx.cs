/*
 * Shows the transfer log of one run of a scheduled job, read from a remote scheduler agent. On the
 * first request, Page_Load takes the database, job, run and scheduler identifiers from the query
 * string or route data and keeps them in ViewState. It then binds the run list, whose DataBinding
 * handler fetches the runs from the agent. The grid's NeedDataSource handler fetches the chosen
 * run's records one segment at a time, using the filter checkboxes. Both agent calls run on a
 * background task while the request thread waits on a ManualResetEvent. The export handlers swap
 * in plain-text columns before Telerik writes Excel, CSV, Word or PDF.
 */
using SPICommonLib4;
using SPIEnumLib;
using SPIFileIOShared;
using FenleTia.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web.UI.WebControls;
using Telerik.Web.UI;
using LogRecordModel = FenleTia.Models.LogRecordModel;

namespace FenleTia.Views.JobLog
{
    /// <summary>
    /// Page code-behind whose state lives in ViewState-backed properties. The controls below are
    /// bound to the markup by their names.
    /// </summary>
    public class ViewMFTLog : System.Web.UI.Page
    {
        /// <summary>
        /// Prefix for the names pushed onto the SPIMsgManager routine stack. Each handler pushes
        /// one and pops it in its finally block.
        /// </summary>
        static string ModuleName = "ViewMFTLog";

        /// <summary>
        /// Control references set by ASP.NET from the markup. They are null until the page's
        /// control tree is built.
        /// </summary>
        protected RadAjaxManagerProxy RadAjaxManagerProxy1;
        protected Panel panelPage;
        protected Literal lblLogHeader;
        protected RadComboBox comboJobs;
        protected CheckBox chkShowDetails;
        protected CheckBox chkShowAdds;
        protected CheckBox chkShowReplaces;
        protected CheckBox chkShowDeletes;
        protected CheckBox chkShowAlters;
        protected RadButton btnRefresh;
        protected Panel panelSegments;
        protected Panel panelSegments2;
        protected Literal lblRecordCount;
        protected RadComboBox comboSegments;
        protected FenleTia.Controls.WebErrorMessage WebErrorMessage;
        protected RadGrid gridLog;
        protected RadButton btnExportExcel;
        protected RadButton btnExportCSV;

        /// <summary>
        /// Each of these properties reads ViewState with a default for when the key is absent, so
        /// values set on the first request survive postbacks. DBGuid stays Guid.Empty when no valid
        /// identifier was passed.
        /// </summary>
        protected Guid DBGuid { get => GetPropertyValue("DBGuid",Guid.Empty); set => ViewState["DBGuid"] = value; }
        protected int ScheduleId { get => GetPropertyValue("ScheduleId", 0); set => ViewState["ScheduleId"] = value; }
        protected int RelationId { get => GetPropertyValue("RelationId", 0); set => ViewState["RelationId"] = value; }
        protected long ExecId { get => GetPropertyValue("ExecId", 0L); set => ViewState["ExecId"] = value; }

        /// <summary>
        /// Page size used for segment requests. It stays 0 until GetGridData sets it from the size
        /// of the first segment returned.
        /// </summary>
        protected int MaxRecordsPerQuery { get => GetPropertyValue("MaxRecordsPerQuery", 0); set => ViewState["MaxRecordsPerQuery"] = value; }

        protected string Scheduler { get => GetPropertyValue("Scheduler", ""); set => ViewState["Scheduler"] = value; }

    /// <summary>
    /// Returns nullValue when the key is missing. Otherwise it does a direct unboxing cast, so the
    /// stored object must be exactly of type V; an int stored under a key read as long would throw.
    /// </summary>
    public V GetPropertyValue<V>(string propertyName, V nullValue)
        {
            if (ViewState[propertyName] == null)
            {
                return nullValue;
            }
            return (V)ViewState[propertyName];
        }

        /// <summary>
        /// Runs all setup only on the first GET. Postbacks rely on the ViewState properties and the
        /// control state saved by that first pass.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Page_Load");
                if (!IsPostBack)
                {
                    // Response.Redirect ends the response by throwing ThreadAbortException. The
                    // first catch below swallows it, so a redirect is not reported as an error.
                    if (string.IsNullOrEmpty(SessionData.FindOrCreateSessionData(Request, Response, User.Identity).IdentityName))
                    {
                        Response.Redirect(ResolveClientUrl("~/Account/Login"));
                    }

                    // Each identifier is read first from the query string and then, if that gives
                    // the empty or zero value, from route data. A failed TryParse leaves the
                    // default, so bad text acts like absent text.
                    string dbguidstr = Request.QueryString["DBGuid"];
                    Guid gDBGuid = Guid.Empty;
                    Guid.TryParse(dbguidstr, out gDBGuid);
                    if (gDBGuid == Guid.Empty)
                    {
                        Guid.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["DBGuid"]), out gDBGuid);
                    }
                    DBGuid = gDBGuid;

                    string jobidstr = Request.QueryString["JobId"];
                    int jobId = 0;                    
                    int.TryParse(jobidstr, out jobId);
                    if (jobId == 0)
                    {
                        int.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["JobId"]), out jobId);
                    }
                    int relationId = 0;
                    // A negative JobId stands for a relation rather than a schedule. For example,
                    // JobId=-12 gives RelationId 12 and ScheduleId 0.
                    if (jobId < 0)
                    {
                        relationId = -jobId;
                        jobId = 0;
                    }
                    ScheduleId = jobId;                    
                    RelationId = relationId;

                    string execidstr = Request.QueryString["ExecId"];
                    long execId = 0;
                    long.TryParse(execidstr, out execId);
                    if (execId==0)
                    {
                        long.TryParse(SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["ExecId"]), out execId);
                    }
                    ExecId = execId;


                    string scheduler = Request.QueryString["Scheduler"];
                    if (string.IsNullOrEmpty(scheduler))
                    {
                        scheduler = SPIMsgManager.cSPI.SPI_StringFromObj(this.Page.RouteData.Values["Scheduler"]);
                    }
                    Scheduler = scheduler;
                    
                    // Logs the resolved identifiers, with numbers in thousands format, only when
                    // the SPI log is active.
                    if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                    {
                        SPIMsgManager.cSPI.cSPILog.InsertMsg($"Scheduler={scheduler}, ScheduleId={jobId:n0}, RelationId={relationId:n0}, ExecId={execId:n0}, DBGuid={gDBGuid.ToString()}", true, true);
                    }

                    // figure out the display
                    lblLogHeader.Text = $"Log to display from {Server.HtmlEncode(scheduler)}:";


                    // query for the list of jobs (with the associated cookie)                    
                    comboJobs.DataBind();
                    // DataBind raises the combo's DataBinding event, which fills its DataSource on
                    // a background task. Selecting the last item picks the final entry of the
                    // returned run list. With no items, SelectedIndex becomes -1.
                    comboJobs.SelectedIndex = comboJobs.Items.Count - 1;

                    if (comboJobs.SelectedIndex == -1)
                    {
                        execId = 0;
                    }
                    else
                    {
                        execId = Convert.ToInt64(comboJobs.SelectedValue);
                    }
                }
            }
            catch (System.Threading.ThreadAbortException) { }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        /// <summary>
        /// Builds the grid's data source. It runs the work on a task and blocks until GetGridData
        /// signals, so the grid's DataSource is assigned before this handler returns.
        /// </summary>
        protected void gridLog_NeedDataSource(object sender, GridNeedDataSourceEventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_NeedDataSource");
                using (ManualResetEvent ReqWait = new ManualResetEvent(false))
                {
                    // Session data is resolved here, on the request thread, and handed to the task
                    // instead of being looked up inside it.
                    SessionData SPISession = SessionData.FindOrCreateSessionData(Request, Response, User.Identity);
                    // Issue #50887 we need to use a backgroud thread for a reason I don't fully understand and don't wnat to
                    Task.Factory.StartNew(() =>
                    {
                        GetGridData(ReqWait,SPISession);
                    });
                    // Waits with no timeout. It relies on GetGridData setting the event in its
                    // finally block, on success or failure.
                    ReqWait.WaitOne();
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }

        }



        /// The reason this is moved into a seperate thread is the settings updated by the "ServiceSet.SentStatusCommand" get SessionSet.  
        /// Telerik uses thread local variables and generates an error if you do it from the main thread.  
        /// I'm not sure why the main thread is marked as not having a session set, but this seems to work
        private void GetGridData(ManualResetEvent ReqWait, SessionData SPISession)
        {
            // Reads the data source for the grid. It must always set ReqWait, because the caller
            // waits on it.
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".GetGridData");

                // int.MinValue marks a missing ZoneOffsetMinutes cookie. If the cookie exists but
                // does not parse, TryParse sets the value to 0, so the offset becomes 0 rather
                // than int.MinValue.
                int ZoneOffsetInMinutes = int.MinValue;
                if (Request.Cookies["ZoneOffsetMinutes"] != null)
                {
                    int.TryParse(Request.Cookies["ZoneOffsetMinutes"].Value, out ZoneOffsetInMinutes);
                }

                // A selected run in the combo overrides the ExecId from the URL. For example, if
                // the URL says 5 and the selected item's value is 9, run 9 is queried.
                long execId = ExecId;
                if (comboJobs.SelectedIndex>=0)
                {
                    execId = System.Convert.ToInt64(comboJobs.SelectedValue);                    
                }

                // query for the log
                CommandRequest cmdReq = new CommandRequest()
                {
                    CommandType = CommandRequest.CommandTypes.MFTLogSelect,
                    DBGuid = DBGuid,
                    ExecId = execId,
                    FolderId = 0,
                    ScheduleId = ScheduleId,
                    PermissionsGranted = SPIEnums.PermissionGrantedFlags.None,
                    RelationId = RelationId,
                    Flags = CommandRequest.CommandFlags.None,
                    RequestorGroups = string.Join(",", SPISession.GroupsForUser),
                };
                // The detail box adds a ShowMatches flag. Each unchecked event-type box adds an
                // exclusion flag, so with all boxes checked and details off the flags stay None.
                if (this.chkShowDetails.Checked)
                {
                    cmdReq.Flags |= CommandRequest.CommandFlags.ShowMatches;
                }
                if (!chkShowAdds.Checked)
                {
                    cmdReq.Flags |= CommandRequest.CommandFlags.NoAdds;
                }
                if (!chkShowReplaces.Checked)
                {
                    cmdReq.Flags |= CommandRequest.CommandFlags.NoReplaces;
                }
                if (!chkShowDeletes.Checked)
                {
                    cmdReq.Flags |= CommandRequest.CommandFlags.NoDeletes;
                }
                if (!chkShowAlters.Checked)
                {
                    cmdReq.Flags |= CommandRequest.CommandFlags.NoAlters;
                }

                // Segments are numbered from 1. Segment 3 with MaxRecordsPerQuery 500 requests
                // RangeStart 1000 and RangeCount 500. On the first bind MaxRecordsPerQuery is
                // still 0, so both values are 0.
                int segment = 1;
                if (comboSegments.SelectedIndex >= 0)
                {
                    segment = System.Convert.ToInt32(comboSegments.SelectedValue);
                }

                cmdReq.RangeStart = (segment - 1) * MaxRecordsPerQuery;
                cmdReq.RangeCount = MaxRecordsPerQuery;

                // find the right sending agent in the gui service set
                var agentService = AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);
                if (agentService == null)
                {
                    throw new ApplicationException($"Scheduler={Scheduler} was not found. ");
                }
                // StatusSendCommand fills fields of cmdReq in place. The code reads ExData,
                // LogRecords and a RangeCount that it then treats as the total record count.
                agentService.StatusSendCommand(cmdReq);

                // An error reported by the agent is shown but does not stop processing of any
                // records that came back.
                if (cmdReq.ExData != null)
                {
                    WebErrorMessage.Text = cmdReq.ExData.Message;
                }

                if (cmdReq.LogRecords != null)
                {
                    // Wraps each record with the browser's zone offset so the model can present
                    // local times. When logging is active, each wrapped record is also written to
                    // the SPI log.
                    var results = cmdReq.LogRecords.Select(l => { return new LogRecordModel() { LogRecord = l, TimeZoneOffsetInMinutes = ZoneOffsetInMinutes }; }).ToList();
                    if(SPIMsgManager.cSPI.cSPILog.LogIsActive)
                    {
                        foreach(var record in results)
                        {
                            SPIMsgManager.cSPI.cSPILog.InsertMsg(record.ToString(),true,true);
                        }
                    }

                    gridLog.DataSource = results;
                    // Compares the returned count with RangeCount as reported back by the agent,
                    // and only on segment 1. The first page size becomes the page size from then
                    // on. For example, 1200 total records and 500 returned give MaxRecordsPerQuery
                    // 500 and (1199 / 500) + 1 = 3 segments, listed as "1 of 3" to "3 of 3" with
                    // values 1 to 3.
                    if (results.Count < cmdReq.RangeCount && segment == 1)
                    {
                        MaxRecordsPerQuery = results.Count;
                        panelSegments.Visible = true;
                        panelSegments2.Visible = panelSegments.Visible;
                        lblRecordCount.Text = $"There are {cmdReq.RangeCount:n0} records in this log.";
                        int segmentCount = ((cmdReq.RangeCount - 1) / MaxRecordsPerQuery) + 1;
                        comboSegments.Items.Clear();
                        for (int i = 1; i <= segmentCount; i++)
                        {
                            RadComboBoxItem newItem = new RadComboBoxItem($"{i:n0} of {segmentCount:n0}", i.ToString());
                            comboSegments.Items.Add(newItem);
                        }
                        comboSegments.SelectedIndex = 0;
                    }
                }
                else
                {
                    // With no records returned the grid gets an empty list, so it shows no rows
                    // instead of keeping old data.
                    gridLog.DataSource = new List<LogRecordModel>();
                }

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); ReqWait.Set(); }
        }



        /// <summary>
        /// Before exporting, hides the icon column and swaps the multi-line time and description
        /// columns for their single-line export forms. The visibility changes must come before
        /// ExportToExcel for them to appear in the file.
        /// </summary>
        protected void btnExportExcel_Click(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportExcel_Click");

                gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                gridLog.MasterTableView.ExportToExcel();

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

    /// <summary>
    /// Word and PDF exports only drop the icon column and keep the on-screen time and description
    /// columns.
    /// </summary>
    protected void btnExportWord_Click(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportWord_Click");

                gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                gridLog.MasterTableView.ExportToWord();

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        protected void btnExportPDF_Click(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportPDF_Click");

                gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                gridLog.MasterTableView.ExportToPdf();

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        /// <summary>
        /// Applies the same column swap as the Excel export before writing CSV.
        /// </summary>
        protected void btnExportCSV_Click(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnExportCSV_Click");

                gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                gridLog.MasterTableView.ExportToCSV();

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        /// <summary>
        /// Rebind makes the grid raise NeedDataSource again. The query therefore uses the current
        /// checkboxes, run and segment selection.
        /// </summary>
        protected void btnRefresh_Click(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnRefresh_Click");
                gridLog.Rebind();

            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }


        /// <summary>
        /// Runs when comboJobs.DataBind is called and follows the same task-and-wait pattern as the
        /// grid. GetJobsList sets comboJobs.DataSource before this handler returns.
        /// </summary>
        protected void comboJobs_DataBinding(object sender, EventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".comboJobs_DataBinding");
                using (ManualResetEvent ReqWait = new ManualResetEvent(false))
                {
                    // Issue #50887 we need to use a backgroud thread for a reason I don't fully understand and don't wnat to
                    Task.Factory.StartNew(() =>
                    {
                        GetJobsList(ReqWait);
                    });
                    ReqWait.WaitOne();
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        /// <summary>
        /// Asks the agent for the list of runs for the schedule or relation and turns its text
        /// reply into JobListModel items. ReqWait is set in finally so the waiting caller always
        /// resumes.
        /// </summary>
        private void GetJobsList(ManualResetEvent ReqWait)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".GetJobsList");

                // first decode the zone offset into something useful
                int ZoneOffsetInMinutes = int.MinValue;
                if (Request.Cookies["ZoneOffsetMinutes"] != null)
                {
                    int.TryParse(Request.Cookies["ZoneOffsetMinutes"].Value, out ZoneOffsetInMinutes);
                }

                // query for the list of jobs (with the associated cookie)
                CommandRequest cmdReq = new CommandRequest()
                {
                    CommandType = CommandRequest.CommandTypes.MFTListSelect,
                    DBGuid = DBGuid,
                    FolderId = 0,
                    ScheduleId = ScheduleId,
                    PermissionsGranted = SPIEnums.PermissionGrantedFlags.None,
                    RelationId = RelationId,
                    NodeId = 0,
                    Flags = CommandRequest.CommandFlags.None
                };

                var agentService = AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler);
                if (agentService == null)
                {
                    throw new ApplicationException($"Scheduler={Scheduler} was not found. ");
                }
                agentService.StatusSendCommand(cmdReq);

                if (cmdReq.ExData != null)
                {
                    WebErrorMessage.Text = cmdReq.ExData.Message;
                }

                List<JobListModel> joblist = new List<JobListModel>();
                // The reply is one run per line, split on Environment.NewLine, with tab-separated
                // fields. In order these are name, schedule flags, event time, exec id, relation
                // id and schedule id. Lines with fewer than six fields are skipped and extra
                // fields are ignored.
                if (!string.IsNullOrEmpty(cmdReq.CommandText))
                {
                    string[] delimiters = { Environment.NewLine };
                    foreach (var line in cmdReq.CommandText.Split(delimiters, StringSplitOptions.RemoveEmptyEntries))
                    {
                        if (!string.IsNullOrEmpty(line))
                        {
                            var items = line.Split('\t');
                            if (items.Length >= 6)
                            {
                                // Convert throws on a field that does not parse. The exception
                                // jumps to the catch before the DataSource assignment below, so
                                // the combo gets no list from that reply.
                                JobListModel model = new JobListModel()
                                {
                                    JobName = items[0],
                                    SchedFlags = Convert.ToInt32(items[1]),
                                    EventTime = Convert.ToDateTime(items[2]),
                                    ExecId = Convert.ToInt64(items[3]),
                                    RelationId = Convert.ToInt32(items[4]),
                                    ScheduleId = Convert.ToInt32(items[5]),
                                    TimeZoneOffsetInMinutes = ZoneOffsetInMinutes
                                };
                                joblist.Add(model);
                            }
                        }
                    }
                }

                comboJobs.DataSource = joblist;
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); ReqWait.Set(); }
        }

        /// <summary>
        /// Adjusts the Excel export structure, whose tables, rows, columns and cells are indexed
        /// from 1. It bolds row 1 and doubles every column width.
        /// </summary>
        protected void gridLog_BiffExporting(object sender, GridBiffExportingEventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_BiffExporting");

                e.ExportStructure.Tables[0].Rows[1].Style.Font.Bold = true;

                int EventTimeLocalColIdx = 0;
                for (int col = 1; col <= e.ExportStructure.Tables[0].Columns.Count; col++)
                {
                    e.ExportStructure.Tables[0].Columns[col].Width = e.ExportStructure.Tables[0].Columns[col].Width * 2;
                    // Finds the column whose row-1 text is "Local Time" and applies a date-time
                    // display format to each of its cells, row 1 included. If no header matches,
                    // the index stays 0.
                    if (e.ExportStructure.Tables[0].Cells[col,1].Text == "Local Time")
                    {
                        EventTimeLocalColIdx = col;
                    }
                }
                for (int row = 1; row <= e.ExportStructure.Tables[0].Rows.Count; row++)
                {
                    e.ExportStructure.Tables[0].Cells[EventTimeLocalColIdx, row].Format = "M/d/yyyy h:mm:ss AM/PM";
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }

        /// <summary>
        /// Applies the same column changes as the export buttons when an export is started through
        /// a grid command. This keeps both ways of exporting consistent.
        /// </summary>
        protected void gridLog_ItemCommand(object sender, GridCommandEventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".gridLog_ItemCommand");

                if (e.CommandName == "ExportToCsv")
                {
                    gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                    gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                }
                else if (e.CommandName == "ExportToExcel")
                {
                    gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventTimeMultiLine").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventTime").Visible = true;
                    gridLog.MasterTableView.GetColumn("EventDesc").Visible = false;
                    gridLog.MasterTableView.GetColumn("EventDescForExport").Visible = true;
                }
                else if (e.CommandName == "ExportToPdf" || e.CommandName == "ExportToWord")
                {
                    gridLog.MasterTableView.GetColumn("EventIconPath").Visible = false;
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }

        }

        /// <summary>
        /// Choosing another run resets paging to a single "1 of 1" segment and hides the segment
        /// panels. The next grid query then asks for segment 1 and can rebuild the segment list
        /// from that run's total.
        /// </summary>
        protected void comboJobs_SelectedIndexChanged(object sender, RadComboBoxSelectedIndexChangedEventArgs e)
        {
            int nSPI = 0;
            try
            {
                nSPI = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".comboJobs_SelectedIndexChanged");
                panelSegments.Visible = false;
                panelSegments2.Visible = panelSegments.Visible;
                comboSegments.Items.Clear();
                RadComboBoxItem newItem = new RadComboBoxItem("1 of 1", "1");
                comboSegments.Items.Add(newItem);
                comboSegments.SelectedIndex = 0;
                lblRecordCount.Text = "";
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex);
                WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
            }
            finally { SPIMsgManager.cSPI.SPI_RoutinePop(nSPI); }
        }
    }
}
