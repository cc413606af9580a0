/*
 * Shapes an error reply: a top-level code, status and message, plus a list of Error entries that
 * also carry the path each problem refers to.
 */
using System.Collections.Generic;

namespace SOLMELIN.HMRC
{
    public class Error
    {
        public string Code { get; set; }
        public string statusCode { get; set; }
        public string message { get; set; }
        public string path { get; set; }
    }

    public class errorResponse
    {
        public string Code { get; set; }
        public string statusCode { get; set; }
        public string message { get; set; }
        public List<Error> errors { get; set; }
    }
}
