using System.Text.RegularExpressions;

namespace NorteVo
{
    public static class Validation
    {
        /// <summary>True for one address of the form name@domain.tld (no spaces, one @).</summary>
        public static bool IsEmailAddress(string pEmailAddress)
        {
            return pEmailAddress != null && Regex.IsMatch(pEmailAddress.Trim(), @"^[^@\s]+@[^@\s]+\.[^@\s.]+$");
        }
    }
}
