// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.SubEntityTraits (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class SubEntityTraits
    {
        /// <summary>Colour index of what is drawn next (256 ByLayer, 0 ByBlock).</summary>
        public short Color { get; set; } = 256;
    }
}
