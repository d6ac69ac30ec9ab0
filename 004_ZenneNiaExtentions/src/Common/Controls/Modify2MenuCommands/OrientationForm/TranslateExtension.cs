/*
 * Supplies localized text to XAML. ProvideValue looks up Key through Localization, uses
 * DefaultValue as the fallback only when one is set, and appends Postfix.
 */
using System;
using System.Windows.Markup;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{

  public class TranslateExtension : MarkupExtension
  {
    private string _key;
    private string _defaultValue;
    [ConstructorArgument("defaultValue")]
    public string DefaultValue
    {
      get { return _defaultValue; } set { _defaultValue = value; }
    }


    private string _postfix = "";

    public TranslateExtension()
    {
    }

    public TranslateExtension(string key, string defaultValue)
    {
      _key = key;
      _defaultValue = defaultValue;
    }


    [ConstructorArgument("key")]
    public string Key { get { return _key; } set { _key = value; } }

    [ConstructorArgument("postfix")]
    public string Postfix { get { return _postfix; } set { _postfix = value; } }

    /// <summary>
    /// For example, Key "lblAngle" with Postfix ":" yields the localized text followed by ":". A
    /// null DefaultValue selects the lookup with one argument. Postfix defaults to empty, so
    /// nothing is appended unless it is set.
    /// </summary>
    public override object ProvideValue(IServiceProvider serviceProvider)
    {

      if (_defaultValue != null)
      {
        return Localization.GetString(_key, _defaultValue) + _postfix;
      }
      else
      {
        return Localization.GetString(_key) + _postfix;
      }
    }

  }
}
