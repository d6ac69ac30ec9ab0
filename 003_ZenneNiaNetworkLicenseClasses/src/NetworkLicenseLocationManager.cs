/*
 * Resolves, stores and validates the folder that holds the network licence file. A location is
 * looked up first in the LicenceLocation.xml application data file and, when that is blank, in the
 * "LicenceLocation" installation parameter of the installed package. The Set methods persist a
 * chosen folder both to that XML file and, as a full .lic path, to the user licence. A separate
 * variant instead points the SpAgent distributor URI at the installation parameter, unless the
 * current distributor is a plain-http address on a non-default port. The CheckLicensePath
 * overloads turn a licence path into a pass/fail result plus a localized message naming the part
 * that is missing.
 */
using System.Linq;
using Tallenex.Mui;
using ZenneNia.NetworkLicense.Classes.Util;
using System;
using ZenneNia.NetworkLicense.ExtentionFunctions;
using ZenneNia.NetworkLicense.SerializableObjects;
using ZenneNia.NetworkLicense.SoftwarePotentialTools;
using System.IO;
using Sp.Agent;

namespace ZenneNia.NetworkLicense.Classes
{
    public class NetworkLicenseLocationManager
    {
        /// <summary>
        /// Written by the static SetNetworkLicenceLocation and read back as a serialized string by
        /// the Get and SetDefault methods.
        /// </summary>
        private const string xmlFileNameLicenceLocation = "LicenceLocation.xml";

        public string GetNetworkLicenceLocation()
        {
            // Starts empty so that a failed read still falls through to the installation parameter
            // below.
            var networkLicenceLocation = "";

            try
            {
                // The "as string" cast yields null for a non-string result, and the blank check
                // below treats that like a missing file.
                networkLicenceLocation = ApplicationData.DeserializeXml(typeof(string), xmlFileNameLicenceLocation) as string;
            }
            catch
            {
            }

            try
            {
                // The stored value wins; the installation parameter is consulted only when the
                // stored value is null, empty or whitespace, so the result can still be null if no
                // parameter matches.
                if (String.IsNullOrWhiteSpace(networkLicenceLocation))
                {
                    var installArgsParser = new InstallArgsParser(CurrentPackage.InstalledPackage);
                    if (installArgsParser.Parameters != null)
                    {
                        if (installArgsParser.Parameters.Any(x => x != null && x.Key != null && x.Key == "LicenceLocation"))
                        {
                            // The preceding Any check ensures Find has a matching entry to return,
                            // so .Value is read from a real parameter.
                            networkLicenceLocation = installArgsParser.Parameters.Find(x => x != null && x.Key == "LicenceLocation").Value;
                        }
                    }
                }
            }
            catch
            {
            }

            return networkLicenceLocation;
        }

        /// <summary>
        /// Establece si no se ha hecho nunca la ubicación de las licencias por defecto con la guardada en la cctimstaller.
        /// </summary>
        /// <returns></returns>
        public string SetDefaultNetworkLicenceLocation()
        {
            // Uses the same lookup order as GetNetworkLicenceLocation, but a value taken from the
            // installation parameter is also persisted. Later calls then find it in the XML file.
            // A stored value is returned unchanged and nothing is written.
            var networkLicenceLocation = "";

            try
            {
                networkLicenceLocation = ApplicationData.DeserializeXml(typeof(string), xmlFileNameLicenceLocation) as string;
            }
            catch
            {
            }

            try
            {
                if (String.IsNullOrWhiteSpace(networkLicenceLocation))
                {
                    var installArgsParser = new InstallArgsParser(CurrentPackage.InstalledPackage);
                    if (installArgsParser.Parameters != null)
                    {
                        if (installArgsParser.Parameters.Any(x => x != null && x.Key != null && x.Key == "LicenceLocation"))
                        {
                            networkLicenceLocation = installArgsParser.Parameters.Find(x => x != null && x.Key == "LicenceLocation").Value;
                            // Saving here also rewrites the user licence path so it points at this
                            // folder.
                            SetNetworkLicenceLocation(networkLicenceLocation);
                        }
                    }
                }
            }
            catch
            {
            }

            return networkLicenceLocation;
        }

        /// <summary>
        /// Establece si no se ha hecho nunca la ubicación de las licencias por defecto con la guardada en la cctimstaller.
        /// </summary>
        /// <returns></returns>
        public string SetDefaultNetworkLicenceLocationNEW()
        {
            var networkLicenceLocation = "";

            bool localhost = false;

            try
            {
                var u = Hellper.GetDistributorURI();
                if (!string.IsNullOrWhiteSpace(u.OriginalString))
                {
                    Uri uri;
                    var tryParse = Uri.TryCreate(u.OriginalString, UriKind.Absolute, out uri);
                    localhost = tryParse && uri.Scheme == Uri.UriSchemeHttp && !uri.IsDefaultPort;
                }

            }
            catch
            {
            }

            try
            {
                // Unlike the other lookups, this branch neither reads nor saves
                // LicenceLocation.xml.
                if (!localhost)
                {
                    var installArgsParser = new InstallArgsParser(CurrentPackage.InstalledPackage);
                    if (installArgsParser.Parameters != null)
                    {
                        if (installArgsParser.Parameters.Any(x => x != null && x.Key != null && x.Key == "LicenceLocation"))
                        {
                            networkLicenceLocation = installArgsParser.Parameters.Find(x => x != null && x.Key == "LicenceLocation").Value;

                            // A relative value makes new Uri throw; the catch swallows it and the
                            // distributor stays unchanged, yet the raw value is still returned.
                            Uri uri = new Uri(networkLicenceLocation);
                            SpAgent.Configuration.DistributorBaseUri = uri;
                        }
                    }
                }

            }
            catch
            {
            }

            return networkLicenceLocation;
        }

        public string SetNetworkLicenceLocation(string networkLicenceLocation)
        {
            var oldLocation = "";
            try
            {
                // Falls back to a default licence when none is stored, so a first-time location
                // can still be saved. Any failure, including one from saving, is swallowed.
                UserLicence userLicense = NetworkLicenseManager.OpenUserLicense();
                if (userLicense == null)
                {
                    userLicense = UserLicence.CreateDefaultUserLicense();
                }

                SetNetworkLicenceLocation(userLicense, networkLicenceLocation);
            }
            catch
            {
            }
            return oldLocation;
        }

        public static void SetNetworkLicenceLocation(UserLicence userLicense, string networkLicenceLocation)
        {
            // For example, the definition name "My App" becomes "MyApp.lic", while "Tool.lic"
            // stays as is; Trim then strips other leading or trailing whitespace.
            var licenceFileName = CurrentPackage.Package.Definition.Name;
            licenceFileName = licenceFileName.Replace(" ", "").Trim();
            if (!licenceFileName.EndsWith(".lic"))
            {
                licenceFileName += ".lic";
            }
            // Path.Combine throws on a null location before anything is written.
            userLicense.LicensePath = Path.Combine(networkLicenceLocation, licenceFileName);
            try
            {
                // A failed XML write is ignored, so the user licence below is still saved even
                // when the stored location isn't.
                ApplicationData.SerializeXml(networkLicenceLocation, xmlFileNameLicenceLocation);
            }
            catch
            {
            }

            // Not wrapped in try/catch, so save errors reach the caller; the instance overload
            // swallows them.
            NetworkLicenseManager.SaveUserLicense(userLicense);
        }

        /// <summary>
        /// Comprueba si la la ruta es válida, que el archivo de licencia coincide con el nombre en apc y que tenemos conexión de red.
        /// </summary>
        /// <param name="userLicense"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        public static bool CheckLicensePath(UserLicence userLicense, out string message)
        {
            // Returns true as soon as the directory and file exist; unlike the string overload, it
            // checks neither network availability nor file locks.
            message = "";
            if (userLicense != null)
            {
                var licenceFileName = Path.GetFileName(userLicense.LicensePath);
                // GetDirectoryName can return null, for example for a root path, and
                // Directory.Exists(null) is false, so such paths end in the missing-location
                // branch.
                var licenceFileDirectory = Path.GetDirectoryName(userLicense.LicensePath);
                if (Directory.Exists(licenceFileDirectory) && File.Exists(userLicense.LicensePath))//location exist and licence file exist
                {
                    return true;
                }
                else if (Directory.Exists(licenceFileDirectory))//location exist but not licence file
                {
                    if (!File.Exists(userLicense.LicensePath))
                    {
                        message = string.Format(Localization.GetString("messageCantFindLicenceFile"), licenceFileName, licenceFileDirectory);
                        message = message + "\n" + Localization.GetString("messageMakeSureValidLicenseFileExist");
                        return false;
                    }


                }
                else//service location does not exist
                {
                    // The network check comes first, so an offline machine gets the no-network
                    // message instead of a missing-location one.
                    if (!NewtorkUtilities.IsNetworkAvailable())
                    {
                        message = Localization.GetString("messageNoNetwork");
                        return false;
                    }

                    message = string.Format(Localization.GetString("messageCantFindLocation"), licenceFileDirectory);
                    message = message + "\n" + Localization.GetString("messageMakeSureValidLicenseFileExist");
                    return false;
                }
            }

            // Reached for a null userLicense, returning false with an empty message.
            return false;
        }

        /// <summary>
        /// Comprueba si la la ruta es válida, que el archivo de licencia coincide con el nombre en apc y que tenemos conexión de red.
        /// </summary>
        /// <param name="licensePath"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        public static bool CheckLicensePath(string licensePath, out string message)
        {
            message = "";
            if (!string.IsNullOrEmpty(licensePath))
            {
                var licenceFileName = Path.GetFileName(licensePath);
                var licenceFileDirectory = Path.GetDirectoryName(licensePath);
                // An existing file still fails when the network is unavailable or IsFileLocked
                // reports it in use, and each failure sets its own localized message.
                if (Directory.Exists(licenceFileDirectory) && File.Exists(licensePath))//location exist and licence file exist
                {
                    if (!NewtorkUtilities.IsNetworkAvailable())
                    {
                        message = Localization.GetString("messageNoNetwork");
                        return false;
                    }

                    if (NetworkLicenseManager.IsFileLocked(licensePath))
                    {
                        message = string.Format(Localization.GetString("messageLicenceFileIsBeingUsed"), Path.GetFileName(licensePath));
                        return false;
                    }
                    return true;

                }
                
                if (Directory.Exists(licenceFileDirectory))//location exist but not licence file
                {
                    if (!File.Exists(licensePath))
                    {
                        message = string.Format(Localization.GetString("messageCantFindLicenceFile"), licenceFileName, licenceFileDirectory);
                        message = message + "\n" + Localization.GetString("messageMakeSureValidLicenseFileExist");
                        return false;
                    }


                }
                else//service location does not exist
                {
                    // As in the other overload, being offline is reported before the missing
                    // folder.
                    if (!NewtorkUtilities.IsNetworkAvailable())
                    {
                        message = Localization.GetString("messageNoNetwork");
                        return false;
                    }

                    message = string.Format(Localization.GetString("messageCantFindLocation"), licenceFileDirectory);
                    message = message + "\n" + Localization.GetString("messageMakeSureValidLicenseFileExist");
                    return false;
                }
            }
            // Reached for a null or empty path, returning false with an empty message.
            return false;
        }
    }
}
