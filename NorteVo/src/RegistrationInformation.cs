using System.Net;
using System.Net.Sockets;

namespace NorteVo
{
    public static class RegistrationInformation
    {
        /// <summary>The machine's first IPv4 address (loopback where it has none).</summary>
        public static string GetIPAddress()
        {
            foreach (IPAddress lAddress in Dns.GetHostAddresses(Dns.GetHostName()))
                if (lAddress.AddressFamily == AddressFamily.InterNetwork) return lAddress.ToString();
            return IPAddress.Loopback.ToString();
        }
    }
}
