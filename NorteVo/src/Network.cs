using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace NorteVo
{
    public static class Network
    {
        public static string ExternalIPServiceURL = "https://api.ipify.org";

        /// <summary>Comma separated list of the private IP addresses of the interfaces that are up.</summary>
        public static string GetInternalIP()
        {
            List<string> lIPs = new List<string>();
            foreach (NetworkInterface lInterface in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (lInterface.OperationalStatus != OperationalStatus.Up || lInterface.NetworkInterfaceType == NetworkInterfaceType.Loopback) continue;
                foreach (UnicastIPAddressInformation lAddress in lInterface.GetIPProperties().UnicastAddresses)
                    if (lAddress.Address.AddressFamily == AddressFamily.InterNetwork) lIPs.Add(lAddress.Address.ToString());
            }
            return string.Join(",", lIPs.Take(10));
        }

        /// <summary>The public IP address as an outside service sees it; empty when it cannot be reached.</summary>
        public static string GetExternalIP()
        {
            try
            {
                using (WebClient lClient = new WebClient())
                {
                    return lClient.DownloadString(ExternalIPServiceURL).Trim();
                }
            }
            catch (WebException)
            {
                return "";
            }
        }

        /// <summary>Comma separated MAC addresses of the physical interfaces (xx:xx:xx:xx:xx:xx).</summary>
        public static string GetMacAddress()
        {
            return string.Join(",", NetworkInterface.GetAllNetworkInterfaces()
                .Where(i => i.NetworkInterfaceType != NetworkInterfaceType.Loopback && i.GetPhysicalAddress().GetAddressBytes().Length == 6)
                .Select(i => string.Join(":", i.GetPhysicalAddress().GetAddressBytes().Select(b => b.ToString("x2")))));
        }
    }
}
