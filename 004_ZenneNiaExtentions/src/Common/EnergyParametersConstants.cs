/*
 * Holds a private building-type string and ConductivityType2, a flag-style enum whose values are
 * distinct powers of two so they can be combined.
 */
namespace ZenneNia.Extentions.Common
{
    public class EnergyParametersConstants
    {
        private string _buildingType = string.Empty;

        public enum ConductivityType2 : int
        {
            Area = 1,
            Perimeter = 2,
            Length = 4,
            Height = 8,
        }
    }
}
