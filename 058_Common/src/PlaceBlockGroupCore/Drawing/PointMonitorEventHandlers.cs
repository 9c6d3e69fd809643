using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using System.Drawing;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace PlaceBlockGroupCore.Drawing;

/// <summary>
/// Point monitor handlers for picking points and offsets along a curve.
/// </summary>
public class PointMonitorEventHandlers
{
    public Curve? CurveEntity { get; set; }
    public Point3d PointOnCurve { get; set; } 
    public Point3d LastCursorPoint { get; set; }

    // Get the point on the curve by finding the closest point to the selected point with a point monitor.
    public Point3d GetPointOnCurve(Curve CurveEntity)
    {
        // The start point is the fallback when the pick is cancelled. It is read before the null
        // check below, so a null curve throws here.
        Point3d val = CurveEntity.StartPoint;
        // The monitor is attached before the prompt so the preview draws during the pick; finally
        // always detaches it.
        Active.Editor.PointMonitor += SelectPointOnCurve_PointMonitor;
        try
        {
            if (CurveEntity != null)
            {
                this.CurveEntity = CurveEntity;
                using (Transaction transaction = Active.Document.TransactionManager.StartTransaction())
                {
                    PromptPointResult promptPointResult = Active.Editor.GetPoint("\n Select a point: ");
                    Active.Editor.WriteMessage("\n");
                    // The projection runs even when the prompt fails, but the result is used only
                    // when the status is OK.
                    PointOnCurve = CurveEntity.GetClosestPointTo(promptPointResult.Value, false);
                    if (promptPointResult.Status == PromptStatus.OK) val = PointOnCurve;
                    transaction.TransactionManager.QueueForGraphicsFlush();
                    transaction.Commit();
                }

            }

        }
        catch (System.Exception ex)
        {
            LoggerUtility.LogEx(ex);
        }
        finally
        {
            Active.Editor.PointMonitor -= SelectPointOnCurve_PointMonitor;
        }

        return val;
    }

    // Lets the user pick a point with object snaps off, tracking the closest point on the curve with a point monitor.
    // Returns that projected point, or the curve start point if the pick is cancelled.
    public Point3d GetOffset()
    {
        Point3d val = CurveEntity!.StartPoint;
        // Object snaps are switched off so the cursor point is raw; finally restores the saved
        // mode even on error.
        var sysObsnap = Application.GetSystemVariable("OSMODE");
        Application.SetSystemVariable("OSMODE", 0);
        Active.Editor.PointMonitor += SelectOffset_PointMonitor;
        try
        {
            PromptPointResult promptPointResult = Active.Editor.GetPoint("\n Select a point: ");
            Active.Editor.WriteMessage("\n");
            // PointOnCurve is recomputed from the prompt value (converted from UCS to WCS), so it is
            // the projection of the accepted point.
            if (promptPointResult.Status == PromptStatus.OK)
            {
                PointOnCurve = CurveEntity.GetClosestPointTo(promptPointResult.Value.TransformBy(Active.Editor.CurrentUserCoordinateSystem), false);
                val = PointOnCurve;
            }
        }
        catch (System.Exception ex)
        {
            LoggerUtility.LogEx(ex);
        }
        finally
        {
            Active.Editor.PointMonitor -= SelectOffset_PointMonitor;
            Application.SetSystemVariable("OSMODE", sysObsnap);
        }

        return val;
    }

    // Monitors the selected point.
    // Displays the station for alignments along with a line from cursor to the projected point on the curve.
    // Updates PointOnCurve
    private void SelectPointOnCurve_PointMonitor(object sender, PointMonitorEventArgs e)
    {
        Transaction transaction = Active.Document.TransactionManager.StartTransaction();
        using (transaction)
        {
            Alignment? civil3dAlignment = null;
            bool isAlignment = false;
            Point3d rawPoint = new Point3d(0.0, 0.0, 0.0);
            // The type is matched by name, so any type whose full name contains ".alignment" is
            // treated as an alignment.
            if (CurveEntity!.GetType().ToString().ToLower().Contains(".alignment"))
            {
                civil3dAlignment = (Alignment)CurveEntity;
                isAlignment = true;
            }
            // If projection throws, rawPoint stays at the origin and PointOnCurve keeps its
            // previous value, and drawing still goes on with those.
            try
            {
                rawPoint = e.Context.ComputedPoint;
                PointOnCurve = CurveEntity.GetClosestPointTo(rawPoint, false);
            }
            catch
            {
            }
            Point2d numPixelsInUnitSquare = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(e.Context.RawPoint);
            // Converts 10 screen pixels to drawing units so the label offset and marker size stay
            // constant on screen at any zoom.
            double xpix = 10.0 / numPixelsInUnitSquare.X;
            double ypix = 10.0 / numPixelsInUnitSquare.Y;
            try
            {
                if (isAlignment)
                {
                    double x = 0.0;
                    double y = 0.0;
                    civil3dAlignment!.StationOffset(rawPoint.X, rawPoint.Y, ref x, ref y);
                    // The station is formatted with a custom pattern, so its digits and "+" come
                    // from .NET format rules, not from a station convention.
                    string s = x.ToString("00+##.##");
                    DBText dbText = new DBText();
                    dbText.SetDatabaseDefaults();
                    dbText.Color = Autodesk.AutoCAD.Colors.Color.FromColor(Color.White);
                    dbText.Position = rawPoint + new Vector3d(xpix, ypix, 0.0);
                    dbText.TextString = s;
                    dbText.Height = ypix + 1.0;
                    e.Context.DrawContext.Geometry.Draw(dbText);
                    dbText.Dispose();
                }
                Line line = new Line(rawPoint, PointOnCurve);
                line.Color = Autodesk.AutoCAD.Colors.Color.FromColor(Color.Red);
                e.Context.DrawContext.Geometry.Draw(line);
                line.Dispose();
                Circle circle = new Circle(PointOnCurve, Vector3d.ZAxis, xpix);
                circle.Color = Autodesk.AutoCAD.Colors.Color.FromColor(Color.Red);
                e.Context.DrawContext.Geometry.Draw(circle);
                circle.Dispose();
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
    }

    // Monitors the selected offset.
    // Projects the cursor onto the curve when it has moved.
    // Updates PointOnCurve
    public void SelectOffset_PointMonitor(object sender, PointMonitorEventArgs e)
    {
        // Ignores cursor moves under 0.001 units so repeated events at the same spot do not redo
        // the projection.
        if (LastCursorPoint.DistanceTo(e.Context.RawPoint) < 0.001) return;
        LastCursorPoint = e.Context.RawPoint;
        if (CurveEntity == null) return;
        Point3d pick = e.Context.RawPoint;
        PointOnCurve = CurveEntity.GetClosestPointTo(pick, false);
    }
}
