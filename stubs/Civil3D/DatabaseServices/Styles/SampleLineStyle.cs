// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.SampleLineStyle (see stubs/Civil3D): a sample line's style, by name (see StyleBase).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class SampleLineStyle : StyleBase
    {
    }
}
