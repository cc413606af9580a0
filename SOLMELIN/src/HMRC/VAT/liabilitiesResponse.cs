/*
 * Shapes a list of liabilities, each with a tax period, a type, original and outstanding amounts,
 * and a due date. Dates arrive as yyyy-MM-dd strings. TaxPeriod.ToString and Liability.dueDate
 * parse them with the invariant culture and treat an empty string as no date.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SOLMELIN.HMRC.VAT
{
    public class TaxPeriod
    {
        public string from { get; set; }
        public string to { get; set; }

        /// <summary>
        /// Returns "" unless both ends are set. Otherwise it gives both dates as "dd MMM yy" joined
        /// by " - ", with month names from the current culture. ParseExact throws FormatException
        /// for any other input form.
        /// </summary>
        public override string ToString()
        {
            if (! string.IsNullOrEmpty(from) && ! string.IsNullOrEmpty( to ) )
            {
                System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;
                DateTime _from = DateTime.ParseExact( from , "yyyy-MM-dd", provider );
                DateTime _to = DateTime.ParseExact( to, "yyyy-MM-dd", provider );

                return _from.ToString( "dd MMM yy" ) + " - " + _to.ToString( "dd MMM yy" );

            }
            else return "";
        }
    }

    public class Liability
    {
        public TaxPeriod taxPeriod { get; set; }
        public string type { get; set; }
        public double originalAmount { get; set; }
        public double outstandingAmount { get; set; }
        public string due { get; set; }
        public DateTime dueDate
        {
            get
            {
                if ( !string.IsNullOrEmpty( due ) )
                {
                    System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact( due, "yyyy-MM-dd", provider );

                }
                else return DateTime.MinValue;
            }
            // Setting MinValue stores null, matching the getter, which returns MinValue for an
            // empty due.
            set { due = value == DateTime.MinValue ? null : value.ToString( "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture ); }
        }

    }

    public class liabilitiesResponse
    {
        public List<Liability> liabilities { get; set; }
    }

}
