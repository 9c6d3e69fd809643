// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStylesSampleLineRoot (see stubs/Civil3D): the working
// drawing's sample line label styles.
namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStylesSampleLineRoot
    {
        public LabelStyleCollection LabelStyles
        {
            get
            {
                var styles = new LabelStyleCollection();
                styles.AddRange(StyleBase.IdsOf<LabelStyle>());
                return styles;
            }
        }
    }
}
