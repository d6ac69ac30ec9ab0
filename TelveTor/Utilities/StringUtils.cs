using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace TelveTor.Utilities
{
    public static class StringUtils
    {
        /// <summary>
        /// Splits a list kept in one string, entries separated by semicolons or line breaks, into
        /// its trimmed, non-empty entries.
        /// </summary>
        public static IEnumerable<string> GetParsedStringData(string data)
        {
            if (string.IsNullOrEmpty(data))
                return new List<string>();
            return data.Split(new[] { ';', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(item => item.Trim())
                .Where(item => item.Length > 0)
                .ToList();
        }

        /// <summary>
        /// True when text starts with prefix (case-sensitive), e.g. a family name with a suffix
        /// added to the expected name.
        /// </summary>
        public static bool CompareByLeft(string text, string prefix)
        {
            if (text == null || prefix == null)
                return false;
            return text.StartsWith(prefix, StringComparison.Ordinal);
        }

        /// <summary>
        /// Replaces each character a file name may not hold with an underscore.
        /// </summary>
        public static string PrepareFileName(string fileName)
        {
            if (fileName == null)
                return null;
            foreach (char c in Path.GetInvalidFileNameChars())
                fileName = fileName.Replace(c, '_');
            return fileName;
        }
    }
}
