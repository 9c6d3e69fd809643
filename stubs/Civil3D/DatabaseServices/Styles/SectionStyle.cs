// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.SectionStyle (see stubs/Civil3D): the style a section is drawn with, by name (see StyleBase).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class SectionStyle : StyleBase
    {
    }
}
