/*
 * A plain set of properties with no behaviour. It holds an ID, case type and subtype, description,
 * task-list and calendar flags, a link to another date ID with a day count for automatic creation,
 * shared calendars, a team, a sequence and audit fields.
 */
using System;

namespace SOLMELIN
{
    public class CustomDates
    {
        public int ID { get; set; }
        public String Type { get; set; }
        public String CaseType { get; set; }
        public String CaseSubType { get; set; }
        public String Description { get; set; }
        public bool AddToTaskList { get; set; }
        public bool AddToCalendar { get; set; }
        public int AutoCreateAfterDateID { get; set; }
        public int AutoCreateDays { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public String LastUpdatedUser { get; set; }
        public String SharedCalendars { get; set; }
        public int TaskTeamID { get; set; }
        public int Sequence { get; set; }
    }
}
