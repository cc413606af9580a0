using System.Data.SqlClient;
using System.IO;
using System.Management;

namespace NorteVo
{
    public static class Utils
    {
        /// <summary>A property of WMI's Win32_ComputerSystem (throws where WMI cannot be had).</summary>
        public static string GetWindowsComputerSystemProperty(string pProperty)
        {
            using (ManagementObjectSearcher lSearcher = new ManagementObjectSearcher("SELECT " + pProperty + " FROM Win32_ComputerSystem"))
            {
                foreach (ManagementObject lObject in lSearcher.Get())
                    return lObject[pProperty].ToString();
            }
            return "Unknown";
        }

        public static byte[] GetBytesFromSQLReader(SqlDataReader pReader, int pOrdinal)
        {
            const int lChunkSize = 8192;
            byte[] lBuffer = new byte[lChunkSize];
            using (MemoryStream lStream = new MemoryStream())
            {
                long lOffset = 0, lRead;
                while ((lRead = pReader.GetBytes(pOrdinal, lOffset, lBuffer, 0, lChunkSize)) > 0)
                {
                    lStream.Write(lBuffer, 0, (int)lRead);
                    lOffset += lRead;
                }
                return lStream.ToArray();
            }
        }
    }
}
