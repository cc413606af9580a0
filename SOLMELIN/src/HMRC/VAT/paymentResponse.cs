/*
 * Deserialization target of retrieveVATPayments; payments is null when the JSON lacks that key.
 */
using System.Collections.Generic;

namespace SOLMELIN.HMRC.VAT
{
    public class paymentResponse
    {
        public List<Payment> payments { get; set; }
    }
}
