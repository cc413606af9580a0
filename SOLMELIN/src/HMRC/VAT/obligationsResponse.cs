/*
 * Wraps the list of Obligation entries held under obligations.
 */
using System.Collections.Generic;

namespace SOLMELIN.HMRC.VAT
{
    public class obligationsResponse
    {
        public List<Obligation> obligations { get; set; }
    }
}
