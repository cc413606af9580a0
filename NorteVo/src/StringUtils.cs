using System;

namespace NorteVo
{
    public class StringUtils
    {
        /// <summary>1 - (Levenshtein distance / longer length), ignoring case and outer spaces: 1 for equal, 0 for nothing in common.</summary>
        public double StringSimilarity(string pString1, string pString2)
        {
            string a = (pString1 ?? "").Trim().ToUpperInvariant(), b = (pString2 ?? "").Trim().ToUpperInvariant();
            if (a.Length == 0 && b.Length == 0) return 1;
            int[] prev = new int[b.Length + 1], cur = new int[b.Length + 1];
            for (int j = 0; j <= b.Length; j++) prev[j] = j;
            for (int i = 1; i <= a.Length; i++)
            {
                cur[0] = i;
                for (int j = 1; j <= b.Length; j++)
                    cur[j] = Math.Min(Math.Min(cur[j - 1], prev[j]) + 1, prev[j - 1] + (a[i - 1] == b[j - 1] ? 0 : 1));
                int[] t = prev; prev = cur; cur = t;
            }
            return 1.0 - (double)prev[b.Length] / Math.Max(a.Length, b.Length);
        }
    }
}
