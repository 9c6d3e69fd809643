// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmSheetSet (see stubs/SheetSet): the sheet set, its settings and custom
// properties; its own sheets and subsets as a subset's.
namespace ACSMCOMPONENTS25Lib
{
    public class AcSmSheetSet : AcSmSubset
    {
        internal readonly AcSmCustomPropertyBag PropertyBag = new AcSmCustomPropertyBag();
        internal IAcSmFileReference NewSheetLocation = new AcSmFileReference();
        internal bool PromptForDwt = true;

        public override string GetTypeName() => "AcSmSheetSet";

        public AcSmCustomPropertyBag GetCustomPropertyBag() => PropertyBag;

        /// <summary>A copy: SetNewSheetLocation stores a change.</summary>
        public IAcSmFileReference GetNewSheetLocation()
        {
            var copy = new AcSmFileReference();
            copy.SetFileName(NewSheetLocation.GetFileName());
            return copy;
        }

        public void SetNewSheetLocation(IAcSmFileReference location)
        {
            Database.CheckLocked();
            NewSheetLocation = location;
        }

        public void SetPromptForDwt(bool askForTemplate)
        {
            Database.CheckLocked();
            PromptForDwt = askForTemplate;
        }
    }
}
