// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.GraphStyle (see stubs/Civil3D): a view's graph settings.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class GraphStyle
    {
        public double VerticalExaggeration { get; set; } = 1;
    }
}
