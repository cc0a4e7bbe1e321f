/*
 * Keeps one process-wide status monitor for the SPISync and MFTHub products and bridges it to the
 * SignalR job status hub. ConnectToAgents must run first. It builds the monitor, records a service
 * set per product, applies tracing settings from the local service config, subscribes the
 * monitor's events and asks the schedulers for job status on a background task. The event handlers
 * forward list changes, single item changes and error messages to JobStatusHub. StartJob and
 * StopJob build a CommandRequest, find the scheduler service by computer name in the matching
 * service set and send the request on a separate task. Shutdown detaches the events and disposes
 * the monitor.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;
using SPIEnumLib;
using SPIFileIOShared;

namespace FenleTia.Models
{
    public static class AgentAccess
    {
        /// <summary>
        /// Null until ConnectToAgents runs, and null again after Shutdown; the event handlers and
        /// ConnectToSchedulers read it directly.
        /// </summary>
        public static SPIStatusMonLib.StatusMon cStatusMon;

        /// <summary>
        /// The application virtual path with exactly one trailing slash: "/" stays "/", and "/app"
        /// or "/app/" both become "/app/".
        /// </summary>
        public static string WebRoot => System.Web.Hosting.HostingEnvironment.ApplicationVirtualPath.TrimEnd('/') + "/";

        internal static void ConnectToAgents()
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "ConnectToAgents");

                // The monitor is built only once; a repeat call skips this setup and only
                // re-queries the schedulers below.
                if (cStatusMon == null)
                {
                    var productList = new List<SPICommonLib4.SPICommon.ProductIds>
                    {
                        SPICommonLib4.SPICommon.ProductIds.SPISync,
                        SPICommonLib4.SPICommon.ProductIds.MFTHub
                    };

                    cStatusMon = new SPIStatusMonLib.StatusMon(SPIMsgManager.cSPI, productList);

                    // A service set whose config product is MFTHub goes to MFTHubServiceSet and
                    // any other goes to SureSyncServiceSet; if several match, the last one in the
                    // loop wins. StartJob and StopJob look schedulers up in these two fields.
                    foreach (SPIComServiceSetLib.ComServiceSet Srvs in cStatusMon.ServiceSets)
                    {
                        if (Srvs.clsSPIComConfig.ProductId== SPICommonLib4.SPICommon.ProductIds.MFTHub)
                        {
                            MFTHubServiceSet = Srvs;
                        }
                        else
                        {
                            SureSyncServiceSet = Srvs;
                        }

                        // Gets or creates the config for this machine with the audit flag, WCF
                        // binding and no encryption; only its trace settings are used here.
                        SPIComConfigLib.ServiceConfig SConfig = Srvs.clsSPIComConfig.FindOrCreateServiceConfig(
                                                                    SPICommonLib4.MachineName.LocalMachine.ComputerName,
                                                                    "",
                                                                    MFTEnums.AgentConfig_Flags.Audit,
                                                                    MFTEnums.BindingTypes.NET45_WCF,
                                                                    MFTEnums.EncryptionTypes.None,
                                                                    0,
                                                                    MFTEnums.Server_ServiceConfigsFlags.None);

                        // An empty TracePath keeps the current log folder.
                        if (!string.IsNullOrEmpty(SConfig.TracePath))
                        {
                            SPIMsgManager.cSPI.cSPILog.LogFolder = SConfig.TracePath;
                        }

                        // Logging starts only when TraceTrayApp is set; TraceClientWrap only
                        // changes the third argument, 1000 instead of 0.
                        if (SConfig.TraceTrayApp)
                        {
                            if (SConfig.TraceClientWrap)
                            {
                                //Turn on the log and include ClientMessages
                                SPIMsgManager.cSPI.cSPILog.LogStart(true, true, 1000);
                            }
                            else
                            {
                                SPIMsgManager.cSPI.cSPILog.LogStart(true, true, 0);
                            }
                        }
                    }

                    // Handlers are attached after every service set has been processed, and
                    // Shutdown detaches these same three before disposing.
                    cStatusMon.StatusItemChanged += CStatusMon_StatusItemChanged;
                    cStatusMon.StatusItemListChanged += CStatusMon_StatusItemListChanged;
                    cStatusMon.PropertyChanged += CStatusMon_PropertyChanged;
                }

                // Runs on every call, even when the monitor already existed, on a long-running
                // task so that startup does not wait on the schedulers.
                Task.Factory.StartNew(() => ConnectToSchedulers(), TaskCreationOptions.LongRunning);
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Static field initializers all run before the class is first used, so this is set when
        /// ConnectToAgents runs even though it appears below that method.
        /// </summary>
        private static string ModuleName = "AgentAccess";

        public static SPIComServiceSetLib.ComServiceSet MFTHubServiceSet = null;

        public static SPIComServiceSetLib.ComServiceSet SureSyncServiceSet = null;

        internal static Dictionary<Guid, SPIComServiceSetLib.ComServiceItem> ComServiceByDBGuid = new Dictionary<Guid, SPIComServiceSetLib.ComServiceItem>();

        /// <summary>
        /// Created unowned. ConnectToSchedulers holds it so that only one scheduler status request
        /// runs at a time. A Mutex must be released by the thread that took it, which the finally
        /// block of that same method does.
        /// </summary>
        private static System.Threading.Mutex SchedRoutineBusy = new System.Threading.Mutex(false);

        /// <summary>
        /// Mirrors monitor list changes into JobStatusHub and builds a log text of them. A Reset
        /// clears every job in the hub. Otherwise removed items are dropped first, then added items
        /// are added.
        /// </summary>
        private static void CStatusMon_StatusItemListChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "CStatusMon_StatusItemListChanged");

                // The text is built whether or not logging is active, and it is written at the end
                // only if logging is active.
                var msg = new System.Text.StringBuilder(4 * 1024);

                if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Reset)
                {
                    msg.AppendLine("AllJobs cleared.");

                    Hubs.JobStatusHub.ClearAllJobs();
                }
                else
                {
                    // Process any entries that were in this call
                    if (e.OldItems != null && e.OldItems.Count > 0)
                    {
                        msg.AppendLine("AllJobs removed:");

                        foreach (SPIStatusMonLib.JobStatusItem JobStatus in e.OldItems)
                        {
                            msg.AppendFormat("SchedulerName={0}, ScheduleName={1}, ErrorMessage={2}",
                                                JobStatus.SchedulerName,
                                                JobStatus.ScheduleName,
                                                JobStatus.ErrorMessage);
                            msg.Append(Environment.NewLine);

                            Hubs.JobStatusHub.RemoveJobStatus(JobStatus);
                        }
                    }

                    if (e.NewItems != null && e.NewItems.Count > 0)
                    {
                        msg.AppendLine("AllJobs added:");

                        foreach (SPIStatusMonLib.JobStatusItem JobStatus in e.NewItems)
                        {
                            msg.AppendFormat("SchedulerName={0}, ScheduleName={1}, ErrorMessage={2}",
                                                JobStatus.SchedulerName,
                                                JobStatus.ScheduleName,
                                                JobStatus.ErrorMessage);

                            msg.Append(Environment.NewLine);

                            // Added items with an empty SchedulerName are logged but are not
                            // passed to the hub.
                            if (!String.IsNullOrEmpty(JobStatus.SchedulerName))
                            {
                                Hubs.JobStatusHub.AddJobStatus(JobStatus);
                            }
                        }
                    }
                }

                if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                {
                    SPIMsgManager.cSPI.cSPILog.InsertMsg(msg.ToString(), true, true);
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Passes each single item change straight to the hub, with no logging or error wrapper.
        /// </summary>
        private static void CStatusMon_StatusItemChanged(SPIStatusMonLib.JobStatusItem StatusItem)
        {
            Hubs.JobStatusHub.StatusItemChanged(StatusItem);
        }

        private static void CStatusMon_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only the StatusErrorMessages property is forwarded, and the hub gets the monitor's
            // current collection rather than anything carried by the event.
            if (e.PropertyName == "StatusErrorMessages")
            {
                Hubs.JobStatusHub.StatusErrorMessagesChanged(AgentAccess.cStatusMon.StatusErrorMessages);
            }
        }

        /// <summary>
        /// Unhooks the handlers before disposal so that no event reaches the hub from a disposed
        /// monitor. Clearing the field lets a later ConnectToAgents build a new monitor.
        /// </summary>
        public static void Shutdown()
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "Shutdown");

                if (cStatusMon != null)
                {
                    cStatusMon.StatusItemChanged -= CStatusMon_StatusItemChanged;
                    cStatusMon.StatusItemListChanged -= CStatusMon_StatusItemListChanged;
                    cStatusMon.PropertyChanged -= CStatusMon_PropertyChanged;
                    cStatusMon.Dispose();
                    cStatusMon = null;
                }
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }

        private static void ConnectToSchedulers()
        {
            int RoutineId = 0;

            try
            {
                // Waits without a timeout, so a second call queued from ConnectToAgents blocks
                // until the first query returns.
                SchedRoutineBusy.WaitOne();

                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "ConnectToSchedulers");

                // Throws when the monitor is null, for example after Shutdown, and the catch below
                // reports it.
                cStatusMon.AskSchedulersForJobsStatus();
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);

                SchedRoutineBusy.ReleaseMutex();
            }
        }

        /// <summary>
        /// Ask the specified Scheduler to start the specified job.
        /// </summary>
        public static void StartJob(string ScheduleName, string SchedulerName, SPIEnums.SyncObjectTypes JobType,
                                                Guid DBGuid,
                                                SPICommonLib4.SPICommon.ProductIds ProductId,
                                                SignalRContext Client,
                                                string StartComment,
                                                string UserId)
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "StartJob");

                // Only the text before the first Environment.NewLine names the scheduler, so
                // "SRV1" followed by a newline and more text becomes "SRV1".
                if (SchedulerName.Contains(Environment.NewLine))
                {
                    SchedulerName = SchedulerName.Split(new string[] { Environment.NewLine }, StringSplitOptions.None)[0];
                }

                var sb = new System.Text.StringBuilder(1024);
                
                // The switch letter depends on the job type: /M for Mirror, /S for Scheduler and
                // /R for anything else. Quotes inside values are doubled, so a schedule named
                // Nightly "A" gives /M"Nightly ""A""".
                if (JobType == SPIEnums.SyncObjectTypes.Mirror)
                {
                    sb.AppendFormat(" /M\"{0}\" ", ScheduleName.Replace("\"", "\"\""));
                }
                else if (JobType == SPIEnums.SyncObjectTypes.Scheduler)
                {
                    sb.AppendFormat(" /S\"{0}\" ", ScheduleName.Replace("\"", "\"\""));
                }
                else
                {
                    sb.AppendFormat(" /R\"{0}\" ", ScheduleName.Replace("\"", "\"\""));
                }

                // manual start always indicates the computer name
                sb.AppendFormat(" /C\"{0}\" ", SPICommonLib4.MachineName.LocalMachine.ComputerName);
                // also need to make sure the userid is correct
                sb.AppendFormat(" /U\"{0}\" ", (UserId ?? "").Replace("\"", "\"\""));

                // The /N comment switch is added only for a non-empty comment, while a null UserId
                // above still yields an empty /U value.
                if (!String.IsNullOrEmpty(StartComment))
                {
                    sb.AppendFormat(" /N\"{0}\" ", StartComment.Replace("\"", "\"\""));
                }

                var Command = new CommandRequest();
                Command.CommandText = sb.ToString();
                Command.CommandType = CommandRequest.CommandTypes.StartJob;
                Command.DBGuid = DBGuid;
                Command.FolderId = 0;
                Command.PermissionsGranted = SPIEnums.PermissionGrantedFlags.None;
                Command.RelationId = 0;
                // Group names are joined with commas, so the groups Admins and Ops give
                // "Admins,Ops".
                Command.RequestorGroups = String.Join(",", Client.SPISession.GroupsForUser);

                SPIComServiceSetLib.ComServiceItem StatusServer;

                // MFTHub jobs are looked up in the MFTHub service set; every other product uses
                // the SureSync set.
                if (ProductId == SPICommonLib4.SPICommon.ProductIds.MFTHub)
                {
                    StatusServer = MFTHubServiceSet.FindServiceByComputerName(SchedulerName);
                }
                else
                {
                    StatusServer = SureSyncServiceSet.FindServiceByComputerName(SchedulerName);
                }

                // This exception is caught below and reported, so the caller gets no exception for
                // an unknown scheduler.
                if(StatusServer == null)
                {
                    throw new ApplicationException(String.Format("Scheduler={0} was not found. ", SchedulerName));
                }

                // The send runs on a pool task and this method returns before it finishes;
                // SendAsyncCommand reports its own errors.
                Task.Factory.StartNew(() => 
                {
                    SendAsyncCommand(StatusServer, Command);
                });
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Sends a stop request to the named scheduler the same way StartJob does. Here the
        /// CommandText is the stop comment, a null comment becomes empty, and the JobId, requesting
        /// user and machine go into CommandRequest fields instead of switches.
        /// </summary>
        public static void StopJob(Guid DBGuid, Guid JobId,
                                                            SPICommonLib4.SPICommon.ProductIds ProductId,
                                                            string SchedulerName,
                                                            bool IsSyncEndpoint,
                                                            SignalRContext Client, string StopComment)
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "StopJob");

                if (SchedulerName.Contains(Environment.NewLine))
                {
                    SchedulerName = SchedulerName.Split(new string[] { Environment.NewLine }, StringSplitOptions.None)[0];
                }

                var Command = new CommandRequest();
                Command.CommandText = StopComment ?? "";
                // A sync endpoint stops a single job item; otherwise the whole job is stopped.
                if (IsSyncEndpoint)
                {
                    Command.CommandType = CommandRequest.CommandTypes.StopJobItem;
                }
                else
                {
                    Command.CommandType = CommandRequest.CommandTypes.StopJob;
                }
                Command.DBGuid = DBGuid;
                Command.FolderId = 0;
                Command.JobId = JobId;
                Command.PermissionsGranted = SPIEnums.PermissionGrantedFlags.None;
                Command.RelationId = 0;
                Command.RequestorUserId = Client.SPISession.IdentityName;
                Command.RequestorMachine = SPICommonLib4.MachineName.LocalMachine.ComputerName;
                Command.RequestorGroups = String.Join(",", Client.SPISession.GroupsForUser);

                SPIComServiceSetLib.ComServiceItem StatusServer;

                if (ProductId == SPICommonLib4.SPICommon.ProductIds.MFTHub)
                {
                    StatusServer = MFTHubServiceSet.FindServiceByComputerName(SchedulerName);
                }
                else
                {
                    StatusServer = SureSyncServiceSet.FindServiceByComputerName(SchedulerName);
                }

                if(StatusServer == null)
                {
                    throw new ApplicationException(String.Format("Scheduler={0} was not found. ", SchedulerName));
                }

                Task.Factory.StartNew(() =>
                {
                    SendAsyncCommand(StatusServer, Command);
                });
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }

        /// <summary>
        /// Runs on a background task, so its catch is the only place a send failure is reported.
        /// </summary>
        private static void SendAsyncCommand(SPIComServiceSetLib.ComServiceItem StatusServer, CommandRequest Command)
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "SendAsyncCommand");

                StatusServer.StatusSendCommand(Command);
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertNotify(ex, "", "");
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }
    }
}
