/*
 * Tracks one context per SignalR connection id, each tied to the user's session, in a static
 * dictionary guarded by locking on that dictionary. GetInstance resolves the session from the
 * request cookie and registers a context the first time a connection id is seen. It also adds the
 * id to the session's own set and tells JobStatusHub. DropConnection undoes both registrations and
 * tells the hub. Both take the dictionary lock before the session set's lock, so the two locks
 * nest in the same order.
 */
using Microsoft.AspNet.SignalR.Hubs;
using FenleTia.Hubs;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace FenleTia.Models
{
    public class SignalRContext
    {
        public SessionData SPISession = null; // never null

        public string ConnectionId = null; // never null

        private static string ModuleName = "SignalRContext";

        //                                          ConnectionId
        private static Dictionary<string,SignalRContext> SignalRContexts = new Dictionary<string,SignalRContext>();

        /// <summary>
        /// Lookup only; returns null for an unknown id and never creates a context.
        /// </summary>
        public static SignalRContext GetSignalRContext(string ConnectionId)
        {
            SignalRContext Connection = null;

            lock (SignalRContexts)
            {
                SignalRContexts.TryGetValue(ConnectionId, out Connection);
            }

            return Connection;
        }

        public static SignalRContext GetInstance(HubCallerContext HubContext)
        {
            SignalRContext Connection = null;

            int RoutineId = 0;
            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "GetInstance");

                // Old sessions are pruned on every call, before the cookie session is looked up.
                SessionData.ReleaseObsoleteSessions();

                // A missing or unparsable cookie leaves the id as Guid.Empty, which is then passed
                // to FindOrCreateSessionData.
                Guid SPISessionId = Guid.Empty;

                if (HubContext.RequestCookies[SessionData.SessionCookieName] != null)
                {
                    Guid.TryParse(HubContext.RequestCookies[SessionData.SessionCookieName].Value, out SPISessionId);
                }

                SessionData SPISession = SessionData.FindOrCreateSessionData(SPISessionId, HubContext.User.Identity);

                bool Created = false;

                // The check and the insert happen under one lock, so two calls for the same
                // connection id create only one context.
                lock (SignalRContexts)
                {
                    if (!SignalRContexts.TryGetValue(HubContext.ConnectionId, out Connection))
                    {
                        Created = true;

                        Connection = new SignalRContext(HubContext, SPISession);

                        SignalRContexts.Add(HubContext.ConnectionId, Connection);

                        lock(SPISession.SignalRConnectionIds)
                        {
                            SPISession.SignalRConnectionIds.Add(HubContext.ConnectionId);
                        }

                        if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                        {
                            SPIMsgManager.cSPI.cSPILog.InsertMsg(
                                        string.Format("Added ConnectionId={0}, IdentityName={1}", HubContext.ConnectionId, SPISession.IdentityName) +
                                        Environment.NewLine +
                                        string.Format("    SPISessionId={0}", SPISessionId),
                                        true, true);
                        }
                    }
                }

                // The hub is notified outside the lock, and only by the call that created the
                // context.
                if(Created)
                {
                    JobStatusHub.NewSignalRContext(Connection);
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

            // Null if an exception was reported before a context was found or made.
            return Connection;
        }

        /// <summary>
        /// Purge the cached information for this connection.
        /// </summary>
        /// <param name="ConnectionId"></param>
        public static void DropConnection(string ConnectionId)
        {
            int RoutineId = 0;
            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "DropConnection");

                lock (SignalRContexts)
                {
                    SignalRContext Connection = null;

                    // An unknown id changes nothing here, but the hub is still told below.
                    if (SignalRContexts.TryGetValue(ConnectionId, out Connection))
                    {
                        SignalRContexts.Remove(ConnectionId);

                        if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                        {
                            SPIMsgManager.cSPI.cSPILog.InsertMsg(string.Format("Dropped ConnectionId={0}", ConnectionId), true, true);
                        }

                        lock (Connection.SPISession.SignalRConnectionIds)
                        {
                            Connection.SPISession.SignalRConnectionIds.Remove(ConnectionId);
                        }
                    }
                }

                //tell the jobtab
                JobStatusHub.RemoveClientContext(ConnectionId);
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

        public static void UpdateAccessForAllConnections(JobStatusItemModel JobModel)
        {
            int RoutineId = 0;

            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "UpdateAccessForAllConnections");

                List<SignalRContext> SignalRContextCopy;

                // Values are copied under the lock and the job model runs outside it. Slow access
                // checks then do not block connects and drops, and dictionary changes do not break
                // the loop.
                lock(SignalRContexts)
                {
                    SignalRContextCopy = new List<SignalRContext>(SignalRContexts.Values);
                }

                foreach (var Connection in SignalRContextCopy)
                {
                    JobModel.UpdateAccessForConnection(Connection);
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
        /// Private, so contexts come only from GetInstance. A failure is reported here and
        /// rethrown, and the catch in GetInstance reports it again.
        /// </summary>
        private SignalRContext(HubCallerContext HubContext, SessionData SPISession)
        {
            int RoutineId = 0;
            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "SignalRContext");

                this.ConnectionId = HubContext.ConnectionId;

                this.SPISession = SPISession;
            }
            catch (Exception ex)
            {
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "");
                throw ex;
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(RoutineId);
            }
        }
    }
}
