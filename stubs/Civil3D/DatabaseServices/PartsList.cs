// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartsList (see stubs/Civil3D): a named parts list; its families are
// the PartFamily objects that name it. In the drawing file: <PartsList name="Full Catalog" />
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class PartsList : Entity
    {

        public ObjectIdCollection GetPartFamilyIdsByDomain(DomainType domain)
        {
            var ids = new ObjectIdCollection();
            foreach (PartFamily family in Refs.ModelSpace<PartFamily>(Database).Where(f => f.PartsList == Handle.ToString() && f.Domain == domain))
                ids.Add(family.ObjectId);
            return ids;
        }

        /// <summary>Takes the family (and its sizes) out of the drawing.</summary>
        public void RemovePartFamily(ObjectId partFamilyId)
        {
            var family = (PartFamily)partFamilyId.GetObject(OpenMode.ForWrite);
            foreach (PartSize size in Refs.ModelSpace<PartSize>(Database).Where(s => s.Family == family.Handle.ToString()).ToList())
                size.ObjectId.GetObject(OpenMode.ForWrite).Erase();
            family.Erase();
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
        }
    }
}
