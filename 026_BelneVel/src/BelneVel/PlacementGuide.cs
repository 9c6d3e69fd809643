using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace BelneVel
{
    /// <summary>
    /// Where a sign stands: its extents, and its station and offset on an alignment.
    /// </summary>
    public static class PlacementGuide
    {
        /// <summary>
        /// The placement the palette started and the next command is to finish, if any.
        /// </summary>
        internal static string PendingCommand { get; set; }

        /// <summary>
        /// Drops the pending placement, so a command sent next does not finish it.
        /// </summary>
        public static void ClearCommand()
        {
            PendingCommand = null;
        }

        public static bool HasBounds(ObjectId id)
        {
            using (Transaction trans = id.Database.TransactionManager.StartOpenCloseTransaction())
                return trans.GetObject(id, OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.Entity ent && ent.Bounds.HasValue;
        }

        public static Extents3d GetExtents(ObjectId id)
        {
            using (Transaction trans = id.Database.TransactionManager.StartOpenCloseTransaction())
                return ((Autodesk.AutoCAD.DatabaseServices.Entity)trans.GetObject(id, OpenMode.ForRead)).GeometricExtents;
        }

        /// <summary>
        /// The station (with the alignment's equations) and the offset of the point. False when
        /// the point is not beside the alignment.
        /// </summary>
        public static bool GetStationOffset(ref string station, ref string offset, ObjectId alignmentId, Point3d point)
        {
            try
            {
                using (Transaction trans = alignmentId.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var alignment = (Alignment)trans.GetObject(alignmentId, OpenMode.ForRead);
                    double rawStation = 0, rawOffset = 0;
                    alignment.StationOffset(point.X, point.Y, ref rawStation, ref rawOffset);
                    station = alignment.GetStationStringWithEquations(rawStation);
                    offset = rawOffset.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);
                    return true;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("PlacementGuide - GetStationOffset: " + ex.Message);
                return false;
            }
        }
    }
}
