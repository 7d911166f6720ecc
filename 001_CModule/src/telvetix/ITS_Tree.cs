/*
 * Describes a read-only node of the area tree, which is either an area or a device. Adg is another
 * name for area.
 */
namespace telvetix
{
    public interface IAreaTreeObject
    {
        AreaTreeObjectType object_type { get; }
        int id { get; }
        int parent_id { get; }
        string name { get; }
        string shortname { get; }
        bool enabled { get; }
    }

    public enum AreaTreeObjectType
    {
        area = 0,
        Adg = area,
        device = 1
    }

}
