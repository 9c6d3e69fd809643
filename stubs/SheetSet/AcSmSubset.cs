// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmSubset (see stubs/SheetSet): a named group of sheets and subsets.
using System;
using System.Collections.Generic;

namespace ACSMCOMPONENTS25Lib
{
    public class AcSmSubset : IAcSmComponent
    {
        internal AcSmDatabase Database;
        internal string Name = "";
        internal readonly List<IAcSmComponent> Components = new List<IAcSmComponent>();

        public AcSmDatabase GetDatabase() => Database;
        public virtual string GetTypeName() => "AcSmSubset";
        public string GetName() => Name;

        public IAcSmEnumComponent GetSheetEnumerator() => new Enumerator(Components);

        /// <summary>A new sheet for the layout, not yet in the subset (InsertComponent puts it there).</summary>
        public AcSmSheet ImportSheet(AcSmAcDbLayoutReference layoutReference)
        {
            Database.CheckLocked();
            return new AcSmSheet { Database = Database, Title = layoutReference.GetName(), LayoutName = layoutReference.GetName(), FileName = layoutReference.GetFileName() };
        }

        /// <summary>Puts the component before posComp, or first when posComp is null.</summary>
        public void InsertComponent(IAcSmComponent newComp, IAcSmComponent posComp)
        {
            Database.CheckLocked();
            int at = posComp == null ? 0 : Components.IndexOf(posComp);
            if (at < 0) throw new ArgumentException("The position component is not in this subset.");
            Components.Insert(at, newComp);
        }
    }
}
