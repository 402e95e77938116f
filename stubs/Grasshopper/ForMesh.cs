// Stand-in for the Grasshopper host SDK: the host's display settings read by the mesh components.
namespace Grasshopper
{
    public enum GH_PruderyFilter { None }

    public static class CentralSettings
    {
        public static GH_PruderyFilter PruderyLevel { get; set; }
    }
}
