using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Globalization;
using alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PlaceBlockGroupCore.Drawing
{
    public static class CurveUtility
    {
        /// <summary>
        /// This will return a string in the form of Station 00+12.34
        /// </summary>
        /// <param name="selectedPoint"></param>
        /// <param name="selAlignment"></param>
        /// <returns></returns>
        public static string FormatPointString(Point3d selectedPoint,
            alignment selAlignment)
        {
            // Station is the distance along the alignment plus its starting station; for example,
            // 1234.5 gives 12+34.5.
            if (selAlignment is not null)
                return $"{selAlignment.GetDistAtPoint(selectedPoint) + selAlignment.StartingStation:00+##.##}";

            // With no alignment, the X, Y and Z values are shown rounded to at most two decimals.
            return $"({selectedPoint.X.ToString("0.##")}, {selectedPoint.Y.ToString("0.##")}, {selectedPoint.Z.ToString("0.##")})";
        }

        /// <summary>
        /// This will return a ordered list (X, Y, Z) in the form of (x.xx, yy.yy, zz.zz)
        /// </summary>
        /// <param name="curveEntityPoint"></param>
        /// <returns></returns>
        public static string FormatCurvePoint(Point3d curveEntityPoint)
        {
            return $"({curveEntityPoint.X.ToString("0.##")}, {curveEntityPoint.Y.ToString("0.##")}, {curveEntityPoint.Z.ToString("0.##")})";
        }

        /// <summary>
        /// Gets the point picked on a curve entity
        /// </summary>
        /// <param name="curveEntity"></param>
        /// <returns></returns>
        public static Point3d ReadPointFromCurve(Curve curveEntity)
        {
            // Delegates the interactive pick to the point monitor handler; the returned point lies
            // on the given curve.
            PointMonitorEventHandlers p = new();
            return p.GetPointOnCurve(curveEntity);
        }

        /// <summary>
        /// Lets the user select a curve entity in the drawing and highlights it.
        /// </summary>
        /// <param name="curve"></param>
        /// <param name="entMessage"></param>
        public static void PromptUserForCurve(ref Curve curve, ref string entMessage)
        {
            try
            {
                // The document is locked because this may run from the modeless palette, outside a
                // command context.
                Document doc = Active.Document;
                using (doc.LockDocument())
                {
                    using (Transaction tr = Active.Document.TransactionManager.StartTransaction())
                    {
                        string message = "Select an object";
                        Common.SelectedEntity selectedEntity = PromptForEntityEndingEventHandler.GetEntity(doc, tr, message);

                        if (selectedEntity == null)
                        {
                            Active.InfoMessage("No entity selected, or selected entity could not be processed.");
                            tr.Dispose();
                            return;
                        }

                        entMessage = selectedEntity.Message;
                        curve = selectedEntity.SelectedObject as Curve;

                        if (curve == null)
                        {
                            Active.InfoMessage("Selected entity could not be converted to curve.");
                            tr.Dispose();
                            return;
                        }

                        // The type name is checked as text, so alignments are rejected without
                        // referencing the Civil type here.
                        if (curve.GetType().ToString().ToLower().Contains(".alignment"))
                        {
                            Active.InfoMessage("Selected entity is an alignment, use the alignment controls to select an alignment.");
                            // The transaction is disposed without commit when the using block
                            // ends.
                            curve = null;
                            return;
                        }

                        // The highlight is done inside the transaction, which is then committed.
                        curve.Highlight();
                        tr.Commit();
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any failure is reported to the user and logged, not rethrown; the ref arguments
                // may already have been partly set.
                Active.InfoMessage("Could not select a reference entity.  - " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Get the Object ID from a database and hex string drawing object handle
        /// </summary>
        /// <param name="db"></param>
        /// <param name="handle"></param>
        /// <returns></returns>
        public static ObjectId GetObjectId(Autodesk.AutoCAD.DatabaseServices.Database db, string handle)
        {
            // The handle must be hex without a prefix; a bad string throws a FormatException from
            // long.Parse.
            Handle hd = new Handle(long.Parse(handle, NumberStyles.AllowHexSpecifier));
            ObjectId id = ObjectId.Null;
            // If the handle is not found in the database, ObjectId.Null is returned.
            db.TryGetObjectId(hd, out id);
            return id;
        }

        /// <summary>
        /// Given an object string ID string as seen in persistence, return a drawing entity as a curve
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public static Curve GetCurve(string id)
        {
            ObjectId curveId = GetObjectId(Active.Database, id);
            using (Transaction tr = Active.Document.TransactionManager.StartTransaction())
            {
                // The object is opened for read outside the transaction, which ends on return, so
                // it stays readable; the caller closes it (Dispose).
                Curve curve = (Curve)curveId.Open(OpenMode.ForRead);
                return curve;
            }
        }
    }
}
