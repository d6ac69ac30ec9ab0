/*
 * Turns the first non-null binding value into a BitmapImage, loaded from that value's text as a
 * relative URI, and returns null when all values are null. Converting back is not supported, so
 * bindings must be one-way.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{
  public class SelectedRadioButtonTagToImageSourceConverter : IMultiValueConverter
  {

    public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      object result = null;
      foreach (object value in values)
      {
        if (value != null)
        {
          result = new BitmapImage(new Uri(value.ToString(), UriKind.Relative));
          break;
        }

      }
      return result;
    }


    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }

  }
}
