using System;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{
    /// <summary>
    /// The localization key of an enum value, with the English text for a key without an entry.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class LocalizedAttribute : Attribute
    {
        public string Key { get; private set; }
        public string DefaultValue { get; private set; }

        public LocalizedAttribute(string key, string defaultValue)
        {
            Key = key;
            DefaultValue = defaultValue;
        }
    }
}
