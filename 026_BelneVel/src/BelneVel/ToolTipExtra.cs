using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace BelneVel
{
    /// <summary>
    /// Follows the cursor and keeps the assembly of the sign under it, which the palette names.
    /// </summary>
    public class ToolTipExtra
    {
        public ToolTipExtra()
        {
            Active.Editor.PointMonitor += PointMonitor;
        }

        /// <summary>
        /// The assembly of the panel or post under the cursor, empty when there is none.
        /// </summary>
        internal static string HoveredAssembly { get; private set; } = string.Empty;

        private void PointMonitor(object sender, PointMonitorEventArgs e)
        {
            try
            {
                HoveredAssembly = string.Empty;
                using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var space = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Active.Database), OpenMode.ForRead);
                    foreach (ObjectId id in space)
                    {
                        if (id.IsErased || !(trans.GetObject(id, OpenMode.ForRead) is BlockReference br) || !br.Bounds.HasValue)
                            continue;
                        Extents3d ext = br.GeometricExtents;
                        var p = e.Context.ComputedPoint;
                        if (p.X >= ext.MinPoint.X && p.X <= ext.MaxPoint.X && p.Y >= ext.MinPoint.Y && p.Y <= ext.MaxPoint.Y
                            && PeltelinSigns.GetAssemblyName(id, out string name))
                        {
                            HoveredAssembly = name;
                            break;
                        }
                    }
                    trans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolTipExtra - PointMonitor: " + ex.Message);
            }
        }
    }
}
