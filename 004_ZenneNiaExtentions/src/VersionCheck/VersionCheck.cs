/*
 * Builds the update command caption and asks a SOAP service at the static ServiceAddress for the
 * newest build of a package, to decide whether the running build needs an update.
 * IsUpdateRequiredForCurrentBuild reads ServiceAddress, so the address must be set first. The
 * server reply must contain four digits, an underscore and eight digits. The local build is
 * rebuilt in the same layout, and the minor field and the part after the underscore are compared
 * as numbers. Any failure, including network errors and timeouts, gives false.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Text.RegularExpressions;
using Tallenex.Mui;
using ZenneNia.Extentions.ProductVersionServiceReference;

namespace ZenneNia.Extentions.VersionCheck
{
    /// <summary>
    /// Version check operations class.
    /// </summary>
    public class VersionCheck
    {
        /// <summary>
        /// The update web service's address, which the caller takes from the add-in's settings.
        /// </summary>
        public static string ServiceAddress;

        /// <summary>
        /// Return the command name.
        /// </summary>
        /// <param name="installedComponentsCount"></param>
        /// <param name="packageName"></param>
        /// <returns></returns>
        public static string GetUpdateFunctionName(int installedComponentsCount, string packageName)
        {
            // A count of one, zero or below uses the plain caption; from two components up, the
            // package name is formatted into the package caption.
            string Name = Localization.GetString("commandUpdate");
            if (installedComponentsCount > 1)
            {
                Name = string.Format(Localization.GetString("commandUpdatePackage"), packageName);
            }

            return Name;
        }

        /// <summary>
        /// Verify with the web service for the current build version.
        /// </summary>
        /// <param name="CurrentPackage"></param>
        /// <param name="currentPackageVersionMinor"></param>
        /// <param name="currentPackagePackageDefinitionVersionMajor"></param>
        /// <param name="currentPackagePackageVersionBuild"></param>
        /// <returns></returns>
        public static bool IsUpdateRequiredForCurrentBuild(string CurrentPackage, int currentPackageVersionMinor,
            int currentPackagePackageDefinitionVersionMajor, int currentPackagePackageVersionBuild)
        {
            bool updateRequired = false;

            try
            {
                // The binding uses BasicHttpSecurityMode.None, with one-minute open, close and
                // send timeouts and a ten-minute receive timeout. A timeout throws and ends in the
                // catch, which returns false.
                Binding binding = new BasicHttpBinding(BasicHttpSecurityMode.None)
                {
                    Name = "SoftwareInformation",
                    CloseTimeout = TimeSpan.Parse("00:01:00"),
                    OpenTimeout = TimeSpan.Parse("00:01:00"),
                    ReceiveTimeout = TimeSpan.Parse("00:10:00"),
                    SendTimeout = TimeSpan.Parse("00:01:00")
                };

                // A null, empty or malformed ServiceAddress throws here, and the method returns
                // false.
                EndpointAddress endpoint = new EndpointAddress(ServiceAddress);
                SoftwareInformationSoapClient info = new SoftwareInformationSoapClient(binding, endpoint);
                info.Open();
                string latestPackageBuild = info.GetLatestBuildVersion(CurrentPackage);

                // A null or empty reply, or one that fails the pattern, skips every comparison and
                // returns false.
                if (!string.IsNullOrEmpty(latestPackageBuild))
                {
                    // First validate the web service string
                    string buildPattern = @"\d\d\d\d_\d\d\d\d\d\d\d\d";
                    Regex buildRegex = new Regex(buildPattern);

                    if (buildRegex.IsMatch(latestPackageBuild))
                    {
                        // minor version
                        int minorVersion = currentPackageVersionMinor;
                        string minorFull = string.Empty;

                        // Pads the minor version to two digits: 5 becomes 05 and 12 stays 12, so
                        // it lines up with characters 2 and 3 of the reply.
                        if (minorVersion < 10)
                        {
                            minorFull = "0" + minorVersion.ToString();
                        }
                        else
                        {
                            minorFull = minorVersion.ToString();
                        }

                        // For example major 3, minor 5 and build 12 give "0305_20112". The server
                        // minor is read from characters 2-3 and the build number from character 5
                        // on, so the local string must keep the same layout.
                        string currentPackageBuild = currentPackagePackageDefinitionVersionMajor.ToString("00") + minorFull + "_201" + currentPackagePackageVersionBuild; // "201" is added to structure it as the server does
                        // Exact string equality means no update is needed; only a differing reply
                        // goes on to the numeric checks.
                        if (currentPackageBuild.Equals(latestPackageBuild) == false)
                        {
                            // Characters 2 and 3 hold the server minor. The major in characters 0
                            // and 1 is never compared, so a reply that differs only in the major
                            // returns false.
                            string minorString = latestPackageBuild.Substring(2, 2);
                            int minor = 0;

                            object minorObj = null;
                            if (int.TryParse(minorString, out minor))
                            {
                                minorObj = minor;
                            }

                            // The minor and build checks are independent. Server 0304_20120
                            // against local 0305_20112 still returns true, because 20120 exceeds
                            // 20112 even though minor 4 is below 5.
                            if ((minorObj != null) && (minor > minorVersion))
                            {
                                updateRequired = true;
                            } 
                            
                            // compare the other number
                            string serverBuildString = latestPackageBuild.Substring(5);
                            int serverBuild = 0;

                            // This variable only records that the server build parsed; its stored
                            // value is never read.
                            object serverBuildobj = null;
                            if (int.TryParse(serverBuildString, out serverBuild))
                            {
                                serverBuildobj = minor;
                            }

                            // The local part after the underscore is 201 followed by the build, so
                            // build 12 gives 20112. A build of 10000000 or more gives too many
                            // digits for int, TryParse fails, and then only the minor check can
                            // require an update.
                            string localBuildString = currentPackageBuild.Substring(5);
                            int localBuild = 0;
                            
                            object localBuildObj = null;
                            if (int.TryParse(localBuildString, out localBuild))
                            {
                                localBuildObj = localBuild;
                            }

                            if ((serverBuildobj != null) && (localBuildObj != null) && (serverBuild > localBuild))
                            {
                                updateRequired = true;
                            }
                        } 

                        info.Close();
                        return updateRequired;
                    }
                }
            }
            catch
            {
                // Returns updateRequired as it stands at the failure: false for any failure before
                // the comparisons, but true if Close throws after a positive result.
                return updateRequired;
            }

            // Reached when the reply is empty or does not match the pattern, so it returns false.
            return updateRequired;
        }
    }
}
