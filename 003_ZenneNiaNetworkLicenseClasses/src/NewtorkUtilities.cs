using System.Net.NetworkInformation;

namespace ZenneNia.NetworkLicense.Classes.Util
{
    public static class NewtorkUtilities
    {
        /// <summary>True when a network connection (other than loopback) is up.</summary>
        public static bool IsNetworkAvailable()
        {
            return NetworkInterface.GetIsNetworkAvailable();
        }
    }
}
