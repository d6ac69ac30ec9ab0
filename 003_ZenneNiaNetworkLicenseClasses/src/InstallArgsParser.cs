/*
 * Splits the installer's argument string by matching one regular expression across it, and each
 * match adds an InstallArg to Parameters in string order.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ZenneNia.NetworkLicense.SoftwarePotentialTools;

namespace ZenneNia.NetworkLicense.Classes.Util
{
    /// <summary>Splits an installed package's arguments (Key=Value or Key="Value with spaces") into parameters.</summary>
    public class InstallArgsParser
    {
        /// <summary>
        /// Key="a b" yields the value a b, while Key=a b yields a, and b is skipped because it has
        /// no '='.
        /// </summary>
        private static readonly Regex argument = new Regex("(?<key>[^\\s=]+)=(?:\"(?<value>[^\"]*)\"|(?<value>\\S*))");

        public List<InstallArg> Parameters { get; }

        public InstallArgsParser(InstalledPackage installedPackage)
        {
            // No package or no arguments leaves Parameters null, not empty.
            if (installedPackage == null || installedPackage.InstallArgs == null)
                return;
            Parameters = new List<InstallArg>();
            foreach (Match match in argument.Matches(installedPackage.InstallArgs))
                Parameters.Add(new InstallArg { Key = match.Groups["key"].Value, Value = match.Groups["value"].Value });
        }
    }

    public class InstallArg
    {
        public string Key { get; set; }
        public string Value { get; set; }
    }
}
