/*
 * Shapes a fraud-prevention header validation reply: spec version, message and code, plus separate
 * error and warning lists. Each entry in those lists gives a code, a message and the header names
 * involved.
 */
using System.Collections.Generic;

namespace SOLMELIN.HMRC.VAT
{
    // https://developer.service.hmrc.gov.uk/api-documentation/docs/reference-guide/fraud-prevention-headers-validation

    public class fraudResponse
    {
        public string specVersion { get; set; }
        public string message { get; set; }
        public string code { get; set; }
        public List<fraudHeaderErrorWarning> errors { get; set; }
        public List<fraudHeaderErrorWarning> warnings { get; set; }
    }

    public class fraudHeaderErrorWarning
    {
        public string code { get; set; }
        public string message { get; set; }
        public List<string> headers { get; set; }
    }

}
