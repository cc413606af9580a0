/*
 * Result of submitVATReturn: the body fields come from the JSON reply, and submitVATReturn sets
 * the two receipt fields after deserializing.
 */
using System.Linq;

namespace SOLMELIN.HMRC.VAT
{
    public class returnsResponse
    {
        public string processingDate { get; set; }
        public string paymentIndicator { get; set; }
        public string formBundleNumber { get; set; }
        public string chargeRefNumber { get; set; }

        // These fields are sourced from reponse header parameters
        public string ReceiptID { get; set; }
        public string ReceiptTimestamp { get; set; }

    }
}
