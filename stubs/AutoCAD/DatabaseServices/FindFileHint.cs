// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.FindFileHint (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum FindFileHint
    {
        Default,
        FontFile,
        CompiledShapeFile,
        TrueTypeFontFile,
        EmbeddedImageFile,
        XRefDrawing,
        PatternFile,
        ArxApplication,
        FontMapFile,
        UnderlayFile
    }
}
