/*
 * Holds one VAT obligation period as the yyyy-MM-dd strings found in the JSON, with DateTime views
 * over four of them. Each DateTime getter parses its string with the invariant culture and each
 * setter writes the string back. The string is therefore the only stored state, so the two views
 * of a date always agree. periodKey and status are carried as plain text.
 */
using System;

namespace SOLMELIN.HMRC.VAT
{
    public class Obligation
    {
        public string start { get; set; }
        public string end { get; set; }
        public string due { get; set; }
        public string status { get; set; }
        public string received { get; set; }
        public string periodKey { get; set; }
        /// <summary>
        /// An empty or null start reads as default(DateTime), the minimum value, rather than
        /// throwing.
        /// </summary>
        public DateTime startDate
        {
            get
            {
                if (!string.IsNullOrEmpty(start))
                {
                    var styleInfo = System.Globalization.CultureInfo.InvariantCulture;
                    // ParseExact accepts only this exact pattern, so a value with a time part or a
                    // one-digit month throws FormatException.
                    return DateTime.ParseExact(start, "yyyy-MM-dd", styleInfo);
                }
                return new DateTime();
            }
            set
            {
                // Only the date is kept: assigning a value at 14:30 and reading it back yields
                // midnight of the same day.
                this.start = value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            }
        }
        /// <summary>
        /// endDate, dueDate and receivedDate follow the same parse, empty-string and format rules
        /// on their own strings.
        /// </summary>
        public DateTime endDate
        {
            get
            {
                if (!string.IsNullOrEmpty(end))
                {
                    var styleInfo = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact(end, "yyyy-MM-dd", styleInfo);
                }
                return new DateTime();
            }
            set
            {
                this.end = value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            }
        }
        public DateTime dueDate
        {
            get
            {
                if (!string.IsNullOrEmpty(due))
                {
                    var styleInfo = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact(due, "yyyy-MM-dd", styleInfo);
                }
                return new DateTime();
            }
            set
            {
                this.due = value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            }
        }

        public DateTime receivedDate
        {
            get
            {
                if (!string.IsNullOrEmpty(received))
                {
                    var styleInfo = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact(received, "yyyy-MM-dd", styleInfo);
                }
                return new DateTime();
            }
            set
            {
                this.received = value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            }
        }
    }
}
