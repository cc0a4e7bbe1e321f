/*
 * Keeps one process-wide table of job status models, keyed by each job's EntKey, and pushes
 * changes in it to SignalR clients. Static entry points insert, refresh or remove entries. Each
 * change is sent to the connections the job model groups into four lists, and the list a
 * connection sits in sets the CanStart and CanStop flags it receives. Client-invoked hub methods
 * return the jobs a caller may view, replay them to that one connection after a short delay, and
 * forward start and stop requests to AgentAccess only when the caller's connection is in a list
 * that allows them. Every touch of the table goes through the single m_LockUpdates mutex.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNet.SignalR;
using Microsoft.AspNet.SignalR.Hubs;
using Microsoft.CSharp.RuntimeBinder;
using SPICommonLib4;
using SPIEnumLib;
using FenleTia.Models;
using SPIFileIOShared;
using SPIStatusMonLib;
using static SPIMsgManager;

namespace FenleTia.Hubs
{
    /// <summary>
    /// SignalR creates a new hub instance for each call, so the job table, the lock and the module
    /// name are static and shared by all calls and connections.
    /// </summary>
    [HubName("JobStatusHub")]
    public class JobStatusHub : Hub
    {
        /// <summary>
        /// Prefix for the routine names that each method pushes on the trace stack, such as
        /// "JobStatusHub.AddJobStatus".
        /// </summary>
        static string ModuleName = "JobStatusHub";
        /// <summary>
        /// Plain Dictionary keyed by JobStatusItem.EntKey; every read and write of it in this class
        /// happens while m_LockUpdates is held.
        /// </summary>
        static Dictionary<string, JobStatusItemModel> AllJobs = new Dictionary<string, JobStatusItemModel>();
        /// <summary>
        /// Taken through "using (new SPIMutexWait(...))" so it is released when the block ends.
        /// AddJobStatus calls RefreshJobStatus while holding it, so the same thread acquires it a
        /// second time there.
        /// </summary>
        static SPIMutexTraced m_LockUpdates = new SPIMutexTraced("m_LockUpdates");

        /// <summary>
        /// Fetched from GlobalHost on each access, so static methods, which have no hub instance,
        /// can still reach the connected clients.
        /// </summary>
        public static IHubContext Ctx => GlobalHost.ConnectionManager.GetHubContext<JobStatusHub>();

        /// <summary>
        /// Send data for this job to all clients that are subscribed to the job
        /// </summary>
        /// <param name="JobStatus"></param>
        /// <param name="IsNewJob"></param>
        static void RefreshJobStatus(JobStatusItem JobStatus, bool IsNewJob)
        {
            // Starts at 0 so the finally block has a value to pass to SPI_RoutinePop even when the
            // push itself throws.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".RefreshJobStatus", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    string key = JobStatus.EntKey;
                    JobStatusItemModel jobModel;
                    // Only jobs already in the table are refreshed and sent. An unknown key does
                    // nothing, so a job has to go through AddJobStatus first.
                    if (AllJobs.TryGetValue(key, out jobModel))
                    {
                        // Copies the incoming status into the stored model before it is sent, so
                        // clients receive the new values.
                        jobModel.Refresh(JobStatus);

                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("Refreshing job for key={0}, AllJobs.Count={1:n0}, IsNewJob={2}", key, AllJobs.Count, IsNewJob));

                        //send the job
                        SendUpdateToClient(jobModel, IsNewJob);
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Send update to all connections that are subscribed to the job
        /// </summary>
        /// <param name="JobModel"></param>
        static void SendUpdateToClient(JobStatusItemModel JobModel, bool IsNewJob)
        {
            //get channel info
            var ListViewStartStop = JobModel.GetConnectionsViewStartStop();
            // Each of the four lists is read from the job model, and each list is sent its own
            // pair of start and stop flags.
            var ListViewStart = JobModel.GetConnectionsViewStart();
            var ListViewStop = JobModel.GetConnectionsViewStop();
            var ListOnlyView = JobModel.GetConnectionsOnlyView();

            // When no connection is subscribed in any list, only a log line is written and nothing
            // is sent.
            if (ListViewStartStop.Count == 0 && ListViewStart.Count == 0 && ListViewStop.Count == 0 && ListOnlyView.Count == 0)
            {
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg("SendUpdateToClient has no subscribers for: " + JobModel.ToString());

                return;
            }

            if (cSPI.cSPILog.LogIsActive)
                cSPI.cSPILog.InsertMsg("SendUpdateToClient: " + JobModel.ToString());

            //access type
            bool CanStart = JobModel.JobType != SPIEnumLib.SPIEnums.SyncObjectTypes.Schedule;
            // Both flags depend only on the job type. A Schedule job gives CanStart = CanStop =
            // false, and any other type gives true for both, before each list masks out the flags
            // it does not allow.
            bool CanStop = CanStart;

            //send data
            if (ListViewStartStop.Count > 0)
            {
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("CanStart={0}, CanStop={1}, IsNewJob={2}, ListViewStartStop=", CanStart, CanStop, IsNewJob) + string.Join(", ", ListViewStartStop));

                // updateJob is a dynamic client call, so the JavaScript handler must carry exactly
                // this name. Here, for a non-Schedule job, these connections get (job, true,
                // true).
                Ctx.Clients.Clients(ListViewStartStop).updateJob(JobModel, CanStart, CanStop);
            }

            if (ListViewStart.Count > 0)
            {
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("CanStart={0}, CanStop={1}, ListViewStart=", CanStart, false) + string.Join(", ", ListViewStart));

                // Start-only connections always receive CanStop = false, whatever the job type.
                Ctx.Clients.Clients(ListViewStart).updateJob(JobModel, CanStart, false);
            }

            if (ListViewStop.Count > 0)
            {
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("CanStart={0}, CanStop={1}, ListViewStop=", false, CanStop) + string.Join(", ", ListViewStop));

                // Stop-only connections always receive CanStart = false, so a non-Schedule job
                // arrives as (job, false, true).
                Ctx.Clients.Clients(ListViewStop).updateJob(JobModel, false, CanStop);
            }

            if (ListOnlyView.Count > 0)
            {
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("CanStart={0}, CanStop={1}, ListOnlyView=", false, false) + string.Join(", ", ListOnlyView));

                // View-only connections get the data with both flags false.
                Ctx.Clients.Clients(ListOnlyView).updateJob(JobModel, false, false);
            }
        }

        /// <summary>
        /// Add a job status object
        /// </summary>
        /// <param name="JobStatus"></param>
        public static void AddJobStatus(JobStatusItem JobStatus)
        {
            // Inserts a new job or updates an existing one, decides whether connection permissions
            // must be recomputed, and then sends the refreshed job, all under one hold of the
            // lock.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".AddJobStatus", -2);
                string key = JobStatus.EntKey;
                JobStatusItemModel jobModel = null;

                using (new SPIMutexWait(m_LockUpdates))
                {
                    bool IsNewJob = false;
                    bool IsUpdatePermissions = false;

                    // For an existing key the model is kept, and only the permission comparison
                    // runs here. The new values are applied later by RefreshJobStatus.
                    if (AllJobs.TryGetValue(key, out jobModel))
                    {
                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("Updating existing job for Key={0}, AllJobs.Count={1:n0}", key, AllJobs.Count));

                        //if these aren't equal then we need to update all of the permissions for the update connections later
                        if (JobStatus.GroupPermissions != null)
                        {
                            // An incoming null permission set never triggers a recompute. It does
                            // trigger one when the stored set is null or holds a different number
                            // of entries.
                            if (jobModel.BoundItem.GroupPermissions == null)
                                IsUpdatePermissions = true;
                            else if (jobModel.BoundItem.GroupPermissions.Count != JobStatus.GroupPermissions.Count)
                                IsUpdatePermissions = true;
                            else
                            {
                                // Keys and values are compared position by position. For example,
                                // {A:1, B:2} against {B:2, A:1} differs at i = 0 (A vs B) and
                                // counts as a change even though the entries are the same.
                                for (int i = 0; i < JobStatus.GroupPermissions.Count; i++)
                                {
                                    if (JobStatus.GroupPermissions.Keys.ElementAtOrDefault(i) != jobModel.BoundItem.GroupPermissions.Keys.ElementAtOrDefault(i) ||
                                        JobStatus.GroupPermissions.Values.ElementAtOrDefault(i) != jobModel.BoundItem.GroupPermissions.Values.ElementAtOrDefault(i))
                                    {
                                        IsUpdatePermissions = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        //brand new job to add to our list.
                        jobModel = new JobStatusItemModel(JobStatus);
                        // Add cannot meet a duplicate here, because TryGetValue just failed for
                        // this key and the lock is still held.
                        AllJobs.Add(key, jobModel);
                        IsNewJob = true;
                        // A brand-new job always has its access computed for every connection
                        // before its first send.
                        IsUpdatePermissions = true;

                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("Added new job for Key={0}, AllJobs.Count={1:n0}", key, AllJobs.Count));
                    }

                    //update the permissions if needed
                    if (IsUpdatePermissions)
                        SignalRContext.UpdateAccessForAllConnections(jobModel);

                    // Runs after the permission update, so the connection lists that
                    // SendUpdateToClient reads already reflect the new access. For a new job it
                    // applies Refresh to a model just built from the same JobStatus.
                    RefreshJobStatus(JobStatus, IsNewJob);
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Remove all jobstatus and destroy it
        /// </summary>
        public static void ClearAllJobs()
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".ClearAllJobs", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    //get list since removing items change the list itself.
                    var JobList = new List<JobStatusItemModel>(AllJobs.Values);
                    // The values are copied into JobList before the table is cleared, so the loop
                    // still has every model to announce.
                    AllJobs.Clear();
                    foreach (JobStatusItemModel job in JobList)
                    {
                        // destroy is broadcast to every client, not just to the job's subscribers.
                        Ctx.Clients.All.destroy(job);

                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("Removed Key={0}", job.BoundItem.EntKey));
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Remove this job status and destroy it
        /// </summary>
        /// <param name="JobStatus"></param>
        public static void RemoveJobStatus(JobStatusItem JobStatus)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".RemoveJobStatus", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    JobStatusItemModel jobModel = null;
                    string key = JobStatus.EntKey;
                    if (AllJobs.TryGetValue(key, out jobModel))
                    {
                        // An unknown key leaves jobModel null, so nothing is removed and no
                        // destroy is sent.
                        AllJobs.Remove(key);
                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("Removed job key={0}, AllJobs.Count={1:n0}", key, AllJobs.Count));
                    }

                    if (jobModel != null)
                    {
                        // As in ClearAllJobs, the destroy message goes to all clients.
                        Ctx.Clients.All.destroy(jobModel);
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Read all jobs to respond to initial client request.  We send subsets later
        /// </summary>
        public IEnumerable<JobStatusItemModel> Read()
        {
            int routineHandle = 0;
            // Created outside the try, so an exception partway through still returns the jobs
            // filtered up to that point.
            List<JobStatusItemModel> FilteredJobs = new List<JobStatusItemModel>();
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".Read", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    // Looks up or creates the caller's connection context, which supplies the
                    // session used for the permission check below.
                    var CallerContext = SignalRContext.GetInstance(Context);

                    //only send back jobs that are permitted.  We will stream changes to subscribers later
                    //sort by job type, schedule, scheduler
                    foreach (JobStatusItemModel job in AllJobs.Values.OrderBy(j => j.JobIconSort).ThenBy(j => j.ScheduleName).ThenBy(j => j.SchedulerName).ToList())
                    {
                        // Permissions are evaluated per job for this caller's connection; the list
                        // is already sorted by icon sort, then schedule name, then scheduler name.
                        var EffectivePermissions = CallerContext.SPISession.EffectivePermissions(job.BoundItem, CallerContext.ConnectionId);
                        // A job is returned only when the ViewPermission bit is set in the granted
                        // flags, whatever other bits are present.
                        if ((SPIEnums.PermissionGrantedFlags.ViewPermission & EffectivePermissions) == SPIEnums.PermissionGrantedFlags.ViewPermission)
                            FilteredJobs.Add(job);
                    }

                    if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("AllJobs={0:n0}, FilteredJobs={1:n0}", AllJobs.Count, FilteredJobs.Count));

                    //do a delay to give client time to wire-up events
                    var ReadCtx = Hubs.JobStatusHub.Ctx;
                    // The list is returned right away, and a background task sends the per-job
                    // updateJob messages to this one connection afterwards. The hub context is
                    // captured in ReadCtx first so the task can use it.
                    System.Threading.Tasks.Task.Factory.StartNew(() => { SendInitialUpdate(Context.ConnectionId, FilteredJobs, ReadCtx); });
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
            return FilteredJobs;
        }

        void SendInitialUpdate(string ConnectionId, List<JobStatusItemModel> JobList, IHubContext ReadCtx)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".SendInitialUpdate", -2);
                // The 500 ms sleep runs before the lock is taken, so the wait does not block other
                // updates.
                cSPI.SPI_Sleep(500);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    if (cSPI.cSPILog.LogIsActive)
                    {
                        string SendCtxName = "";
                        // The session identity is looked up only to enrich the log line. A
                        // connection that is already gone logs an empty name.
                        var SendCtx = SignalRContext.GetSignalRContext(ConnectionId);
                        if (SendCtx != null)
                            SendCtxName = SendCtx.SPISession.IdentityName;

                        cSPI.cSPILog.InsertMsg(string.Format("JobList.Count={0:n0}, IdentityName={1}, ConnectionId={2}", JobList.Count, SendCtxName, ConnectionId));
                    }

                    int NumJobsSent = 0;
                    foreach (JobStatusItemModel job in JobList)
                    {
                        //channel type
                        var channels = job.GetConnectionsViewStartStop();
                        var ListViewStart = job.GetConnectionsViewStart();
                        var ListViewStop = job.GetConnectionsViewStop();
                        var ListOnlyView = job.GetConnectionsOnlyView();

                        //access type
                        bool CanStart = job.JobType != SPIEnumLib.SPIEnums.SyncObjectTypes.Schedule;
                        bool CanStop = CanStart;

                        // The lists are checked in a fixed order (start and stop, start only, stop
                        // only, view only), and the first match wins, so each job is sent to this
                        // connection at most once.
                        if (channels.Contains(ConnectionId))
                        {
                            if (cSPI.cSPILog.LogIsActive)
                                cSPI.cSPILog.InsertMsg(string.Format("Sending CanStart={0}, CanStop={1}, ScheduleName={2}", CanStart, CanStop, job.ScheduleName));
                            ReadCtx.Clients.Client(ConnectionId).updateJob(job, CanStart, CanStop);
                            // Jobs where the connection appears in no list are skipped, so
                            // NumJobsSent can be lower than JobList.Count.
                            NumJobsSent++;
                        }
                        else if (ListViewStart.Contains(ConnectionId))
                        {
                            if (cSPI.cSPILog.LogIsActive)
                                cSPI.cSPILog.InsertMsg(string.Format("Sending CanStart={0}, CanStop={1}, ScheduleName={2}", CanStart, false, job.ScheduleName));
                            ReadCtx.Clients.Client(ConnectionId).updateJob(job, CanStart, false);
                            NumJobsSent++;
                        }
                        else if (ListViewStop.Contains(ConnectionId))
                        {
                            if (cSPI.cSPILog.LogIsActive)
                                cSPI.cSPILog.InsertMsg(string.Format("Sending CanStart={0}, CanStop={1}, ScheduleName={2}", false, CanStop, job.ScheduleName));
                            ReadCtx.Clients.Client(ConnectionId).updateJob(job, false, CanStop);
                            NumJobsSent++;
                        }
                        else if (ListOnlyView.Contains(ConnectionId))
                        {
                            if (cSPI.cSPILog.LogIsActive)
                                cSPI.cSPILog.InsertMsg(string.Format("Sending CanStart={0}, CanStop={1}, ScheduleName={2}", false, false, job.ScheduleName));
                            ReadCtx.Clients.Client(ConnectionId).updateJob(job, false, false);
                            NumJobsSent++;
                        }
                    }

                    if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("Sent {0:n0} of {1:n0} jobs to ConnectionId={2}", NumJobsSent, JobList.Count, ConnectionId));
                }
            }
            catch (Exception ex)
            {
                // Errors on this background path are reported through SPI_AssertNotify instead of
                // being thrown to a caller.
                SPI_AssertNotify(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Start a job
        /// </summary>
        /// <param name="JobKey"></param>
        public void StartJob(string ScheduleName, string SchedulerName, string JobKey, string StartComment)
        {
            // There is no catch block, so an exception is traced by the finally and then
            // propagates to the SignalR caller.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StartJob", -2);
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("SchedulerName={0}, ScheduleName={1}, JobKey={2}", SchedulerName, ScheduleName, JobKey));

                var CallerContext = SignalRContext.GetInstance(Context);
                JobStatusItemModel JobModel = null;
                using (new SPIMutexWait(m_LockUpdates))
                {
                    // The lock guards only the lookup. The model is used afterwards without it.
                    AllJobs.TryGetValue(JobKey, out JobModel);
                }

                if (JobModel != null)
                {
                    // Merges the start-only and start-and-stop connections into one list of
                    // connections allowed to start this job.
                    var channels = JobModel.GetConnectionsViewStart();
                    channels.AddRange(JobModel.GetConnectionsViewStartStop());
                    // A start request is dropped without a log line when the job is busy or the
                    // caller's connection lacks start rights.
                    if (!JobModel.IsBusy && channels.Contains(CallerContext.ConnectionId))
                    {
                        if (cSPI.cSPILog.LogIsActive)
                            cSPI.cSPILog.InsertMsg(string.Format("StartJob: {0}", JobModel.ScheduleName));

                        // The job is identified by JobKey alone. ScheduleName and SchedulerName
                        // from the client are only logged, and the values passed on come from
                        // BoundItem.
                        AgentAccess.StartJob(JobModel.BoundItem.ScheduleName, JobModel.BoundItem.SchedulerName, JobModel.BoundItem.JobType, JobModel.BoundItem.DBGuid, JobModel.BoundItem.ProductId, CallerContext, StartComment, CallerContext.SPISession.IdentityName);
                    }
                } 
                else if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg("Job was not found.");
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Stop a job
        /// </summary>
        /// <param name="JobKey"></param>
        public void StopJob(string ScheduleName, string SchedulerName, string JobKey, string StopComment)
        {
            // Like StartJob, this has no catch block, so exceptions reach the client.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StopJob", -2);
                if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg(string.Format("SchedulerName={0}, ScheduleName={1}, JobKey={2}, StopComment={3}", SchedulerName, ScheduleName, JobKey, StopComment));

                var CallerContext = SignalRContext.GetInstance(Context);
                JobStatusItemModel jobModel = null;
                using (new SPIMutexWait(m_LockUpdates))
                {
                    AllJobs.TryGetValue(JobKey, out jobModel);
                }
                if (jobModel != null)
                {
                    // Only a busy job is passed on. The overload checks IsBusy again and also
                    // checks the caller's stop rights.
                    if (jobModel.IsBusy)
                        StopJob(jobModel, StopComment);
                    else if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("Job is not busy. JobSTatus={0}", jobModel.JobStatus));
                }
                else if (cSPI.cSPILog.LogIsActive)
                    cSPI.cSPILog.InsertMsg("Job was not found.");
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// method to hide other handling for stop job
        /// </summary>
        /// <param name="JobModel"></param>
        protected void StopJob(JobStatusItemModel JobModel, string StopComment)
        {
            // Shared by StopJob and StopAllJobs. It checks rights against the connection of the
            // current hub call's Context.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StopJob", -2);
                var CallerContext = SignalRContext.GetInstance(Context);

                // Merges the stop-only and start-and-stop connections, the only ones allowed to
                // stop this job.
                var channels = JobModel.GetConnectionsViewStop();
                channels.AddRange(JobModel.GetConnectionsViewStartStop());
                // Callers without stop rights are ignored silently, with no log line.
                if (JobModel.IsBusy && channels.Contains(CallerContext.ConnectionId))
                {
                    if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("StopJob: {0}", JobModel.ScheduleName));

                    // The identifiers are read from BoundItem into locals before they are handed
                    // to AgentAccess.StopJob.
                    Guid dbGuid = JobModel.BoundItem.DBGuid;
                    Guid JobId = JobModel.BoundItem.JobId;
                    string SchedulerName = JobModel.BoundItem.SchedulerName;
                    bool IsSyncEndpoint = JobModel.BoundItem.IsSyncEndpoint;
                    AgentAccess.StopJob(dbGuid, JobId, JobModel.BoundItem.ProductId, SchedulerName, IsSyncEndpoint, CallerContext, StopComment);
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }


        /// <summary>
        /// Stop all jobs
        /// </summary>
        public void StopAllJobs(string StopComment)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StopAllJobs", -2);
                // The lock is held for the whole loop, so no job can be added or removed while
                // stops are being issued.
                using (new SPIMutexWait(m_LockUpdates))
                {
                    foreach (JobStatusItemModel job in AllJobs.Values)
                    {
                        // Each job has its own try, so a failure on one job is logged and the loop
                        // goes on to the next.
                        try
                        {
                            // The overload still checks the caller's stop rights, so only jobs
                            // this connection may stop are actually stopped.
                            if (job.IsBusy)
                                StopJob(job, StopComment);
                        }
                        catch (Exception ex)
                        {
                            SPI_AssertErrAttach(ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        public override System.Threading.Tasks.Task OnConnected()
        {
            // Errors are logged and swallowed, so base.OnConnected always runs.
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".OnConnected", -2);
                // Called for its side effect of creating or looking up the connection's context.
                SignalRContext.GetInstance(Context);
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
            return base.OnConnected();
        }

        /// <summary>
        /// Remove any stalled connections
        /// </summary>
        /// <param name="stopCalled"></param>
        /// <returns></returns>
        public override System.Threading.Tasks.Task OnDisconnected(bool stopCalled)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".OnDisconnected", -2);
                // Drops the connection's context by its id, with errors logged before
                // base.OnDisconnected runs.
                SignalRContext.DropConnection(Context.ConnectionId);
            }
            catch (Exception ex)
            {
                cSPI.SPI_ErrAttach(0, "", true, false, -1, false, SPICommon.EventSeverity.Error, SPICommon.EventCategory.Debug, ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
            return base.OnDisconnected(stopCalled);
        }

        public override System.Threading.Tasks.Task OnReconnected()
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".OnReconnected", -2);
                // A reconnecting connection gets its context looked up or recreated in the same
                // way as on connect.
                SignalRContext.GetInstance(Context);
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
            return base.OnReconnected();
        }

        public string ProcessAlertRequests()
        {
            return "";
        }

        /// <summary>
        /// Return True if any job prompts for a stop comment
        /// </summary>
        /// <returns></returns>
        public static bool NeedStopComments()
        {
            var ReturnVal = false;
            using (new SPIMutexWait(m_LockUpdates))
            {
                // Gives true as soon as any job has PromptForStopComment set. An empty table, or
                // no such job, gives default(bool), which is false.
                ReturnVal = AllJobs.Values.Where(s => s.PromptForStopComment).Select(s => true).FirstOrDefault();
            }
            return ReturnVal;
        }

        public static bool TraceJS()
        {
            // Reports whether the log is open, which can differ from the LogIsActive check used
            // elsewhere in this class.
            return cSPI.cSPILog.LogIsOpen();
        }

        public static void StatusErrorMessagesChanged(string NewMsg)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StatusErrorMessagesChanged", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    //send to all clients
                    Ctx.Clients.All.updateOfflineMsgs(NewMsg);
                }
            }
            catch (Exception ex)
            {
                SPI_AssertNotify(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Status Item values changed
        /// </summary>
        /// <param name="StatusItem"></param>
        public static void StatusItemChanged(JobStatusItem StatusItem)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".StatusItemChanged", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    JobStatusItemModel jobModel = null;
                    // Unlike AddJobStatus, an unknown key is never inserted; it is only logged.
                    AllJobs.TryGetValue(StatusItem.EntKey, out jobModel);
                    if (jobModel != null)
                    {
                        jobModel.Refresh(StatusItem);
                        // IsNewJob is passed as false, and in SendUpdateToClient that value only
                        // changes log text.
                        SendUpdateToClient(jobModel, false);
                    }
                    else if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("Job for Key={0} was not found.", StatusItem.EntKey));
                }
            }
            catch (Exception ex)
            {
                SPI_AssertNotify(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// New SignalR context
        /// </summary>
        public static void NewSignalRContext(SignalRContext Context)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".NewSignalRContext", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    // The parameter named Context is the new connection's SignalRContext, not the
                    // hub's own Context property.
                    if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("Updating permissions for each job. AllJobs.Count={0:n0}, IdentityName={1}", AllJobs.Count, Context.SPISession.IdentityName) + Environment.NewLine +
                                string.Format("    ConnectionId={0}", Context.ConnectionId));

                    int NumJobs = 0;
                    foreach (JobStatusItemModel job in AllJobs.Values)
                    {
                        // Each job recomputes its access lists for this connection, and a true
                        // result is counted as a subscription.
                        if (job.UpdateAccessForConnection(Context))
                            NumJobs++;
                    }

                    if (cSPI.cSPILog.LogIsActive)
                        cSPI.cSPILog.InsertMsg(string.Format("NumJobsSubscribed={0:n0}", NumJobs));

                    // Sends the current offline status messages to the new connection only, so it
                    // does not have to wait for the next broadcast.
                    Ctx.Clients.Client(Context.ConnectionId).updateOfflineMsgs(AgentAccess.cStatusMon.StatusErrorMessages);
                }
            }
            catch (Exception ex)
            {
                SPI_AssertNotify(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Remove this connection from this job status
        /// </summary>
        /// <param name="ConnectionId"></param>
        public static void RemoveClientContext(string ConnectionId)
        {
            int routineHandle = 0;
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".RemoveClientContext", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    foreach (JobStatusItemModel job in AllJobs.Values)
                    {
                        // Removes the connection from every job's lists, so later updates are no
                        // longer addressed to it.
                        job.RemoveConnection(ConnectionId);
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertNotify(ex);
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
        }

        /// <summary>
        /// Get the name of the job for this relation or ruleset
        /// </summary>
        /// <param name="ScheduleId"></param>
        /// <param name="RelationId"></param>
        /// <param name="RuleSetId"></param>
        public static string FindJobName(int ScheduleId, int RelationId, Guid RuleSetId, string SchedulerNameUpper)
        {
            int routineHandle = 0;
            // Starts as an empty string, so the fallback branch returns "" when nothing matches.
            string JobName = "";
            try
            {
                routineHandle = cSPI.SPI_RoutinePush(ModuleName + ".FindJobName", -2);
                using (new SPIMutexWait(m_LockUpdates))
                {
                    // SchedulerNameUpper is compared against each job's scheduler name upper-cased
                    // with the invariant culture, so callers must pass it already upper-cased.
                    if (RuleSetId != Guid.Empty)
                    {
                        // FirstOrDefault returns null when no job matches, so this branch can
                        // return null rather than "".
                        JobName = AllJobs.Values.Where(j => j.RuleSetId == RuleSetId && j.SchedulerName.ToUpperInvariant() == SchedulerNameUpper).Select(j => j.ScheduleName).FirstOrDefault();
                    }
                    else
                    {
                        //version prior to GetJobStatus_V4
                        foreach (JobStatusItemModel job in AllJobs.Values)
                        {
                            // A job matches on its own ScheduleId or when its negated ScheduleId
                            // equals RelationId. For example, a job with ScheduleId -7 matches
                            // RelationId 7, and the first match whose scheduler name also matches
                            // ends the search.
                            if (job.ScheduleId == ScheduleId || -job.ScheduleId == RelationId)
                            {
                                if (job.SchedulerName.ToUpperInvariant() == SchedulerNameUpper)
                                {
                                    JobName = job.ScheduleName;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                SPI_AssertErrAttach(ex);
                // Unlike the other methods, this one logs the error and then rethrows it to its
                // caller.
                throw;
            }
            finally { cSPI.SPI_RoutinePop(routineHandle); }
            return JobName;
        }
    }
}
