// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.HostApplicationServices (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class HostApplicationServices
    {
        /// <summary>The database that new entities take their defaults from (the active drawing's).</summary>
        public static Database WorkingDatabase { get; set; }
    }
}
