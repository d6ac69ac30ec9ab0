/*
 * Reads Revit's per-user KeyboardShortcuts.xml into a list of command-id and shortcut pairs and
 * answers which shortcuts a command has. RevitShortcuts.Init finds the file for the running Revit
 * version, deserializes it into Shortcuts and returns null when the file is absent or reading
 * fails; GetShortcuts then searches that list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using System.Linq;

using Autodesk.Revit.ApplicationServices;
using TelveTor.DebugUtilities;
using TelveTor.Utilities.SerializationUtils;

namespace ZenneNia.Extentions.Common.Serializations.KeyboardShortcuts
{
    /// <summary>
    /// Maps one entry's CommandId and Shortcuts XML attributes; Shortcuts holds all of a command's
    /// key combinations in one string separated by '#'.
    /// </summary>
    public class ShortcutItem
    {
        [XmlAttribute("CommandId")]
        public string CommandId;

        [XmlAttribute("Shortcuts")]
        public string Shortcuts;
    }

    public class RevitShortcuts
    {
        public List<ShortcutItem> Shortcuts;

        public static RevitShortcuts Init(Autodesk.Revit.ApplicationServices.Application app)
        {
            RevitShortcuts revitShortcuts = null;

            try
            {
                var productName = app.Product;

                // Get the user's roaming app data folder.
                string Path1 = System.Environment.GetFolderPath(
                  System.Environment.SpecialFolder.ApplicationData);

                // Append the Revit version folder and the shortcuts file to the folder path you retrieved.
                string Path2 = System.IO.Path.Combine(Path1, "Autodesk\\Revit");
                // The path becomes the roaming ApplicationData folder plus
                // Autodesk\Revit\<VersionName>\KeyboardShortcuts.xml, so each Revit version reads
                // its own file.
                string Path3 = System.IO.Path.Combine(Path2, app.VersionName);
                string PathFileToReading = System.IO.Path.Combine(Path3, "KeyboardShortcuts.xml");
                if (File.Exists(PathFileToReading))
                {
                    string xmlText = "";
                    using (StreamReader sr = File.OpenText(PathFileToReading))
                    {
                        xmlText = sr.ReadToEnd();
                    }

                    // The file's entries are wrapped in a RevitShortcuts root so they deserialize
                    // into the Shortcuts list; the file's XML declaration cannot stand inside it.
                    xmlText = "<RevitShortcuts>" + System.Text.RegularExpressions.Regex.Replace(xmlText, @"^\s*<\?xml[^>]*\?>", "") + "</RevitShortcuts>";
                    revitShortcuts = Serializer.DeserializeXml(xmlText, typeof(RevitShortcuts)) as RevitShortcuts;
                    xmlText = null;
                    GC.Collect();
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" Init() ", exc);
            }

            // Null when the file does not exist or any step throws.
            return revitShortcuts;
        }

        public RevitShortcuts()
        {
        }

        /// <summary>
        /// Returns the shortcuts of the first entry whose CommandId matches exactly, split on '#',
        /// e.g. "A#B" gives ["A", "B"]. An empty list comes back when nothing matches, when that
        /// entry has no Shortcuts attribute, or when the Shortcuts list is null, which makes the
        /// loop throw with only a debug message.
        /// </summary>
        public List<string> GetShortcuts(string commandId)
        {
            List<string> result = new List<string>();

            try
            {
                foreach (var item in Shortcuts)
                {
                    if (item.CommandId == commandId)
                    {
                        if (item.Shortcuts == null)
                            return result;

                        var shortcuts = item.Shortcuts.Split('#');
                        result = shortcuts.ToList();
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" GetShortcuts(string commandId)  ", exc);
            }


            return result;
        }
    }
}
