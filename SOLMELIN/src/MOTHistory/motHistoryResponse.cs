/*
 * Shapes a vehicle's MOT history: registration, make, model, first-use date, fuel and colour, plus
 * a list of tests. Each test has a result, dates, an odometer reading and text/type comment
 * entries. Dates are kept as strings. Each date-typed property parses its string with the
 * invariant culture and returns DateTime.MinValue for an empty string. Setting one to MinValue
 * writes null back.
 */
using System;
using System.Collections.Generic;

namespace SOLMELIN.MOTHistory
{
    public class RfrAndComments
    {
        public string text { get; set; }
        public string type { get; set; }

    }

    public class MotTest
    {
        public string completedDate { get; set; }
        /// <summary>
        /// completedDate carries a time of day, so its format is yyyy.MM.dd HH:mm:ss, unlike the
        /// date-only fields. ParseExact throws FormatException for any other form.
        /// </summary>
        public DateTime dateCompletedDate
        {
            get
            {
                if ( !String.IsNullOrEmpty( completedDate ) )
                {
                    System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact( completedDate, "yyyy.MM.dd HH:mm:ss", provider );
                }
                else return DateTime.MinValue;
            }
            set { completedDate = value == DateTime.MinValue ? null : value.ToString( "yyyy.MM.dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture ); }
        }
        public string testResult { get; set; }
        public string expiryDate { get; set; }
        /// <summary>
        /// Date only, yyyy.MM.dd, so a value set here loses any time part.
        /// </summary>
        public DateTime dateExpiryDate
        {
            get
            {
                if ( !String.IsNullOrEmpty( expiryDate ) )
                {
                    System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact( expiryDate, "yyyy.MM.dd", provider );
                }
                else return DateTime.MinValue;
            }
            set { expiryDate = value == DateTime.MinValue ? null : value.ToString( "yyyy.MM.dd", System.Globalization.CultureInfo.InvariantCulture ); }
        }
        /// <summary>
        /// The reading and its unit stay as text and are not converted to numbers.
        /// </summary>
        public string odometerValue { get; set; }
        public string odometerUnit { get; set; }
        public string motTestNumber { get; set; }
        public List<RfrAndComments> rfrAndComments { get; set; }

    }

    public class motHistoryResponse
    {
        public string registration { get; set; }
        public string make { get; set; }
        public string model { get; set; }
        public string firstUsedDate { get; set; }
        public DateTime dateFirstUsedDate
        {
            get
            {
                if ( !String.IsNullOrEmpty( firstUsedDate ) )
                {
                    System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;
                    return DateTime.ParseExact( firstUsedDate, "yyyy.MM.dd", provider );
                }
                else return DateTime.MinValue;
            }
            set { firstUsedDate = value == DateTime.MinValue ? null : value.ToString( "yyyy.MM.dd", System.Globalization.CultureInfo.InvariantCulture ); }
        }
        public string fuelType { get; set; }
        public string primaryColour { get; set; }
        public List<MotTest> motTests { get; set; }


    }
}
