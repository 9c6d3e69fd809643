// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Profile (see stubs/Civil3D): a profile along an alignment, straight
// grades between its points of vertical intersection. In the drawing file:
//   <Profile name="FG" alignment="1A" pvis="0,100 200,104 400,101" />   (alignment: handle; pvis: station,elevation)
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class Profile : Entity
    {
        private string alignment;
        private List<Point2d> pvis = new List<Point2d>();

        public ObjectId AlignmentId => Refs.Find(Database, alignment);

        public double ElevationAt(double station)
        {
            for (int i = 1; i < pvis.Count; i++)
                if (station >= pvis[i - 1].X - 1e-9 && station <= pvis[i].X + 1e-9)
                    return pvis[i - 1].Y + (station - pvis[i - 1].X) * (pvis[i].Y - pvis[i - 1].Y) / (pvis[i].X - pvis[i - 1].X);
            throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "station " + station + " is beyond profile " + Name);
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("alignment", alignment);
            filer.Write("pvis", string.Join(" ", pvis.Select(p => DrawingFiler.Format(p.X) + "," + DrawingFiler.Format(p.Y))));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            alignment = filer.ReadString("alignment");
            pvis = filer.ReadString("pvis", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries)
                .Select(DrawingFiler.ParsePoint).Select(p => new Point2d(p.X, p.Y)).ToList();
        }
    }
}
