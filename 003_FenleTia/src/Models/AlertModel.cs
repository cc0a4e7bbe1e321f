/*
 * View model that wraps one StatusAlert for display. It exposes the alert's ids, a short label for
 * its filter type, its event time shifted to the viewer's time zone and a resolved tooltip. Every
 * derived property reads StatusAlert, so StatusAlert must be set before any of them is read.
 */
using SPIEnumLib;
using SPIFileIOShared;
using System;
using System.Web;

namespace FenleTia.Models
{
    public class AlertModel
    {
        public StatusAlert StatusAlert { get; set; }

        public Int32 AlertId { get { return StatusAlert.AlertId; } }

        public Guid MFTAlertId { get { return StatusAlert.MFTAlertId; } }

        /// <summary>
        /// int.MinValue means no offset is known, and the server's local time is used instead.
        /// </summary>
        public int TimeZoneOffsetInMinutes { get; set; }
       
        /// <summary>
        /// Labels do not always echo the enum name. HadReplication shows as Completion and
        /// RetryOnFailure as Failure. The schedule altered, deleted, disabled and enabled types
        /// show as Job labels, while ScheduleStarted stays Schedule Started. Any unlisted type
        /// gives an empty string.
        /// </summary>
        public String AlertTypeText
        {
            get
            {
                switch (StatusAlert.AlertType)
                {
                    case MFTEnums.AlertFilter_FilterTypes.LoginFailure:
                        return "Login";

                    case MFTEnums.AlertFilter_FilterTypes.HadReplication:
                        return "Completion";

                    case MFTEnums.AlertFilter_FilterTypes.MissedDeadline:
                        return "Deadline";
                       
                    case MFTEnums.AlertFilter_FilterTypes.Exceptions:
                        return "Exception";
                       
                    case MFTEnums.AlertFilter_FilterTypes.RetryOnFailure:
                        return "Failure";
                       
                    case MFTEnums.AlertFilter_FilterTypes.MachineId:
                        return "Machine Id";
                       
                    case MFTEnums.AlertFilter_FilterTypes.MultiChange:
                        return "Multi-Change";
                       
                    case MFTEnums.AlertFilter_FilterTypes.Offline:
                        return "Offline";
                       
                    case MFTEnums.AlertFilter_FilterTypes.Restore:
                        return "Restore";
                       
                    case MFTEnums.AlertFilter_FilterTypes.RootPathDisabled:
                        return "Root Path Disabled";
                       
                    case MFTEnums.AlertFilter_FilterTypes.RootPathEnabled:
                        return "Root Path Enabled";
                       
                    case MFTEnums.AlertFilter_FilterTypes.ScheduleAltered:
                        return "Job Altered";
                       
                    case MFTEnums.AlertFilter_FilterTypes.ScheduleDeleted:
                        return "Job Deleted";
                       
                    case MFTEnums.AlertFilter_FilterTypes.ScheduleDisabled:
                        return "Job Disabled";
                       
                    case MFTEnums.AlertFilter_FilterTypes.ScheduleEnabled:
                        return "Job Enabled";
                       
                    case MFTEnums.AlertFilter_FilterTypes.ScheduleStarted:
                        return "Schedule Started";
                       
                    case MFTEnums.AlertFilter_FilterTypes.SureSyncLicense:
                        return "License";
                       
                    case MFTEnums.AlertFilter_FilterTypes.SureSyncWarning:
                        return "Warning";

                    default:
                        return "";
                }

            }
        }

        public String EventTimeLocal
        {
            get
            {
                DateTime dt = StatusAlert.EventTime;
                if (TimeZoneOffsetInMinutes == int.MinValue)
                {
                    dt = StatusAlert.EventTime.ToLocalTime();
                }
                else
                {
                    // The offset is added to EventTime as stored, so 12:00 with an offset of -300
                    // minutes gives 07:00.
                    dt = StatusAlert.EventTime.AddMinutes(TimeZoneOffsetInMinutes);
                }
                // Short date and long time on two lines, separated by a newline, in the current
                // culture's formats.
                return String.Format("{0:d}\n{0:T}", dt);
            }
        }

        public bool RetryEvent { get; set; }

        public bool IsResolved { get; set; }

        public bool IsResolvedOriginal { get; set; }

        /// <summary>
        /// Always starts with the fixed sentence and appends the resolver's name only when one is
        /// recorded.
        /// </summary>
        public string IsResolvedTooltip
        {
            get
            {
                string Tooltip = "Checked indicates no action is needed by the system. ";

                if (!String.IsNullOrEmpty(StatusAlert.ResolvedByUser))
                {
                    Tooltip += "Resolved by: " + StatusAlert.ResolvedByUser;
                }

                return Tooltip;
            }
        }
    }
}
