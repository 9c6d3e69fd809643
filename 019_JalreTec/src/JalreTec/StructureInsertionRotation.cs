/*
 * When the rule is applied, asks the user for a reference object and a side point. It then rotates
 * the current structure along that object's tangent at the point closest to it. If the structure
 * already lies on the object within tolerance, it also moves the structure sideways by an offset
 * onto the picked side, at a surface's elevation. The offset comes from the InOff part field in
 * drawing units, or else from half the structure's width. A static id list makes the next call for
 * an already handled structure return at once, and a static surface is reused across calls.
 */
using System;
using System.Collections.Generic;
using PipeNetworkRule;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Exception = System.Exception;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Interop;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Core;
using Civil3D = Autodesk.Civil.ApplicationServices.CivilApplication;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.AECC.Interop.Land;
using AECLAND = Autodesk.AECC.Interop.Land;

namespace JalreTec
{
    public class StructureInsertionRotation : RuleTemplate
    {
        // Left in case network rule is in a package with other network rules.
        protected override void ApplyRuleImplement(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            // Set on a rotation failure or an exception, to roll the transaction back instead of
            // committing it.
            bool abort = false;

            var civilDocument = Civil3D.ActiveDocument;
            if (civilDocument == null) return;
            if (networkState == null) return;

            // Remove both tests and clears the mark, so calls for one structure alternate:
            // handled, skipped, handled.
            if (networkState.CurrentStructureId.IsNull || ProcessedStructureIds.Remove(networkState.CurrentStructureId))
                return;

            Tolerance offsetTolerance = GetOffsetTolerance(networkState);

            InstanciateEventViewer();
            Editor ed = AcAp.Application.DocumentManager.MdiActiveDocument.Editor;

            // If any settings level is missing, the units kept from earlier (Feet by default) are
            // used and the user is told which.
            if (civilDocument.Settings == null || civilDocument.Settings.DrawingSettings == null || civilDocument.Settings.DrawingSettings.UnitZoneSettings == null)
                ed.WriteMessage("\nCalculation will be done with drawing unit of '{0}'", _drawingUnits);
            else
                _drawingUnits = civilDocument.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits;

            using (Transaction trans = AcAp.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                // Opened for write, because the rotation and the location are set on this object
                // inside the transaction.
                var structure = trans.GetObject(networkState.CurrentStructureId, OpenMode.ForWrite) as Structure;
                if (structure == null) return;

                // Captured before any change; it is the point projected onto the picked curve.
                var insertionPoint = (structure).Location;
                // Recorded before the prompts, so the next call for this id returns at once, even
                // if the user cancels below.
                ProcessedStructureIds.Add(networkState.CurrentStructureId);

                // AutoCAD requires SetRejectMessage before AddAllowedClass. Passing false to
                // AddAllowedClass also accepts classes derived from each listed type.
                var entityPromptOption = new PromptEntityOptions("\nSelect an Alignment/FeatureLine/Line/Polyline from which to rotate and offset the structure");
                entityPromptOption.SetRejectMessage("\nObject must be an Alignment/Arc/CorridorFeatureLine/FeatureLine/Line/Polyline3d/Polyline2d/Polyline.");
                entityPromptOption.AddAllowedClass(typeof(Alignment), false);
                entityPromptOption.AddAllowedClass(typeof(Arc), false);
                entityPromptOption.AddAllowedClass(typeof(Corridor), false);
                entityPromptOption.AddAllowedClass(typeof(FeatureLine), false);
                entityPromptOption.AddAllowedClass(typeof(Line), false);
                entityPromptOption.AddAllowedClass(typeof(Polyline3d), false);
                entityPromptOption.AddAllowedClass(typeof(Polyline2d), false);
                entityPromptOption.AddAllowedClass(typeof(Polyline), false);

                PromptEntityResult resulting = ed.GetEntity(entityPromptOption);
                // Returning inside the using block disposes the transaction uncommitted, so
                // nothing is changed.
                if (resulting.Status != PromptStatus.OK) return;

                var objectId = resulting.ObjectId;
                if (objectId.IsNull) return;

                var pointPromptOption = new PromptPointOptions("\nSelect the side of the line to place the structure") { AllowNone = false };
                var pointPromptResult = ed.GetPoint(pointPromptOption);

                if (pointPromptResult.Status != PromptStatus.OK)
                    return;

                // Only X and Y are kept, because the side test works in the plane.
                var sidePoint = new Point2d(pointPromptResult.Value.X, pointPromptResult.Value.Y);

                DBObject dbObject = trans.GetObject(objectId, OpenMode.ForRead);
                if (dbObject != null)
                {
                    var offset = CalculateStructureOffset(structure);

                    // A surface is required before any geometry work, even though it is only read
                    // when the structure is moved.
                    if (!ChooseSurface(trans, structure, ed, civilDocument))
                    {
                        if(_aeccDatabase != null)
                        {
                             // Errors go to the land database's event list, with this type's full
                             // name as the source, when that COM object was reached.
                             _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeError, this.GetType().FullName, "No surface for the elevation calculation defined!");
                             return;
                        }
                        else
                        {
                            ed.WriteMessage("\nNo surface for the elevation calculation defined!"); 
                            return;
                        }
                    }

                    try
                    {
                        // A selection that is not a Curve leaves abort false, so the transaction
                        // is committed with nothing changed.
                        if (dbObject is Curve)
                        {
                            var curve = (Curve)dbObject;
                            if (!RotateAndOffsetStructure(structure, insertionPoint, curve, offsetTolerance, offset, sidePoint))
                            {
                                ed.WriteMessage("\nUnable to rotate and/or offset the position of the structure!\n\nPlease check you tolerance settings!");
                                abort = true;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        if (_aeccDatabase != null)
                        {
                            _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeError, this.GetType().FullName, "Failed to calculate object offset and rotation: " + ex.Message);
                        }
                        else
                        {
                            ed.WriteMessage("\nFailed to calculate object offset and rotation: " + ex.Message);
                        }
                        // Both failure paths end here, so the rotation already set on the
                        // structure is discarded by Abort.
                        abort = true;
                    }

                    if (!abort)
                        trans.Commit();
                    else
                        trans.Abort();
                }
            }
        }

        /// <summary>
        /// An InOff part field, when present, non-zero and parsed, gives the offset, converted from
        /// the field's units to drawing units. Otherwise a Box or Cylinder structure uses half its
        /// DiameterOrWidth, and any other shape gives 0.
        /// </summary>
        private double CalculateStructureOffset(Structure structure)
        {
            var offset = 0.0;
            var hasDataField = false;

            PartDataRecord record = structure.PartData;
            try
            {
                // GetDataFieldBy throws if the field is absent; the empty catch then routes to the
                // width fallback.
                var dataField = record.GetDataFieldBy("InOff");
                // A failed parse leaves offset at 0, which also counts as no field.
                Double.TryParse(dataField.Value.ToString(), out offset);

                if (offset != 0)
                {
                    UnitsValue currentUnit;
                    UnitsValue drawingUnit;
                    // _drawingUnits.ToString() yields the enum member name, such as Feet, which
                    // matches "feet" because the map ignores case. If either unit is unmapped, the
                    // factor from an earlier call on this instance is reused. Example: InOff 6 in
                    // inches with Feet drawing units gives 6 × 1/12 = 0.5.
                    if (UnitMapping.TryGetValue(dataField.Units, out currentUnit) && UnitMapping.TryGetValue(_drawingUnits.ToString(), out drawingUnit))
                    {
                        _conversionFactor = UnitsConverter.GetConversionFactor(currentUnit, drawingUnit);
                    }
                    hasDataField = true;
                }
            }
            catch (Exception)
            {

            }

            // apply structue offset from style properties
            if (!hasDataField)
            {
                // A width that is infinite, NaN or zero leaves the offset at 0, which places the
                // structure on the curve itself.
                if (structure.BoundingShape == BoundingShapeType.Box)
                {
                    if (!(double.IsInfinity(structure.DiameterOrWidth) || double.IsNaN(structure.DiameterOrWidth) || structure.DiameterOrWidth == 0d))
                    {
                        offset = structure.DiameterOrWidth / 2;
                    }
                }
                else if (structure.BoundingShape == BoundingShapeType.Cylinder)
                {
                    if (!(double.IsInfinity(structure.DiameterOrWidth) || double.IsNaN(structure.DiameterOrWidth) || structure.DiameterOrWidth == 0d))
                    {
                        offset = structure.DiameterOrWidth / 2;
                    }
                }
            }

            // apply unit conversion to the InOff value; the width is in drawing units already
            if (hasDataField)
                offset *= _conversionFactor;
            // Example: half of a width of 4 gives an offset of 2.
            return offset;
        }

        /// <summary>
        /// Reads the tolerance from a rule parameter whose name comes from a resource string. A
        /// missing, zero, NaN or infinite value falls back to DefaultMinTolerance; a negative value
        /// passes through. The same value is used for both point and vector tolerance.
        /// </summary>
        private static Tolerance GetOffsetTolerance(Autodesk.Civil.Runtime.PipeNetworkState networkState)
        {
            var offsetValue = 0.0d;
            var resourceID = "104";
            var paramName = networkState.RuleResourceString(resourceID);
            if (Utilities.DoubleMapContainsKey(networkState.ParamsDouble, paramName))
                offsetValue = networkState.ParamsDouble[paramName].Value;
            if (offsetValue == 0 || double.IsNaN(offsetValue) || double.IsInfinity(offsetValue))
                offsetValue = DefaultMinTolerance;

            return new Tolerance(offsetValue, offsetValue);
        }

        /// <summary>
        /// Connects once per instance to the land COM application through the running AutoCAD
        /// object. Any failure is swallowed and leaves _aeccDatabase null, which sends messages to
        /// the command line instead.
        /// </summary>
        private void InstanciateEventViewer()
        {
            // Instanciate the AEC object
            try
            {
                if (_aeccDatabase == null)
                {
                    AcadApplication acadApplication = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication as AcadApplication;
                    if (acadApplication != null)
                    {
                        // Requests the land application COM object by its ProgID; a null result or
                        // a throw ends the attempt.
                        AeccApplication aeccApp = acadApplication.GetInterfaceObject("AeccXUiLand.AeccApplication.11.0") as AeccApplication;
                        if (aeccApp != null)
                        {
                            _aeccDatabase = aeccApp.ActiveDocument.Database as AECLAND.AeccDatabase;
                        }
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// The static _surface is shared across calls and opened again in each transaction; it is
        /// reset when its wrapper throws or it lies in another drawing, and a reference surface on
        /// the structure always takes priority over the cached one.
        /// </summary>
        private static bool ChooseSurface(Transaction transaction, Structure structure, Editor editor, CivilDocument civilDocument)
        {
            if (_surface != null)
            {
                try
                {
                    // Reading a property only probes whether the cached wrapper can still be used;
                    // a throw drops to the reset below.
                    var temporary = _surface.IsModified;
                    // opened by an earlier transaction, perhaps in another drawing: open it in this one, or choose again
                    _surface = _surface.Database == structure.Database ? transaction.GetObject(_surface.ObjectId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Surface : null;
                }
                catch (Exception)
                {
                    _surface = null;
                }
            }

            // The structure's own reference surface replaces the cache and stays cached for later
            // structures that have none.
            if (!structure.RefSurfaceId.IsNull)
            {
                _surface = transaction.GetObject(structure.RefSurfaceId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Surface;
            }

            if (_surface == null)
            {
                // Reached only when neither the cache nor the structure gave a surface, so the
                // user is prompted with every surface in the drawing.
                _surface = GetSurface(civilDocument.GetSurfaceIds(), transaction, editor);
            }

            if (_surface == null) return false;

            return true;
        }

        /// <summary>
        /// This method rotates and offsets the structure
        /// </summary>
        /// <param name="structure">the structure</param>
        /// <param name="insertionPoint">the default insertion point of the structure</param>
        /// <param name="curve">the curve</param>
        /// <param name="offsetTolerance">the tolerance taken</param>
        /// <param name="offset">the calculated offset</param>
        /// <param name="sidePoint">the point on which side</param>
        /// <returns>returns true if method was excecuted with success, else false</returns>
        private static bool RotateAndOffsetStructure(Structure structure, Point3d insertionPoint, Curve curve, Tolerance offsetTolerance, double offset, Point2d sidePoint)
        {
            try
            {
                // Get the segment at the closest point
                var closestPoint = curve.GetClosestPointTo(insertionPoint, false);
                // The first derivative at the closest point gives the tangent direction. The
                // helper line runs from that point, flattened to Z 0, along the tangent for the
                // derivative's length.
                var firstDerivative = curve.GetFirstDerivative(closestPoint);
                var line = new Line(new Point3d(closestPoint.X, closestPoint.Y, 0), new Point3d(closestPoint.X + firstDerivative.X, closestPoint.Y + firstDerivative.Y, 0));

                var currentUcs = AcAp.Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem;
                var coordinateSystem = currentUcs.CoordinateSystem3d;
                
                
                // determine on which side of the line the side point is
                var d = (line.EndPoint.X - line.StartPoint.X) *
                        (sidePoint.Y - line.StartPoint.Y) -
                        (line.EndPoint.Y - line.StartPoint.Y) *
                        (sidePoint.X - line.StartPoint.X);

                // Sign of the 2D cross product of the tangent and the vector to the side point:
                // zero or positive means left of or on the tangent. The structure then takes the
                // tangent angle and the line is turned +90°. Otherwise it takes the angle plus π
                // and the line is turned -90°.
                if (d >= 0)
                {
                    structure.Rotation = line.Angle;
                    line.TransformBy(Matrix3d.Rotation(Math.PI / 2, coordinateSystem.Zaxis, closestPoint));
                }
                else
                {
                    structure.Rotation = line.Angle + Math.PI;
                    line.TransformBy(Matrix3d.Rotation(-Math.PI / 2, coordinateSystem.Zaxis, closestPoint));
                }

                // The move happens only when the original position lies within the point tolerance
                // of the curve in XY. Example: with tolerance 0.5, a structure 0.3 away is moved
                // and one 2.0 away is only rotated.
                if (closestPoint.DistanceTo(new Point3d(insertionPoint.X, insertionPoint.Y, closestPoint.Z)) <= offsetTolerance.EqualPoint)
                {
                    // Scaling about the closest point turns the perpendicular line into one of
                    // length offset. Example: a derivative of (3,4) has length 5, and an offset of
                    // 2 gives a factor of 0.4. An offset of 0 puts the structure on the curve.
                    var factor = offset / line.Length;
                    line.TransformBy(Matrix3d.Scaling(factor, closestPoint));
                    // The elevation comes from the cached surface at the new XY; any exception,
                    // including one from this lookup, makes the method return false.
                    var z = _surface.FindElevationAtXY(line.EndPoint.X, line.EndPoint.Y);
                    structure.Location = new Point3d(line.EndPoint.X, line.EndPoint.Y, z);
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds a short 2D segment from the closest point, projected along Z, to a point 0.0001
        /// further along the curve. Near the end it steps backwards instead. Example: on a curve 10
        /// long with the closest point at 9.99995, the second point is at 9.99985.
        /// </summary>
        private static LineSegment2d GetLineSegmentAtClosestPoint(Point3d insertionPoint, Curve curve)
        {
            Point3d startPoint, endPoint;
            var distanceEpsilon = 0.0001;
            startPoint = curve.GetClosestPointTo(insertionPoint, Vector3d.ZAxis, false);
            var distance = curve.GetDistAtPoint(startPoint);
            if (distance + distanceEpsilon > curve.GetDistAtPoint(curve.EndPoint))
                endPoint = curve.GetPointAtDist(distance - distanceEpsilon);

            else
                endPoint = curve.GetPointAtDist(distance + distanceEpsilon);

            return new LineSegment2d(new Point2d(startPoint.X, startPoint.Y), new Point2d(endPoint.X, endPoint.Y));
        }

        /// <summary>
        /// This method opens a dialog with a list of all Surfaces, the user will pick one and this method will return the Surface
        /// </summary>
        /// <param name="surfaceIdCollection">list with all surfaces</param>
        /// <param name="transaction">transaction</param>
        /// <param name="editor">active document editor</param>
        /// <returns>the chosen surface object</returns>
        private static Autodesk.Civil.DatabaseServices.Surface GetSurface(ObjectIdCollection surfaceIdCollection, Transaction transaction, Editor editor)
        {
            return GetChoosenObject(surfaceIdCollection, transaction, editor, "Surface") as Autodesk.Civil.DatabaseServices.Surface;
        }

        /// <summary>
        /// This method opens a dialog with a list of all objects of the given type and returns the one the user chosed
        /// </summary>
        /// <param name="surfaceIdCollection">list with objects</param>
        /// <param name="transaction">transaction</param>
        /// <param name="editor">active document editor</param>
        /// <param name="objectType">type of the objects in the list</param>
        /// <returns>the chosen object</returns>
        private static DBObject GetChoosenObject(ObjectIdCollection surfaceIdCollection, Transaction transaction, Editor editor, string objectType)
        {
            DBObject surface;
            var message = "\nPlease choose a " + objectType + ": ";

            // Keyed by the id's index in the collection, so the number the user types maps
            // straight back to its object.
            var dbObjects = new Dictionary<int, DBObject>(surfaceIdCollection.Count);


            foreach (ObjectId objectId in surfaceIdCollection)
            {
                surface = transaction.GetObject(objectId, OpenMode.ForRead);
                // A null object is left out of the prompt and the dictionary, so typing its index
                // returns null below.
                if (surface == null)
                    continue;

                // Each object must open as a Civil entity to be named; the prompt reads like "[0]
                // -> A/ [1] -> B".
                message += "[" + surfaceIdCollection.IndexOf(objectId) + "] -> " + ((Autodesk.Civil.DatabaseServices.Entity)surface).Name;

                if (surfaceIdCollection.IndexOf(objectId) < surfaceIdCollection.Count - 1)
                {
                    message += "/ ";
                }
                dbObjects.Add(surfaceIdCollection.IndexOf(objectId), surface);
            }

            var pointPromptOption = new PromptIntegerOptions(message) { AllowNone = false, AllowNegative = false };
            var resulting = editor.GetInteger(pointPromptOption);
            // With an empty collection the upper bound is -1, so every non-negative entry is
            // rejected and null is returned.
            if (resulting.Status != PromptStatus.OK || resulting.Value > surfaceIdCollection.Count - 1) return null;


            if (!dbObjects.TryGetValue(resulting.Value, out surface))
                return null;

            return surface;
        }

        /// <summary>
        /// Static, so the skip marks are shared by every instance and drawing; an id is present
        /// only between a handled call and the next one.
        /// </summary>
        private static readonly IList<ObjectId> ProcessedStructureIds = new List<ObjectId>();
        /// <summary>
        /// The default until the drawing settings have been read; it then keeps the last units
        /// read.
        /// </summary>
        private Autodesk.Civil.Settings.DrawingUnitType _drawingUnits = Autodesk.Civil.Settings.DrawingUnitType.Feet;
        /// <summary>
        /// An instance field, so a factor found for one structure carries over to the next when the
        /// units are unmapped.
        /// </summary>
        private double _conversionFactor = 1.0;
        private const double DefaultMinTolerance = 0.5;

        /// <summary>
        /// Matching ignores case; any unit missing from this map leaves the conversion factor
        /// unchanged.
        /// </summary>
        private static readonly Dictionary<string, UnitsValue> UnitMapping = new Dictionary<String, UnitsValue>(StringComparer.CurrentCultureIgnoreCase)
                                                                                 {{"feet", UnitsValue.Feet},
                                                                                  {"foot", UnitsValue.Feet},
                                                                                  {"inch", UnitsValue.Inches},
                                                                                  {"in", UnitsValue.Inches},
                                                                                  {"inches", UnitsValue.Inches},
                                                                                  {"meter", UnitsValue.Meters},
                                                                                  {"meters", UnitsValue.Meters},
                                                                                  {"mile", UnitsValue.Miles},
                                                                                  {"yard", UnitsValue.Yards}
                                                                                 };

        /// <summary>
        /// Shared across instances and drawings; ChooseSurface checks it against the structure's
        /// database and reopens it in each transaction.
        /// </summary>
        private static Autodesk.Civil.DatabaseServices.Surface _surface = null;
        /// <summary>
        /// Stays null if the COM connection failed, which sends reports to the editor instead.
        /// </summary>
        private Autodesk.AECC.Interop.Land.AeccDatabase _aeccDatabase = null;
    }
}
