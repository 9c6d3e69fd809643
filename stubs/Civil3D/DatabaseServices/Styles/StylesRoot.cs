// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.StylesRoot (see stubs/Civil3D): a drawing's styles.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class StylesRoot
    {
        public LabelStylesRoot LabelStyles { get; } = new LabelStylesRoot();

        /// <summary>The working drawing's parts lists by name.</summary>
        public PartsListCollection PartsListSet { get; } = new PartsListCollection();
        public SampleLineStyleCollection SampleLineStyles { get; } = new SampleLineStyleCollection();

        public SectionStyleCollection SectionStyles { get; } = new SectionStyleCollection();
    }
}
