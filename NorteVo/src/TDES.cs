using System;
using System.Security.Cryptography;
using System.Text;

namespace NorteVo
{
    /// <summary>Triple-DES string protection with the project's own key, and the SHA-512 password hashes.</summary>
    public static class TDES
    {
        private const string Marker = "NVo:";
        private static readonly byte[] mKey = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("NorteVo.TDES project key 2026"));

        private static TripleDESCryptoServiceProvider CreateProvider()
        {
            return new TripleDESCryptoServiceProvider { Key = mKey, Mode = CipherMode.ECB, Padding = PaddingMode.PKCS7 };
        }

        public static string EncryptString(string pText)
        {
            if (pText == null) return null;
            using (TripleDESCryptoServiceProvider tdes = CreateProvider())
            {
                byte[] lBytes = Encoding.UTF8.GetBytes(Marker + pText);
                return Convert.ToBase64String(tdes.CreateEncryptor().TransformFinalBlock(lBytes, 0, lBytes.Length));
            }
        }

        /// <summary>Returns the plain text, or an empty string where the value was not made with this key.</summary>
        public static string DecryptString(string pEncrypted)
        {
            if (string.IsNullOrEmpty(pEncrypted)) return "";
            try
            {
                using (TripleDESCryptoServiceProvider tdes = CreateProvider())
                {
                    byte[] lBytes = Convert.FromBase64String(pEncrypted);
                    string lText = Encoding.UTF8.GetString(tdes.CreateDecryptor().TransformFinalBlock(lBytes, 0, lBytes.Length));
                    return lText.StartsWith(Marker, StringComparison.Ordinal) ? lText.Substring(Marker.Length) : "";
                }
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string SHA512_Encoding1252(string pText)
        {
            return SHA512Hex(Encoding.GetEncoding(1252).GetBytes(pText));
        }

        public static string SHA512_Unicode(string pText)
        {
            return SHA512Hex(Encoding.Unicode.GetBytes(pText));
        }

        private static string SHA512Hex(byte[] pBytes)
        {
            using (SHA512 sha = SHA512.Create())
            {
                return BitConverter.ToString(sha.ComputeHash(pBytes)).Replace("-", "");
            }
        }
    }
}
