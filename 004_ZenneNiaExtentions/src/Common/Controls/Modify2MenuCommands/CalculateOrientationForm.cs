/*
 * Builds the orientation settings dialog in code. It has two radio buttons for 8 or 16 compass
 * points, a degrees check box, a combo box listing every RoundingDigits value, and OK and Cancel
 * buttons. The check box and combo box bind to the DataContext, which the caller sets after
 * construction. The radio buttons are wired by hand in Choice. OK saves the config and closes with
 * DialogResult true; Cancel closes through IsCancel without saving.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Localization = Tallenex.Mui.Localization;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>
    /// The orientation settings dialog (WPF): compass points (8 or 16) or degrees, and the rounding
    /// of degrees, bound to the CalculateOrientationConfig given as DataContext; OK saves it.
    /// </summary>
    public class CalculateOrientationForm : Window
    {
        public CalculateOrientationForm()
        {
            Width = 300;
            // Width stays 300 while the height follows the stack panel.
            SizeToContent = SizeToContent.Height;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            StackPanel panel = new StackPanel { Margin = new Thickness(8) };
            panel.Children.Add(Choice("CompassType", CompassType.c8Point, "8"));
            panel.Children.Add(Choice("CompassType", CompassType.c16Point, "16"));
            CheckBox degrees = new CheckBox { Content = Localization.GetString("globalCaptionDegrees", "Degrees"), Margin = new Thickness(0, 8, 0, 0) };
            degrees.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, new Binding("Degrees"));
            panel.Children.Add(degrees);
            ComboBox rounding = new ComboBox { ItemsSource = Enum.GetValues(typeof(RoundingDigits)) };
            rounding.SetBinding(System.Windows.Controls.Primitives.Selector.SelectedItemProperty, new Binding("RoundingDigits"));
            panel.Children.Add(rounding);
            Button ok = new Button { Content = Localization.GetString("buttonOK", "OK"), IsDefault = true, Margin = new Thickness(0, 8, 0, 0) };
            // By the time of the click, the two-way bindings have already written the check box
            // and combo box values to the config. Setting DialogResult closes a window shown with
            // ShowDialog.
            ok.Click += (s, e) =>
            {
                CalculateOrientationConfig config = DataContext as CalculateOrientationConfig;
                if (config != null)
                    config.Save();
                DialogResult = true;
            };
            panel.Children.Add(ok);
            panel.Children.Add(new Button { Content = Localization.GetString("buttonCancel", "Cancel"), IsCancel = true });
            Content = panel;
        }

        private static RadioButton Choice(string property, CompassType value, string text)
        {
            RadioButton button = new RadioButton { Content = text, GroupName = property };
            // Checking a button writes its value into the config. Both buttons share a GroupName,
            // so checking one unchecks the other. The DataContext must be a
            // CalculateOrientationConfig when this fires.
            button.Checked += (s, e) => ((CalculateOrientationConfig)button.DataContext).CompassType = value;
            // The DataContext is inherited from the window, so setting it there checks the button
            // that matches the stored CompassType. That check fires Checked, which writes back the
            // same value.
            button.DataContextChanged += (s, e) => button.IsChecked = button.DataContext is CalculateOrientationConfig && ((CalculateOrientationConfig)button.DataContext).CompassType == value;
            return button;
        }
    }
}
