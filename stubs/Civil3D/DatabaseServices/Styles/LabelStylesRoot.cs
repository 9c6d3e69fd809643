// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStylesRoot (see stubs/Civil3D).
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStylesRoot
    {
        public LabelStyleCollection GeneralNoteLabelStyles { get; } = new LabelStyleCollection();

        public LabelStylesSampleLineRoot SampleLineLabelStyles { get; } = new LabelStylesSampleLineRoot();
    }
}
