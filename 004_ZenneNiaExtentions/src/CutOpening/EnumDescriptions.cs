using System;
using System.Reflection;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm;

namespace ZenneNia.Extentions.CutOpening
{
    public static class EnumDescriptions
    {
        /// <summary>The text of the value's Localized entry, else its default text; without one, the name.</summary>
        public static string GetDescription(this Enum value)
        {
            FieldInfo field = value.GetType().GetField(value.ToString());
            LocalizedAttribute localized = field == null ? null : field.GetCustomAttribute<LocalizedAttribute>();
            return localized == null ? value.ToString() : Localization.GetString(localized.Key, localized.DefaultValue);
        }
    }
}
