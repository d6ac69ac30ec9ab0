using ZenneNia.NetworkLicense.Classes.Util;

namespace ZenneNia.NetworkLicense.SoftwarePotentialTools
{
    /// <summary>
    /// The licensed package: its definition and the record its installer leaves in the ApplicationData folder
    /// (InstalledPackage.xml: the package name and the arguments it was installed with).
    /// </summary>
    public static class CurrentPackage
    {
        private const string xmlFileNameInstalledPackage = "InstalledPackage.xml";
        private const string defaultPackageName = "ZenneNia Extentions";

        public static InstalledPackage InstalledPackage =>
            ApplicationData.DeserializeXml(typeof(InstalledPackage), xmlFileNameInstalledPackage) as InstalledPackage;

        public static Package Package
        {
            get
            {
                var name = InstalledPackage?.Name;
                return new Package { Definition = new PackageDefinition { Name = string.IsNullOrWhiteSpace(name) ? defaultPackageName : name } };
            }
        }
    }

    public class InstalledPackage
    {
        public string Name { get; set; }

        /// <summary>The installer's arguments, e.g. <c>LicenceLocation="\\server\licences"</c>.</summary>
        public string InstallArgs { get; set; }
    }

    public class Package
    {
        public PackageDefinition Definition { get; set; }
    }

    public class PackageDefinition
    {
        public string Name { get; set; }
    }
}
