using System;
using System.IO;
using ZenneNia.NetworkLicense.ExtentionFunctions;
using ZenneNia.NetworkLicense.SerializableObjects;

namespace ZenneNia.NetworkLicense.Classes.Util
{
    /// <summary>
    /// Opens and saves the user licence file (XML encrypted with MD5CryptoManager, in the ApplicationData folder).
    /// </summary>
    public static class NetworkLicenseManager
    {
        private const string userLicenseFileName = "UserLicence.dat";

        // The file belongs to one user on one machine.
        private static string Pass => Environment.UserName + "@" + Environment.MachineName;

        private static string UserLicensePath => Path.Combine(ApplicationData.Folder, userLicenseFileName);

        public static UserLicence OpenUserLicense()
        {
            if (!File.Exists(UserLicensePath))
                return null;
            var xml = MD5CryptoManager.Decrypt(File.ReadAllText(UserLicensePath), true, Pass);
            return xml.DeserializeFromXmlString(typeof(UserLicence)) as UserLicence;
        }

        public static void SaveUserLicense(UserLicence userLicense)
        {
            Directory.CreateDirectory(ApplicationData.Folder);
            File.WriteAllText(UserLicensePath, MD5CryptoManager.Encrypt(userLicense.SerializeToXmlString(), true, Pass));
        }

        /// <summary>True when another process (or handle) has the file open.</summary>
        public static bool IsFileLocked(string path)
        {
            try
            {
                using (File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                }
                return false;
            }
            catch (IOException)
            {
                return true;
            }
        }
    }
}
