/*
 * Lets the user pick a point on a curve while a point-monitor handler tracks the cursor.
 * GetPointOnCurve stores the curve, hooks a handler that draws a red line and marker from the
 * cursor to the nearest curve point, plus the station for an alignment, and returns the nearest
 * point to the picked location. GetOffset reuses the curve stored by GetPointOnCurve, so it must
 * come after it. It turns object snaps off during its prompt and hooks a handler that only updates
 * PointOnCurve. Both methods unhook their handler in finally and return the curve's start point
 * unless the prompt succeeds.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using System;

namespace PavementMarkingToolsCore
{
    public class PointMonitorEventHandlers
    {
        /// <summary>
        /// Curve shared by both prompts and both monitor handlers; set by GetPointOnCurve.
        /// </summary>
        public Autodesk.AutoCAD.DatabaseServices.Curve CurveEntity { get; set; }
        /// <summary>
        /// Nearest point on the curve, rewritten by the monitor handlers on cursor moves and by
        /// each prompt.
        /// </summary>
        public Point3d PointOnCurve { get; set; }
        public Point3d LastCursorPoint { get; set; }
        public Autodesk.AutoCAD.Geometry.Point3d GetPointOnCurve(Curve CurveEntity)
        {
            Autodesk.AutoCAD.Geometry.Point3d layoutPnt = CurveEntity.StartPoint;
            // The handler is hooked before the prompt so the marker follows the cursor while
            // GetPoint waits.
            Active.Editor.PointMonitor += new Autodesk.AutoCAD.EditorInput.PointMonitorEventHandler(SelectPointOnCurve_PointMonitor);
            try
            {
                //Start the transactions
                if (CurveEntity != null)
                {
                    this.CurveEntity = CurveEntity;
                    using (Transaction t = Active.Document.TransactionManager.StartTransaction())
                    {
                        PromptPointResult PPR = Active.Editor.GetPoint("\n Select a point: ");
                        Active.Editor.WriteMessage("\n");
                        // PointOnCurve is set even when the prompt fails, but the returned point
                        // only changes when the status is OK.
                        PointOnCurve = CurveEntity.GetClosestPointTo(PPR.Value, false);
                        if (PPR.Status == PromptStatus.OK)
                            layoutPnt = PointOnCurve;
                        t.TransactionManager.QueueForGraphicsFlush();
                        t.Commit();
                    }
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
            finally
            {
                // Removing a new delegate for the same method and instance unhooks the handler
                // added above, because delegates compare by target and method.
                Active.Editor.PointMonitor -= new Autodesk.AutoCAD.EditorInput.PointMonitorEventHandler(SelectPointOnCurve_PointMonitor);
            }

            return layoutPnt;
        }
        public Autodesk.AutoCAD.Geometry.Point3d GetOffset()
        {
            Autodesk.AutoCAD.Geometry.Point3d layoutPnt = CurveEntity.StartPoint;
            // The current object snap mode is saved so finally can restore it after snaps are
            // turned off for the prompt.
            object osmode = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE");
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", 0);
            Active.Editor.PointMonitor += new Autodesk.AutoCAD.EditorInput.PointMonitorEventHandler(SelectOffset_PointMonitor);
            try
            {
                PromptPointResult PPR = Active.Editor.GetPoint("\n Select a point: ");
                Active.Editor.WriteMessage("\n");
                if (PPR.Status == PromptStatus.OK)
                    layoutPnt = PointOnCurve = CurveEntity.GetClosestPointTo(PPR.Value.TransformBy(Active.Editor.CurrentUserCoordinateSystem), false);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
            finally
            {
                Active.Editor.PointMonitor -= new Autodesk.AutoCAD.EditorInput.PointMonitorEventHandler(SelectOffset_PointMonitor);
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", osmode);
            }

            return layoutPnt;
        }

        /// <summary>
        /// Draws transient feedback on each cursor move; the temporary entities are drawn into the
        /// viewport and disposed, never added to the drawing.
        /// </summary>
        private void SelectPointOnCurve_PointMonitor(object sender, PointMonitorEventArgs e)
        {
            //Start the transactions
            using (Transaction t = Active.Document.TransactionManager.StartTransaction())
            {
                //Check if it's an alignment
                Alignment alignment = null;
                bool isAlignment = false;
                Autodesk.AutoCAD.Geometry.Point3d Point = new Point3d();
                // Matches on the runtime type name, so a Civil 3D alignment turns on the station
                // label.
                if (CurveEntity.GetType().ToString().ToLower().Contains(".alignment"))
                {
                    alignment = (Alignment)CurveEntity;
                    isAlignment = true;
                }
                //Get the point and the closest point on the polyline for this point
                try
                {
                    // A failure here is swallowed, leaving Point at the origin and PointOnCurve at
                    // its last value.
                    Point = e.Context.ComputedPoint;
                    PointOnCurve = CurveEntity.GetClosestPointTo(Point, false);
                }
                catch
                {
                }

                //let's calculate the size of a pixel to set the size of the marker
                Autodesk.AutoCAD.Geometry.Point2d pixels = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(e.Context.RawPoint);
                // Pixels per drawing unit turn into the drawing length of 10 pixels, so the marker
                // keeps its screen size at any zoom: at 20 pixels per unit it is 0.5 units.
                double pixelX = 10 / pixels.X;
                double pixelY = 10 / pixels.Y;

                try
                {
                    if (isAlignment)
                    {
                        double sta = 0.0, off = 0.0;
                        alignment.StationOffset(Point.X, Point.Y, ref sta, ref off);
                        // The "+" in the format is a literal, so station 1234.5 shows as
                        // "12+34.5".
                        string st = sta.ToString("00+##.##");
                        DBText textObj = new DBText();
                        textObj.SetDatabaseDefaults();
                        textObj.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.White);
                        // The label sits one marker size up and right of the cursor; its height is
                        // that marker size plus one drawing unit.
                        textObj.Position = Point + new Vector3d(pixelX, pixelY, 0);
                        textObj.TextString = st;
                        textObj.Height = pixelY + 1;
                        e.Context.DrawContext.Geometry.Draw(textObj);
                        textObj.Dispose();
                    }

                    // A red line joins the cursor to the nearest curve point, and a red circle
                    // with a radius of one marker size marks that point.
                    Line LineObj = new Line(Point, PointOnCurve);
                    LineObj.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.Red);
                    e.Context.DrawContext.Geometry.Draw(LineObj);
                    LineObj.Dispose();

                    //Create the circle to be the marker
                    Circle CircleObj = new Circle(PointOnCurve, Autodesk.AutoCAD.Geometry.Vector3d.ZAxis, pixelX);
                    CircleObj.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.Red);
                    e.Context.DrawContext.Geometry.Draw(CircleObj);
                    CircleObj.Dispose();
                }
                catch (System.Exception ex)
                {
                    LoggerUtility.LogEx(ex);
                }

            }
        }
        /// <summary>
        /// Records the nearest curve point without drawing anything.
        /// </summary>
        private void SelectOffset_PointMonitor(object sender, PointMonitorEventArgs e)
        {
            // Moves under 0.001 drawing units are ignored, so repeat events at one spot skip the
            // curve lookup.
            if (LastCursorPoint.DistanceTo(e.Context.RawPoint) < .001)
                return;
            LastCursorPoint = e.Context.RawPoint;
            if (CurveEntity == null)
                return;
            //Get the point and the closest point on the polyline for this point
            Autodesk.AutoCAD.Geometry.Point3d Point = e.Context.RawPoint;
            PointOnCurve = CurveEntity.GetClosestPointTo(Point, false);

        }
    }
}
