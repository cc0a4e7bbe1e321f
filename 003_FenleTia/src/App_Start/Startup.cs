/*
 * Configures the OWIN pipeline. It forces outbound connections to TLS 1.2, maps the SignalR hub
 * routes, then starts the agent status monitor through AgentAccess.ConnectToAgents. The whole body
 * sits between SPIMsgManager routine push and pop calls, so errors are reported rather than thrown
 * out of startup.
 */
using System;
using Microsoft.Owin;
using FenleTia.Models;
using System.Net;
using Owin;
using Newtonsoft.Json;
using Microsoft.AspNet.SignalR;
using Microsoft.AspNet.SignalR.Hubs;

namespace FenleTia.App_Start
{
    public class Startup
    {
        private string ModuleName = "Startup";

        public Startup()
        {
        }

        public void Configuration(IAppBuilder app)
        {
            int RoutineId = 0;
            try
            {
                RoutineId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + "." + "Startup");

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                // The inner catch reports a SignalR or agent connection failure with its own
                // message, so startup still completes and the routine is still popped.
                try
                {
                    app.MapSignalR();

                    AgentAccess.ConnectToAgents();
                }
                catch (Exception ex)
                {
                    SPIMsgManager.SPI_AssertErrAttach(ex, "Failed to ConnectToAgents.", "");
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
    }
}
