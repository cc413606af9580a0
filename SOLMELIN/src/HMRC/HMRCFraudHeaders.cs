using System;
using NorteVo;
using System.Net;

namespace SOLMELIN.HMRC
{
    public class HMRCFraudHeaders
    {
        public static WebHeaderCollection Addfraudheaders( WebHeaderCollection headers, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight )
        {
            string dLocalIPs = Network.GetInternalIP();
            string dExtIP = Network.GetExternalIP();
            string dWindowsVersionDesc = Environment.OSVersion.ToString();
            string dbEthernetMACAddress = Network.GetMacAddress();

            string dUser = null;
            if ( pUser == null ) dUser = Environment.UserName;
            else dUser = pUser;


            // manufacturer= device-manufacturer
            string dManufacturer;
            try
            {
                dManufacturer = Utils.GetWindowsComputerSystemProperty( "Manufacturer" );
            }
            catch ( Exception )
            {
                dManufacturer = "Unknown";
            }

            //model= device-model
            string dModel;
            try
            {
                dModel = Utils.GetWindowsComputerSystemProperty( "Model" );
            }
            catch ( Exception )
            {
                dModel = "Unknown";
            }

            headers.Add( "Gov-Client-Connection-Method", "DESKTOP_APP_DIRECT" );
            headers.Add( "Gov-Client-Device-ID", Uri.EscapeDataString(pDeviceGUID) );
            headers.Add( "Gov-Client-User-IDs", "os=" +  Uri.EscapeDataString( dUser ) );                                    //Windows Username

            // Gov-Client-Local-IPs-Timestamp - This field contains the time the IP address(es) for client device was determined.
            headers.Add( "Gov-Client-Local-IPs-Timestamp", DateTime.Now.ToUniversalTime().ToString( "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'" ) );
            // Gov-Client-Timezone - This field contains the time zone of the client device at the time the API request has been made.
            headers.Add( "Gov-Client-Timezone", "UTC+00:00" );
            // Gov-Client-Local-IPs - This field contains a comma separated list of up to10 private IP addresses associated with the client device
            headers.Add( "Gov-Client-Local-IPs", dLocalIPs );

            // Gov-Client-Screens - This field contains a semi-colon separated list of information about all the client's screens.
            headers.Add( "Gov-Client-Screens", "width=" + pScreenWidth.ToString() + "&height=" + pScreenHeight.ToString()
                +"&scaling-factor=1&colour-depth=24" ); // don't think we can get scaling-factor or colour-depth

            // Gov-Client-Window-Size - This field contains window size information - Window width and height in CSS pixels
            headers.Add( "Gov-Client-Window-Size", "width=" + pFormWidth.ToString()
              + "&height=" + pFormHeight.ToString() );

            // Gov-Client-User-Agent - User Agent information for the client device, expressed as a URL query string
            headers.Add( "Gov-Client-User-Agent",
                "os-family=Windows&os-version=" + Uri.EscapeDataString( dWindowsVersionDesc )
                +"&device-manufacturer="+ Uri.EscapeDataString( dManufacturer )
                +"&device-model="+ Uri.EscapeDataString( dModel ) );

            // Gov-Client-Multi-Factor
            bool IsMFAEnabled = false; // no MFA loged anywhere 
            headers.Add( "Gov-Client-Multi-Factor", "" );

            // Gov-Vendor-Product-Name - This field contains the cient-vendor provided name of the application
            headers.Add( "Gov-Vendor-Product-Name", Uri.EscapeDataString( pApplicationName ) );
            // Gov-Vendor-Version - This field contains the name and version of the application
            headers.Add( "Gov-Vendor-Version", Uri.EscapeDataString( pApplicationName ) + "=" + pApplicationVersion );
            // Gov-Vendor-License-IDs - This field identifies the licences authorised by the software (client-vendor) to 3rd party software for use in the software
            headers.Add( "Gov-Vendor-License-IDs", Uri.EscapeDataString( pApplicationName ) + "=" + Uri.EscapeDataString( TDES.EncryptString( pApplicationLicence ) ) );


            // Gov-Client-MAC-Addresses
            //      This field contains a comma separated list of MAC addresses of physical network interfaces on the device.
            
            if ( dbEthernetMACAddress == null || dbEthernetMACAddress == "" )
                headers.Add( "Gov-Client-MAC-Addresses", "" );
            else 
                headers.Add( "Gov-Client-MAC-Addresses", Uri.EscapeDataString( dbEthernetMACAddress ) );

            return headers;

        }
    }
}
