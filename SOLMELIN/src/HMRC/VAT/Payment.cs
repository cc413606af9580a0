/*
 * A payment amount and its received date. receivedDate parses and writes the yyyy-MM-dd received
 * string with the invariant culture, and reads an empty or null string as default(DateTime).
 */
using System;
namespace SOLMELIN.HMRC.VAT
{
    public class Payment
    {
        public double amount { get; set; }
        public string received { get; set; }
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
