// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyle (see stubs/Civil3D): a label's style, by name (see StyleBase).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyle : StyleBase
    {
    }
}
