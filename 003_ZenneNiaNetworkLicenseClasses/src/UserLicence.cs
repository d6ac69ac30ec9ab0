namespace ZenneNia.NetworkLicense.SerializableObjects
{
    /// <summary>The user's licence settings, kept by NetworkLicenseManager.</summary>
    public class UserLicence
    {
        /// <summary>The licence file on the network licence location.</summary>
        public string LicensePath { get; set; }

        public static UserLicence CreateDefaultUserLicense()
        {
            return new UserLicence { LicensePath = "" };
        }
    }
}
