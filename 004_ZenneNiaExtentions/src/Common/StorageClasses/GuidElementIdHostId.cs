/*
 * Holds a Guid string plus host and element ids; the constructor's ductId goes into ElementId.
 */
namespace ZenneNia.Extentions.Common.StorageClasses
{
    public class GuidElementIdHostId
    {
        public string Guid;
        public int HostId;
        public int ElementId;

        public GuidElementIdHostId()
        {

        }
        public GuidElementIdHostId( string guid, int hostId, int ductId)
        {
            Guid = guid;
            HostId = hostId;
            ElementId = ductId;
        }
    }
}
