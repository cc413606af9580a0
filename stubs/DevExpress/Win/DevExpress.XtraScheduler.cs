// Stand-in for DevExpress.XtraScheduler (DevExpress WinForms): recurrence rules in the RecurrenceInfo XML the program stores, and their occurrences.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace DevExpress.XtraScheduler
{
    public enum RecurrenceType { Daily, Weekly, Monthly, Yearly }

    public enum AppointmentType { Pattern }

    public class SchedulerStorage
    {
        public Appointment CreateAppointment(AppointmentType type) => new Appointment();
    }

    public class Appointment
    {
        public RecurrenceInfo RecurrenceInfo { get; } = new RecurrenceInfo();
    }

    /// <summary>XML: &lt;RecurrenceInfo Id Start End DayNumber WeekOfMonth WeekDays Month OccurrenceCount Periodicity Type/&gt;, dates MM/dd/yyyy HH:mm:ss,
    /// Type 0-3 daily/weekly/monthly/yearly, WeekDays bits Sunday 1 .. Saturday 64, WeekOfMonth 0 = DayNumber, 1-4 = nth matching day, 5 = last.</summary>
    public class RecurrenceInfo
    {
        const string DateFormat = "MM/dd/yyyy HH:mm:ss";
        internal Guid Id { get; set; } = Guid.NewGuid();
        public DateTime Start { get; set; } = DateTime.Today;
        public DateTime End { get; set; } = DateTime.MaxValue;
        public RecurrenceType Type { get; set; }
        public int Periodicity { get; set; } = 1;
        internal int DayNumber { get; set; } = 1;
        internal int WeekOfMonth { get; set; }
        internal int WeekDays { get; set; } = 127;
        internal int Month { get; set; } = 1;
        internal int OccurrenceCount { get; set; } = 1;

        public void FromXml(string xml)
        {
            XElement e = XElement.Parse(xml);
            string A(string name) => e.Attributes().FirstOrDefault(a => a.Name.LocalName.Equals(name, StringComparison.OrdinalIgnoreCase))?.Value;
            int I(string name, int def) => int.TryParse(A(name), out int v) ? v : def;
            DateTime D(string name, DateTime def) => A(name) == null ? def
                : DateTime.TryParseExact(A(name), DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d) ? d : DateTime.Parse(A(name), CultureInfo.InvariantCulture);
            Id = Guid.TryParse(A("Id"), out Guid id) ? id : Guid.NewGuid();
            Start = D("Start", DateTime.Today);
            End = D("End", DateTime.MaxValue);
            Type = (RecurrenceType)I("Type", 0);
            Periodicity = Math.Max(1, I("Periodicity", 1));
            DayNumber = I("DayNumber", Start.Day);
            WeekOfMonth = I("WeekOfMonth", 0);
            WeekDays = I("WeekDays", 127);
            Month = I("Month", Start.Month);
            OccurrenceCount = I("OccurrenceCount", 1);
        }

        public string ToXml() => new XElement("RecurrenceInfo",
            new XAttribute("Id", Id), new XAttribute("Start", Start.ToString(DateFormat, CultureInfo.InvariantCulture)),
            new XAttribute("End", End.ToString(DateFormat, CultureInfo.InvariantCulture)), new XAttribute("DayNumber", DayNumber),
            new XAttribute("WeekOfMonth", WeekOfMonth), new XAttribute("WeekDays", WeekDays), new XAttribute("Month", Month),
            new XAttribute("OccurrenceCount", OccurrenceCount), new XAttribute("Periodicity", Periodicity), new XAttribute("Type", (int)Type)).ToString(SaveOptions.DisableFormatting);
    }

    public class OccurrenceCalculator
    {
        readonly RecurrenceInfo info;
        OccurrenceCalculator(RecurrenceInfo info) { this.info = info; }

        public static OccurrenceCalculator CreateInstance(RecurrenceInfo info) => new OccurrenceCalculator(info);

        /// <summary>The index-th occurrence (0 = first) on or after Start, at Start's time of day.</summary>
        public DateTime CalcOccurrenceStartTime(int index) => Dates().Skip(index).First() + info.Start.TimeOfDay;

        bool On(DateTime d) => (info.WeekDays & (1 << (int)d.DayOfWeek)) != 0;

        IEnumerable<DateTime> Dates()
        {
            DateTime from = info.Start.Date;
            int step = info.Periodicity;
            switch (info.Type)
            {
                case RecurrenceType.Daily:
                    for (DateTime d = from; ; d = d.AddDays(info.WeekDays == 127 ? step : 1))
                        if (On(d)) yield return d;
                case RecurrenceType.Weekly:
                    for (DateTime w = from.AddDays(-(int)from.DayOfWeek); ; w = w.AddDays(7 * step))
                        for (DateTime d = w; d < w.AddDays(7); d = d.AddDays(1))
                            if (d >= from && On(d)) yield return d;
                case RecurrenceType.Monthly:
                    for (DateTime m = new DateTime(from.Year, from.Month, 1); ; m = m.AddMonths(step))
                        if (DayIn(m) is DateTime d && d >= from) yield return d;
                default:
                    for (int y = from.Year; ; y += step)
                        if (DayIn(new DateTime(y, info.Month, 1)) is DateTime d && d >= from) yield return d;
            }
        }

        DateTime? DayIn(DateTime first)
        {
            int days = DateTime.DaysInMonth(first.Year, first.Month);
            if (info.WeekOfMonth == 0) return first.AddDays(Math.Max(1, Math.Min(info.DayNumber, days)) - 1);
            List<DateTime> matches = Enumerable.Range(0, days).Select(i => first.AddDays(i)).Where(On).ToList();
            if (info.WeekOfMonth >= 5) return matches.Count > 0 ? matches.Last() : (DateTime?)null;
            return matches.Count >= info.WeekOfMonth ? matches[info.WeekOfMonth - 1] : (DateTime?)null;
        }
    }
}
