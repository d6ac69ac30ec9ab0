/*
 * Loads, edits and saves the wall-join settings: a shortening type and a gap distance, kept as an
 * XML file through ApplicationData. GetConfiguration returns the stored settings, or the
 * constructor's defaults when nothing can be read. ShowConfigurationForm fills a combo-box value
 * form with localized shortening choices and with the stored gap, converted from feet to the
 * document's display length unit. On OK it converts the entry back to feet and writes a new
 * configuration.
 */
using System;
using System.Text;
using System.Xml.Serialization;
using ZenneNia.Extentions.Utilities;
using System.Data;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using ZenneNia.Extentions.Common.Controls;
using Tallenex.Mui;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.BID.WallJoins.Configuration
{
    public class WallJoinsConfiguration
    {
        /// <summary>
        /// Name of the file that both GetConfiguration and ShowConfigurationForm read, and that the
        /// form writes on OK.
        /// </summary>
        const string XmlFileName = "WallJoinsConfiguration.xml";
        public WallShorteningType ShorteringType { get; set; }
        /// <summary>
        /// Kept in Revit internal length units (feet). Only the form converts it to and from
        /// display units.
        /// </summary>
        public double GapDistanceInFeet { get; set; }

        /// <summary>
        /// These defaults apply whenever no stored file can be read: shorten at both ends, with no
        /// gap.
        /// </summary>
        public WallJoinsConfiguration()
        {
            ShorteringType = WallShorteningType.AtBothEnds;
            GapDistanceInFeet = 0;
        }

        public static WallJoinsConfiguration GetConfiguration()
        {
            // The "as" cast gives null when deserialization returns nothing or a different type,
            // and the check below then falls back to defaults.
            WallJoinsConfiguration config = Utilities.ApplicationData.DeserializeXml(typeof(WallJoinsConfiguration), XmlFileName, true) as WallJoinsConfiguration;
            if (config == null)
            {
                config = new WallJoinsConfiguration();
            }

            return config;
        }

        public static void ShowConfigurationForm(UIApplication uiApp, string formCaption = "")
        {
            if (string.IsNullOrWhiteSpace(formCaption))
            {
                formCaption = Localization.GetString("menuItemWallJoinsConfiguration");
            }


            FormGetValueComboBoxEPP f = new FormGetValueComboBoxEPP(formCaption, typeof(double));
            f.comboBoxValues.DataSource = GetShorteningTypesDt().DefaultView;
            f.comboBoxValues.DisplayMember = "Name";
            f.comboBoxValues.ValueMember = "ShorteningType";
            f.Width = 300;
            f.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;

            f.labelValue.Text = Localization.GetString("globalCaptionGapDistance") + ":";
            f.labelValueSelectComboBox.Text = "";


            WallJoinsConfiguration config = Utilities.ApplicationData.DeserializeXml(typeof(WallJoinsConfiguration), XmlFileName, true) as WallJoinsConfiguration;

            // These length format options give the display unit used both to show the stored gap
            // and to convert the typed value back to feet.
            FormatOptions fo = uiApp.ActiveUIDocument.Document.GetUnits().GetFormatOptions(UnitType.UT_Length);
            if (config != null)
            {
                // The value is rounded to three decimals for display, so saving without editing
                // may store a slightly different gap.
                f.tbValue.Text = Math.Round(ZenneNia.UnitUtilities.MyUnit.CovertFromAPI(fo.DisplayUnits, config.GapDistanceInFeet), 3).ToString();
                f.comboBoxValues.SelectedValue = (int)config.ShorteringType; // the table keeps an enum column's values as Int32
            }
            else
            {
                f.tbValue.Text = "0";
                f.comboBoxValues.SelectedValue = (int)WallShorteningType.AtBothEnds;
            }

            // Only OK writes the file; any other result leaves the stored settings as they were.
            if (f.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {


                WallShorteningType shorteningType = (WallShorteningType)f.comboBoxValues.SelectedValue;
                double distance = 0;
                // If the text does not parse, TryParse sets distance to 0, so a zero gap is saved.
                double.TryParse(f.ReturnValue, out distance);

                // A fresh object is built rather than updating the loaded one, so the saved file
                // holds exactly these two values.
                WallJoinsConfiguration newConfig = new WallJoinsConfiguration();
                newConfig.ShorteringType = shorteningType;
                newConfig.GapDistanceInFeet = ZenneNia.UnitUtilities.MyUnit.CovertToAPI(distance, fo.DisplayUnits);

                Utilities.ApplicationData.SerializeXml(newConfig, XmlFileName);

            }
        }


        /// <summary>
        /// Builds the combo-box source: the ShorteningType column is the value member and Name
        /// holds the localized caption. There are three rows: start point, end point and both ends.
        /// </summary>
        static DataTable GetShorteningTypesDt()
        {
            DataTable dt = new DataTable();

            dt.Columns.Add("ShorteningType", typeof(WallShorteningType));
            dt.Columns.Add("Name", typeof(string));

            dt.Rows.Add(WallShorteningType.AtStartPoint, Localization.GetString("globalCaptionStartPoint"));
            dt.Rows.Add(WallShorteningType.AtEndPoint, Localization.GetString("globalCaptionEndPoint"));
            dt.Rows.Add(WallShorteningType.AtBothEnds, Localization.GetString("globalCaptionBothEnds"));

            return dt;
        }

    }
    
}
