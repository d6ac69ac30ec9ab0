/*
 * Holds a read-only flag and a hidden flag; the parameterless constructor leaves both false, the
 * other sets both.
 */
namespace ZenneNia.Extentions.Forms.SharedParameterCreationManager
{
    public class ColumnInfo
    {
        public bool ReadOnly;

        public bool Hidden;

        public ColumnInfo()
        {

        }

        public ColumnInfo(bool readOnly, bool hidden)
        {
            ReadOnly = readOnly;
            Hidden = hidden;
        }
    }
}
