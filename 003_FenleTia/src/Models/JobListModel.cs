/*
 * Row model for a job event list. EventTimeLocal shifts EventTime by TimeZoneOffsetInMinutes, or
 * uses server local time when the offset is int.MinValue. DisplayName joins the job name with that
 * time as a short date and a long time.
 */
using SPIEnumLib;
using System;
using System.Web;

namespace FenleTia.Models
{
    public class JobListModel
    {
        public int TimeZoneOffsetInMinutes { get; set; }
       
        public String JobName { get; set; }
       
        public int SchedFlags { get; set; }
       
        public DateTime EventTime { get; set; }
       
        public Int64 ExecId { get; set; }
       
        public int RelationId { get; set; }
       
        public int ScheduleId { get; set; }

        public DateTime EventTimeLocal
        {
            get
            {
                if (TimeZoneOffsetInMinutes == int.MinValue)
                {
                    return EventTime.ToLocalTime();
                }
                // The offset is added as stored, so an offset of 120 moves 10:00 to 12:00.
                return EventTime.AddMinutes(TimeZoneOffsetInMinutes);
            }
        }

        public String DisplayName
        {
            get
            {
                return String.Format("{0} {1:d} {1:T}", JobName, EventTimeLocal);
            }
        }
    }
}
