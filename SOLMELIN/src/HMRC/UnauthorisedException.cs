using System;

namespace SOLMELIN.HMRC
{
    /// <summary>HMRC refused the call's credentials (missing, invalid or expired token): the caller refreshes or re-authorises.</summary>
    public class UnauthorisedException : Exception
    {
        public UnauthorisedException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
