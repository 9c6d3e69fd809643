// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectContext (see stubs/AutoCAD): a named context (scale).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class ObjectContext
    {
        public string Name { get; set; }

        /// <summary>The native id of the context: none here.</summary>
        public System.IntPtr UniqueIdentifier => System.IntPtr.Zero;
    }
}
