/*
 * Carries three settings in public fields: an insulation thickness, an intersection offset
 * tolerance and an auto-join flag. They can be assigned one by one, or all at once through the
 * second constructor.
 */
namespace ZenneNia.Extentions.CutOpening.HelperClasses
{
    public class JoineryData
    {
        #region Public Properties

        public double InsulationThicknessByConfig;
        public double IntersectionOffsetTollerance;
        public bool AutoJoin;

        #endregion

        #region Constructors

        /// <summary>
        /// Leaves both numbers at 0 and AutoJoin false until the fields are assigned.
        /// </summary>
        public JoineryData()
        {
        }

        public JoineryData(double insulationThicknessByConfiguration, double intersectionOffsetTollerance, bool autoJoin)
        {
            this.InsulationThicknessByConfig = insulationThicknessByConfiguration;
            this.IntersectionOffsetTollerance = intersectionOffsetTollerance;
            this.AutoJoin = autoJoin;
        }

        #endregion

    }

}
