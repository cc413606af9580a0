using System;

namespace NorteVo
{
    public class DateUtils
    {
        /// <summary>The last pWeekStartDay on or before pDate (date part only).</summary>
        public DateTime GetWeekStartDate(DayOfWeek pWeekStartDay, DateTime pDate)
        {
            return pDate.Date.AddDays(-(((int)pDate.DayOfWeek - (int)pWeekStartDay + 7) % 7));
        }
    }
}
