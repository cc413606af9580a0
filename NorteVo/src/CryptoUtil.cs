using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;

namespace NorteVo
{
    /// <summary>Text/base64 conversions, AES-GCM (BouncyCastle), AES-CBC and SHA-256 for the beA gateway.</summary>
    public static class CryptoUtil
    {
        private const int NonceSize = 12;
        private const int TagSize = 16;

        public static string ByteToAsciiUTF8(string pText)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(pText));
        }

        public static string AsciiToByteUTF8(string pBase64)
        {
            return Encoding.UTF8.GetString(Convert.FromBase64String(pBase64));
        }

        public static string AsciiToByte(string pBase64)
        {
            return Encoding.GetEncoding(28591).GetString(Convert.FromBase64String(pBase64));
        }

        public static (byte[], byte[], byte[]) EncryptWithBouncyCastle(string pPlainText, byte[] pKey)
        {
            return encrypt_gcm_bytes(Encoding.UTF8.GetBytes(pPlainText), pKey);
        }

        /// <summary>AES-GCM with a random nonce: (cipher text, nonce, tag).</summary>
        public static (byte[], byte[], byte[]) encrypt_gcm_bytes(byte[] pPlain, byte[] pKey)
        {
            byte[] lNonce = new byte[NonceSize];
            using (RandomNumberGenerator lRandom = RandomNumberGenerator.Create()) lRandom.GetBytes(lNonce);
            GcmBlockCipher lCipher = new GcmBlockCipher(new AesEngine());
            lCipher.Init(true, new AeadParameters(new KeyParameter(pKey), TagSize * 8, lNonce));
            byte[] lOutput = new byte[lCipher.GetOutputSize(pPlain.Length)];
            int lLength = lCipher.ProcessBytes(pPlain, 0, pPlain.Length, lOutput, 0);
            lCipher.DoFinal(lOutput, lLength);
            return (lOutput.Take(lOutput.Length - TagSize).ToArray(), lNonce, lOutput.Skip(lOutput.Length - TagSize).ToArray());
        }

        /// <summary>AES-GCM decryption: (UTF-8 text, plain bytes); throws where the tag does not match.</summary>
        public static (string, byte[]) DecryptWithBouncyCastle(byte[] pCipherText, byte[] pNonce, byte[] pTag, byte[] pKey)
        {
            GcmBlockCipher lCipher = new GcmBlockCipher(new AesEngine());
            lCipher.Init(false, new AeadParameters(new KeyParameter(pKey), pTag.Length * 8, pNonce));
            byte[] lInput = pCipherText.Concat(pTag).ToArray();
            byte[] lPlain = new byte[lCipher.GetOutputSize(lInput.Length)];
            int lLength = lCipher.ProcessBytes(lInput, 0, lInput.Length, lPlain, 0);
            lCipher.DoFinal(lPlain, lLength);
            return (Encoding.UTF8.GetString(lPlain), lPlain);
        }

        /// <summary>AES-CBC (PKCS7) decryption: (UTF-8 text, plain bytes).</summary>
        public static (string, byte[]) DecryptCBC(byte[] pKey, byte[] pCipherText, byte[] pIV)
        {
            using (Aes lAes = Aes.Create())
            {
                lAes.Key = pKey;
                lAes.IV = pIV;
                lAes.Mode = CipherMode.CBC;
                lAes.Padding = PaddingMode.PKCS7;
                byte[] lPlain = lAes.CreateDecryptor().TransformFinalBlock(pCipherText, 0, pCipherText.Length);
                return (Encoding.UTF8.GetString(lPlain), lPlain);
            }
        }

        public static byte[] sha256_hash_bytes(byte[] pData)
        {
            using (SHA256 lSha = SHA256.Create()) return lSha.ComputeHash(pData);
        }

        /// <summary>Lower-case hex SHA-256 of the UTF-8 text.</summary>
        public static string getHashSha256(string pText)
        {
            return string.Concat(sha256_hash_bytes(Encoding.UTF8.GetBytes(pText)).Select(b => b.ToString("x2")));
        }
    }
}
