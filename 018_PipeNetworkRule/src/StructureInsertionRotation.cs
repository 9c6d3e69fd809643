/*
 * Moves and turns a newly placed pipe network structure so it sits beside a baseline the user
 * picks. ApplyRuleImplement skips a structure it has just handled, then prompts for an alignment,
 * corridor, feature line or 3D polyline and for a side point. It takes the offset from the part's
 * InOff value, or else from half its length or diameter, and makes sure ChooseSurface has set a
 * surface. Alignments are worked out inline. Corridor feature lines and polylines are split into
 * 2D segments, and GetSegmentOfPickPoint sets rotation and location from the first segment that
 * holds the picked point. The static _surface and ExecutedStructureId are shared by every call,
 * and _surface must be set before any elevation is read. All edits happen in one transaction,
 * which is committed only when no calculation threw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using AecLandAeccDatabase = Autodesk.AECC.Interop.Land.AeccDatabase;
using Autodesk.AECC.Interop.Land;
using Autodesk.AECC.Interop.UiLand;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Land.DatabaseServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using C3DPipeNetworkRules;
using Autodesk.Civil.Runtime;
using Autodesk.Civil.Settings;
using Autodesk.Civil;
using Exception = System.Exception;

#region Namespace explanation
using AecEditor = Autodesk.AutoCAD.EditorInput;
#endregion

namespace PipeNetworkRule
{
  /// <summary>
  /// PipeNetworkRule sample 
  /// 
  /// Automatically sets the structure offset and rotation for the pick point 
  /// and location of the network structure
  /// </summary>
  public class StructureInsertionRotation : RuleTemplate
  {
    #region Constants

    /// <summary>
    /// Applications units to AutoCAD drawing units mapping
    /// </summary>
    private static readonly Dictionary<string, UnitsValue> UnitMapping = new Dictionary<string, UnitsValue>(StringComparer.CurrentCultureIgnoreCase)
      {
        {"feet", UnitsValue.Feet},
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
    /// default minimum tolerance values
    /// </summary>
    private const double DefaultMinTolerance = 0.5;

    #endregion

    #region Fields

    #region Fields of Application Drawing Units

    /// <summary>
    /// Stores the drawing units in which this drawing is defined
    /// </summary>
    private DrawingUnitType _drawingUnits = DrawingUnitType.Feet;
    /// <summary>
    /// Scales the InOff part value into drawing units. It is replaced only when both the InOff
    /// field units and the current drawing units are found in UnitMapping; otherwise it keeps its
    /// last value.
    /// </summary>
    private double _conversionFactor = 1.0;

    #endregion

    #region Flags

    /// <summary>
    /// surface to determine offset/rotation on
    /// </summary>
    static Surface _surface;

    /// <summary>
    /// Ids of structures this rule has just positioned, shared by all instances. ApplyRuleImplement
    /// adds an id and then removes it on the next call for that id, so that call returns at once
    /// and the call after it handles the structure again.
    /// </summary>
    private static readonly IList<ObjectId> ExecutedStructureId = new List<ObjectId>();

    #endregion

    /// <summary>
    /// database used for the event logging
    /// </summary>
    private AecLandAeccDatabase _aeccDatabase;

    #endregion

    /// <summary>
    /// No parameters are declared here, so the "Pick Tolerance" value read in ApplyRuleImplement
    /// comes only from whatever the network state holds, with 0.5 as the fallback.
    /// </summary>
    protected override void GetInputParametersImplement(PipeNetworkState networkState)
    {
    }

    protected override void GetOutputParametersImplement(PipeNetworkState networkState)
    {
    }

    protected override void ValidateRuleImplement(PipeNetworkState networkState)
    {
    }

    /// <summary>
    /// Places one structure. It guards against repeat calls, reads the tolerance, prompts for a
    /// baseline and a side point, and writes rotation and location inside one transaction. Any
    /// early return inside that transaction leaves it uncommitted, so the structure keeps the state
    /// it was placed with.
    /// </summary>
    protected override void ApplyRuleImplement(PipeNetworkState networkState)
    {
      // nothing to do without a network state
      if (null == networkState)
      {
        return;
      }

      // List.Remove returns true only when the id was recorded, so a structure handled by the
      // previous call is skipped once and then forgotten. A null id means no structure is being
      // placed.
      if (networkState.CurrentStructureId.IsNull || ExecutedStructureId.Remove(networkState.CurrentStructureId))
      {
        return;
      }

      // Prompts and fallback messages all go through the editor of the active document.
      Document thisDrawing = Application.DocumentManager.MdiActiveDocument;
      AecEditor.Editor ed = thisDrawing.Editor;

      double pickTolerance = 0.0;
      // The loop does not stop at a match, so if several parameters share this display name, the
      // last one wins. The name comparison is case-sensitive.
      foreach (ParamDouble param in networkState.ParamsDouble)
      {
        if (param.DisplayName.Equals("Pick Tolerance"))
        {
          pickTolerance = param.Value;
        }
      }

      // Zero, NaN and infinite values fall back to 0.5. Negative values pass through unchanged.
      if (pickTolerance == 0 || double.IsNaN(pickTolerance) || double.IsInfinity(pickTolerance))
      {
        pickTolerance = DefaultMinTolerance;
      }

      // The same value serves as both point and vector tolerance. The point part decides whether a
      // pick lies on a segment and how near to the alignment end counts as the end.
      Tolerance tolerance = new Tolerance(pickTolerance, pickTolerance);
      CivilDocument civilDocument = CivilApplication.ActiveDocument;

      bool throwException = false;

      #region Event Logging
      try
      {
        // The COM database is looked up once per rule instance and then reused. Any COM failure
        // leaves it null, and messages then go to the command line instead of the event log.
        if (null == _aeccDatabase)
        {
          var acadApplication = Application.AcadApplication as AcadApplication;
          if (acadApplication != null)
          {
            var iaeccApplication = acadApplication.GetInterfaceObject("AeccXUiLand.AeccApplication.8.0") as Autodesk.AECC.Interop.UiLand.AeccApplication;
            if (iaeccApplication != null)
            {
              _aeccDatabase = iaeccApplication.ActiveDocument.Database as AecLandAeccDatabase;
            }
          }
        }
      }
      catch
      {
        // fail silently
      }
      #endregion

      // This check runs after the event-log setup, so a missing Civil document still returns
      // before any prompt or transaction.
      if (civilDocument == null)
      {
        // can't calculate
        return;
      }
      // get the drawing units of the document
      UnitsValue autoCADUnit;
      // If the settings chain is incomplete, _drawingUnits keeps its last value, which starts as
      // Feet. Otherwise any change is stored, and the InOff conversion below looks it up in
      // UnitMapping by its ToString name.
      if (civilDocument.Settings == null || civilDocument.Settings.DrawingSettings == null || civilDocument.Settings.DrawingSettings.UnitZoneSettings == null)
      {
        // couldn't get settings, keep the current drawing unit
        ed.WriteMessage(string.Format("\nCalculation will be done with drawing unit of '{0}'", _drawingUnits));
      }
      else if (_drawingUnits != civilDocument.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits)
      {
        // the user changed the units, so get these units
        _drawingUnits = civilDocument.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits;

        // find the appropriate AutoCAD unit
        UnitMapping.TryGetValue(_drawingUnits.ToString(), out autoCADUnit);
      }

      // Every object below is opened through this transaction. The finally block disposes it,
      // which discards all changes unless Commit ran first.
      Autodesk.AutoCAD.DatabaseServices.Transaction ts =
             thisDrawing.Database.TransactionManager.StartTransaction();
      {
        try
        {
          // find the placed Structure to do the calculation
          Structure structure = ts.GetObject(networkState.CurrentStructureId, OpenMode.ForWrite) as Structure;
          // The current id may belong to something other than a Structure; the as-cast then yields
          // null and nothing is changed.
          if (structure == null)
          {
            return;
          }
          // The id is recorded before the prompts, so it stays recorded even when the user cancels
          // a prompt below.
          ExecutedStructureId.Add(networkState.CurrentStructureId);

          #region Choose the base line for the offset calculation
          AecEditor.PromptEntityOptions entityOptions = new AecEditor.PromptEntityOptions(
            "\nSelect an Alignment/CorridorFeatureLine/FeatureLine/Polyline3d");
          entityOptions.SetRejectMessage(
            "\nObject must be an Alignment/CorridorFeatureLine/FeatureLine/Polyline3d.");

          // Passing false also accepts classes derived from each listed type, not only exact
          // matches. A picked Corridor is resolved to its main-baseline feature lines further
          // down.
          entityOptions.AddAllowedClass(typeof(Alignment), false); // alignment
          entityOptions.AddAllowedClass(typeof(Corridor), false); // corridor Featurelines
          entityOptions.AddAllowedClass(typeof(Autodesk.Civil.Land.DatabaseServices.FeatureLine), false); // featureline
          entityOptions.AddAllowedClass(typeof(Polyline3d), false); // polyline

          AecEditor.PromptEntityResult perBaseLine = ed.GetEntity(entityOptions);
          // A cancel or any other non-OK status leaves the method, and the transaction is disposed
          // without commit.
          if (perBaseLine.Status != AecEditor.PromptStatus.OK)
          {
            return;
          }

          ObjectId baseLineId = perBaseLine.ObjectId;

          if (baseLineId.IsNull)
          {
            return;
          }

          // The pick point on the baseline is what gets matched against segments or turned into a
          // station below.
          var pickedPoint = perBaseLine.PickedPoint;

          #endregion

          #region Select structure's pick side point to calcuate offset
          // With AllowNone false, an empty Enter is not accepted, so the prompt ends only with a
          // point or a cancel.
          AecEditor.PromptPointOptions selectPoint = new AecEditor.PromptPointOptions("\nPlease select the side of the structure") { AllowNone = false };

          AecEditor.PromptPointResult perSidePoint = ed.GetPoint(selectPoint);
          if (perSidePoint.Status != AecEditor.PromptStatus.OK)
          {
            return;
          }
          Point3d tmpPoint = perSidePoint.Value;

          // Only X and Y of the side point are kept. They decide on which side of the baseline the
          // offset goes.
          Point2d pickedSidePoint = new Point2d(tmpPoint.X, perSidePoint.Value.Y);
          #endregion

          // get the corresponding object
          DBObject baseLine = ts.GetObject(baseLineId, OpenMode.ForRead);
          if (baseLine != null)
          {
            // process object on type
            double inOff = 0;
            bool gotIt = false;

            #region Get offset from part data of network part
            // InOff from the part data is the preferred offset. A missing field throws into the
            // empty catch, and a parsed value of zero leaves gotIt false, so the size fallback
            // below applies.
            PartDataRecord pdr = structure.PartData;
            try
            {
              PartDataField inOffField = pdr.GetDataFieldBy("InOff");
              // TryParse uses the current culture and sets inOff to 0 when the text does not
              // parse.
              double.TryParse((inOffField.Value).ToString(), out inOff);
              // got the inlet offset
              if (inOff != 0)
              {
                UnitsValue drawingUnit;
                // Both the field's unit name and the drawing unit name must be keys in
                // UnitMapping, which ignores case, for a new factor to be computed.
                if (UnitMapping.TryGetValue(inOffField.Units, out autoCADUnit) &&
                    UnitMapping.TryGetValue(_drawingUnits.ToString(), out drawingUnit))
                {
                  _conversionFactor = UnitsConverter.GetConversionFactor(autoCADUnit, drawingUnit);
                }

                gotIt = true;
              }
            }
            catch
            {
              // fail silently
            }
            #endregion

            // The fallback offset is half the footprint: a box part of length 4 gives 2, and a
            // cylinder of diameter 1.2 gives 0.6. Other shapes, and sizes that are zero, NaN or
            // infinite, leave the offset as it is.
            if (!gotIt)
            {
              // offset unknown, use diameter or length of part
              if (structure.BoundingShape == BoundingShapeType.Box)
              {
                // use the length as offset of a rect structure
                if (!double.IsInfinity(structure.Length) &&
                    !double.IsNaN(structure.Length) &&
                    structure.Length != 0)
                {
                  inOff = structure.Length / 2;
                }
              }
              else if (structure.BoundingShape == BoundingShapeType.Cylinder)
              {
                // use the diameter as offset of a circ structure
                if (!double.IsInfinity(structure.DiameterOrWidth) &&
                    !double.IsNaN(structure.DiameterOrWidth) &&
                    structure.DiameterOrWidth != 0)
                {
                  inOff = structure.DiameterOrWidth / 2;
                }
              }
            }

            // The factor is a field, so a value set by an earlier structure's InOff units stays in
            // effect. It is 1.0 until InOff units are first mapped. Only InOff is scaled by it: the
            // length or diameter fallback is in drawing units already. Example: InOff 2 with a
            // factor of 0.3048 gives an offset of 0.6096.
            if (gotIt)
            {
              inOff = inOff * _conversionFactor;
            }

            // choose a surface for the elevation calculation
            if (!ChooseSurface(ts, structure, ed, civilDocument))
            {
              // no surface found so exit method
              if (_aeccDatabase != null)
              {
                // The warning goes to the Civil event log when that database was obtained, and to
                // the command line otherwise. The return then disposes the uncommitted
                // transaction, so the structure stays unchanged.
                _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeWarning,
                                       GetType().FullName,
                                       "No surface for the elevation calculation defined!");
              }
              else
              {
                ed.WriteMessage("\nNo surface for the elevation calculation defined!");
              }
              return;
            }

            // This is the only place the settings are built, with rotation and offset both
            // switched on, so every UseRotation and UseOffset branch below runs.
            StructureSettings structureSettings = new StructureSettings(useRotation: true, useOffset: true, offset: inOff);

            if (baseLine is Alignment)
            {
              #region Calculation for placed structures on base Alignment
              Alignment baseAlign = (Alignment)baseLine;
              // get elevation on picked point
              double station = 0.0;
              double offset = 0.0;
              double tempX = 0.0;
              double tempY = 0.0;
              double TanBearing = 0.0;
              double TangentialBearing = 0.0;
              double pickedSidePointOffset = 0.0;
              double pickedSidePointStation = 0.0;

              try
              {
                // StationOffset turns the picked point into a station and a signed offset. Only
                // the station is used from here on; the offset variable is reused for other
                // values.
                baseAlign.StationOffset(pickedPoint.X, pickedPoint.Y, ref station, ref offset);
                baseAlign.PointLocation(station, 0.0, ref tempX, ref tempY);
                // This is the ground elevation at the pick itself. It is compared below with a
                // point a little further along the alignment to tell whether the ground rises or
                // falls in station direction.
                double stationEle = _surface.FindElevationAtXY(pickedPoint.X, pickedPoint.Y);

                // Only the sign of pickedSidePointOffset is used later. Positive means the side
                // point lies right of the alignment when looking in station direction.
                baseAlign.StationOffset(pickedSidePoint.X, pickedSidePoint.Y, ref pickedSidePointStation, ref pickedSidePointOffset);
                // This overload also returns the alignment's bearing at the station. Its last ref
                // argument, TangentialBearing, is the value the rotation below uses.
                baseAlign.PointLocation(station, 0.0, tolerance.EqualPoint, ref offset, ref TanBearing, ref TangentialBearing);

                // calculate structure location
                Point3d structureLocation;
                // The comparison point lies pickTolerance past the station. If that would run
                // beyond EndingStation, the alignment's end point is used instead. Example:
                // StartingStation 0, station 100, tolerance 0.5 and EndingStation 200 give the
                // point at distance 100.5.
                if (station + tolerance.EqualPoint == baseAlign.EndingStation || station + pickTolerance > baseAlign.EndingStation)
                {
                  structureLocation = baseAlign.GetPointAtDist(baseAlign.Length);
                }
                else
                {
                  structureLocation = baseAlign.GetPointAtDist(station - baseAlign.StartingStation + pickTolerance);
                }

                if (structureSettings.UseRotation)
                {
                  // Rotation is pi/2 minus the bearing. It is turned by a further pi when the
                  // surface is higher at the comparison point than at the pick, that is, when the
                  // ground rises in station direction.
                  structure.Rotation = Math.PI / 2 - TangentialBearing;
                  // correct the flipping, Rule problem !
                  double structureLocationEle = _surface.FindElevationAtXY(structureLocation.X, structureLocation.Y);
                  if (stationEle < structureLocationEle)
                  {
                    // correct the state
                    structure.Rotation += Math.PI;
                  }
                }

                // calculate structure location
                if (structureSettings.UseOffset)
                {
                  // respect the picked side point for the offset
                  // see http://help.autodesk.com/view/CIV3D/2015/ENU/?guid=GUID-18D20790-990A-4D33-9A00-64B47CDBD37B
                  // Structures - Right Of Centerline Let's you place a structure to the right of the baseline using the right-hand rule method in which 
                  // the right-hand side of the baseline is determined by pointing the thumb of your right hand in the direction of the alignment (station) 
                  // and curling your fingers as you rotate your hand toward the location of the structure. If you place the structure such that the horizontal 
                  // distance between the structure and the imaginary horizontal line drawn towards the baseline is greater than zero the structure goes to 
                  // the right hand side.The inverse of this is true if the horizontal distance is less than zero, the structure goes to the left hand side.
                  offset = structureSettings.Offset;

                  // A side point exactly on the alignment (offset 0) counts as left and gets the
                  // negated offset.
                  if (pickedSidePointOffset > 0)
                  {
                    // picked right of align, keep the offset
                  }
                  else
                  {
                    // picked left of line, so offset on the left
                    offset *= -1;
                  }

                  // PointLocation with the signed offset gives the final plan position. Its Z is
                  // then read from the chosen surface, not taken from the alignment.
                  baseAlign.PointLocation(station, offset, ref tempX, ref tempY);

                  // get elevation for the location point
                  double structureEle = _surface.FindElevationAtXY(tempX, tempY);
                  structure.Location = new Point3d(tempX, tempY, structureEle);
                }
              }
              catch (Exception ex)
              {
                if (_aeccDatabase != null)
                {
                  _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeWarning,
                                         GetType().FullName,
                                         "Failed to calculate offset/rotation on an Alignment: " + ex.Message);
                }
                else
                {
                  ed.WriteMessage("\nFailed to calculate offset/rotation on an Alignment: " + ex.Message);
                }

                // This flag makes the transaction abort, so a rotation that was already set before
                // the error is discarded too.
                throwException = true;
              }
              #endregion
            }
            else if (baseLine is Corridor)
            {
              #region Calculation for placed structures on base Corridor feature lines
              Corridor corridor = (Corridor)baseLine;
              bool found = false;

              // Only main baselines are searched, in order, and the search stops at the first
              // feature line segment whose plan projection holds the picked point within
              // tolerance. found is checked at each loop level so that all the loops end.
              foreach (Baseline baseline in corridor.Baselines)
              {
                if (found)
                {
                  break;
                }
                if ((baseline.BaselineType == CorridorBaselineType.Main) &&
                    (baseline.MainBaselineFeatureLines != null))
                {
                  foreach (FeatureLineCollection fcol in baseline.MainBaselineFeatureLines.FeatureLineCollectionMap)
                  {
                    if (found)
                    {
                      break;
                    }
                    foreach (Autodesk.Civil.Roadway.DatabaseServices.FeatureLine fl in fcol)
                    {
                      // lastPoint is reset for each feature line, so no segment ever joins the end
                      // of one feature line to the start of the next.
                      Point3d? lastPoint = null;
                      if (found)
                      {
                        break;
                      }
                      foreach (FeatureLinePoint flp in fl.FeatureLinePoints)
                      {
                        Point3d vertex3D = flp.XYZ;
                        if (!vertex3D.Equals(null))
                        {
                          if (lastPoint.HasValue)
                          {
                            #region Loop line segments
                            try
                            {
                              // Each pair of consecutive points forms a segment from the earlier
                              // point to this one. On a hit, GetSegmentOfPickPoint has already set
                              // the rotation and location.
                              found = GetSegmentOfPickPoint(structure, pickedPoint, vertex3D, lastPoint.Value, tolerance, structureSettings,
                                                            pickedSidePoint);
                            }
                            catch (Exception ex)
                            {
                              if (_aeccDatabase != null)
                              {
                                _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeWarning,
                                                       GetType().FullName,
                                                       "Failed to calculate offset/rotation on a Corridor: " + ex.Message);
                              }
                              else
                              {
                                ed.WriteMessage("\nFailed to calculate offset/rotation on a Corridor: " + ex.Message);
                              }

                              // found is set so that the outer loops end as well, and the error
                              // makes the transaction abort.
                              found = true;
                              throwException = true;
                              break;
                            }

                            if (found)
                            {
                              break;
                            }
                            #endregion
                          }
                          lastPoint = vertex3D;
                        }
                      }
                    }
                  }
                }
              }
              // A missing match is only reported. The transaction still commits, and the structure
              // stays where it was placed.
              if (!found)
              {
                ed.WriteMessage("\nNo segment on the corridor found for position calculation of structure ! Please check you tolerance settings!");
              }
              #endregion
            }
            else if (baseLine is Autodesk.Civil.Land.DatabaseServices.FeatureLine)
            {
              Autodesk.Civil.Land.DatabaseServices.FeatureLine featureLine = (Autodesk.Civil.Land.DatabaseServices.FeatureLine)baseLine;

              // Only feature lines whose base curve is a Polyline3d are handled; they reuse the 3D
              // polyline segment search.
              if (featureLine.BaseCurve is Polyline3d)
              {
                #region Calculation for placed structures on base Featurelines
                try
                {
                  // A false result means no segment held the pick within tolerance. The structure
                  // then stays as placed, and the transaction still commits.
                  if (!CalculateOnPolyline3D(ts, structure, pickedPoint, (Polyline3d)featureLine.BaseCurve, tolerance, structureSettings, pickedSidePoint))
                  {
                    ed.WriteMessage("\nNo segment found for position calculation of structure ! Please check you tolerance settings!");
                  }
                }
                catch (Exception ex)
                {
                  if (_aeccDatabase != null)
                  {
                    _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeWarning,
                                           GetType().FullName,
                                           "Failed to calculate offset/rotation on a FeatureLine: " + ex.Message);
                  }
                  else
                  {
                    ed.WriteMessage("\nFailed to calculate offset/rotation on a FeatureLine: " + ex.Message);
                  }

                  throwException = true;
                }
                #endregion
              }
              else
              {
                // no line object to take the elevations !
                ed.WriteMessage("\nNo line found with elevation attributes!");
              }
            }
            else if (baseLine is Polyline3d)
            {
              #region Calculation for placed structures on base 3D polyline
              try
              {
                Polyline3d pl3d = (Polyline3d)baseLine;
                if (!CalculateOnPolyline3D(ts, structure, pickedPoint, pl3d, tolerance, structureSettings, pickedSidePoint))
                {
                  ed.WriteMessage("\nNo segment found for position calculation of structure ! Please check you tolerance settings!");
                }
              }
              catch (Exception ex)
              {
                if (_aeccDatabase != null)
                {
                  _aeccDatabase.AddEvent(AeccEventMessageType.aeccEventMessageTypeWarning,
                                         GetType().FullName,
                                         "Failed to calculate offset/rotation on a Polyline3d: " + ex.Message);
                }
                else
                {
                  ed.WriteMessage("\nFailed to calculate offset/rotation on a Polyline3d: " + ex.Message);
                }

                throwException = true;
              }
              #endregion
            }
          }

          // Commit keeps the new rotation and location. Abort drops partial changes after a
          // calculation error was caught.
          if (!throwException)
          {
            ts.Commit();
          }
          else
          {
            ts.Abort();
          }
        }
        finally
        {
          if (ts != null)
            ts.Dispose();
        }
      }
    }

    /// <summary>
    /// Sets the static _surface for this call and reports whether one exists. The cached surface is
    /// reopened first, but a reference surface on the structure replaces it. The user is prompted
    /// to pick a surface by index only when neither of these gives one.
    /// </summary>
    private static bool ChooseSurface(Autodesk.AutoCAD.DatabaseServices.Transaction ts, Structure structure, AecEditor.Editor ed,
                                      CivilDocument civilDocument)
    {
      // Touching a property of a surface that is erased or disposed throws. The cached surface is
      // then dropped so that a new one is chosen, as it is when it lies in another drawing.
      try
      {
        // test for object validation
        _ = _surface?.IsModified;
        // opened by an earlier transaction: open it in this one
        _surface = _surface?.Database == structure.Database ? ts.GetObject(_surface.ObjectId, OpenMode.ForRead) as Surface : null;
      }
      catch
      {
        _surface = null;
      }

      // A reference surface on the structure always replaces the cached choice.
      if (!structure.RefSurfaceId.IsNull)
      {
        _surface = (ts.GetObject(structure.RefSurfaceId, OpenMode.ForRead) as Surface);
      }

      // is the surface the network or the structure is bound to already set?
      if (_surface == null)
      {
        // surface id still null, so choose one
        _surface = GetSurface(civilDocument.GetSurfaceIds(), ts, ed);
      }

      if (_surface == null)
      {
        return false;
      }

      return true;
    }

    private static bool CalculateOnPolyline3D(Structure structure,
                                              Point3d pickedPoint, Polyline3d polyline3D,
                                              Tolerance tolerance,
                                              StructureSettings structureSettings,
                                              Point2d pickedSidePoint)
    {
      #region Calculation process
      PolylineVertex3d lastVertex = null;
      bool found = false;

      foreach (PolylineVertex3d vertex in polyline3D)
      {
        if (vertex == null)
        {
          continue;
        }

        if (lastVertex != null)
        {
          if (GetSegmentOfPickPoint(structure, pickedPoint, vertex.Position, lastVertex.Position, tolerance, structureSettings,
                               pickedSidePoint))
          {
            found = true;
            break;
          }
        }
        lastVertex = vertex;
      }
      return found;
      #endregion
    }
    /// <summary>
    /// Walks the polyline's vertices in order, opening each one through the transaction, and hands
    /// every pair of consecutive vertices to GetSegmentOfPickPoint until one holds the picked
    /// point. Objects that are not vertices are skipped without breaking the chain. Fewer than two
    /// vertices, or no match, returns false.
    /// </summary>
    private static bool CalculateOnPolyline3D(Autodesk.AutoCAD.DatabaseServices.Transaction ts,
                                              Structure structure,
                                              Point3d pickedPoint, Polyline3d polyline3D,
                                              Tolerance tolerance,
                                              StructureSettings structureSettings,
                                              Point2d pickedSidePoint)
    {
      #region Calculation process
      bool found = false;
      PolylineVertex3d lastVertex = null;

      foreach (ObjectId vertexId in polyline3D)
      {
        PolylineVertex3d vertex = ts.GetObject(vertexId, OpenMode.ForRead) as
                                  PolylineVertex3d;
        if (vertex == null)
        {
          continue;
        }

        if (lastVertex != null)
        {
          if (GetSegmentOfPickPoint(structure, pickedPoint, vertex.Position, lastVertex.Position, tolerance, structureSettings,
                               pickedSidePoint))
          {
            found = true;
            break;
          }
        }
        lastVertex = vertex;
      }
      return found;
      #endregion
    }

    /// <summary>
    /// Tests one segment in plan view. The segment runs from previousVertex to vertex3D with Z
    /// dropped, and the picked point is converted to 2D in the surface's plane. On a hit it sets
    /// the structure's rotation and location and returns true; otherwise nothing changes. _surface
    /// must already be set by ChooseSurface.
    /// </summary>
    private static bool GetSegmentOfPickPoint(Structure structure,
                                              Point3d pickedPointOnLine, Point3d vertex3D, Point3d previousVertex,
                                              Tolerance tolerance,
                                              StructureSettings structureSettings,
                                              Point2d pickedSidePoint)
    {
      using (LineSegment2d segment2D = new LineSegment2d(
        new Point2d(previousVertex.X, previousVertex.Y),
        new Point2d(vertex3D.X, vertex3D.Y)))
      {
        Point2d point2d = pickedPointOnLine.Convert2d(_surface.GetPlane());
        // IsOn uses the point tolerance, so a pick slightly off the segment, within that
        // tolerance, still counts as on it.
        if (segment2D.IsOn(point2d, tolerance))
        {
          #region Ok found the temporary base segment with the picked point

          // The rotation follows the segment direction when the surface is higher at the previous
          // vertex, and is turned by pi otherwise. Example: a segment along +X whose ground falls
          // gets rotation 0; if the ground rises instead, it gets pi.
          if (structureSettings.UseRotation)
          {
            // may have the wrong direction !, test it !!
            if (_surface.FindElevationAtXY(previousVertex.X, previousVertex.Y) >
                _surface.FindElevationAtXY(vertex3D.X, vertex3D.Y))
            {
              structure.Rotation = segment2D.Direction.Angle;
            }
            else
            {
              structure.Rotation = segment2D.Direction.Angle + Math.PI;
            }
          }

          // calculate structure location
          if (structureSettings.UseOffset)
          {
            // The foot of the perpendicular from the pick onto the segment is the base point, with
            // the surface elevation there as Z. TransformStructureLocation then moves it sideways
            // by the offset.
            PointOnCurve2d base2dPcurve = segment2D.GetNormalPoint(point2d, tolerance);
            Point2d normalPoint = base2dPcurve.Point;
            TransformStructureLocation(new Point3d(normalPoint.X, base2dPcurve.Point.Y, _surface.FindElevationAtXY(base2dPcurve.Point.X, base2dPcurve.Point.Y)), segment2D,
                                       structure, structureSettings.Offset, pickedSidePoint);
          }
          #endregion
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Transforms the structure location.
    /// </summary>
    /// <param name="pickedPointOnSegment">The picked point on segment.</param>
    /// <param name="segment2D">The segment2 d.</param>
    /// <param name="structure">The structure.</param>
    /// <param name="offset">The offset.</param>
    /// <param name="pickedSidePoint">The picked side point.</param>
    private static void TransformStructureLocation(Point3d pickedPointOnSegment, LineSegment2d segment2D,
                                                   Structure structure, double offset, Point2d pickedSidePoint)
    {

      // The offset is applied perpendicular to the segment, toward the side point, with
      // PolarPoint. The final Z is read from the surface at the moved point rather than carried
      // over from the base point.
      double angle = GetAngleToOffset(segment2D, pickedSidePoint);
      Point3d createStructurePoint = Utility.PolarPoint(pickedPointOnSegment, angle, offset);
      double z = _surface.FindElevationAtXY(createStructurePoint.X, createStructurePoint.Y);

      structure.Location = new Point3d(createStructurePoint.X, createStructurePoint.Y, z);
    }

    /// <summary>
    /// Returns the segment direction plus pi/2 (the left normal) when the side point is left of the
    /// segment, and plus 3pi/2 (the right normal) otherwise. The vector from the foot point to the
    /// side point is perpendicular to the segment, so its angle is the direction plus or minus
    /// pi/2. Example: for a segment along +X (angle 0), side point (5,3) gives angle pi/2, inside
    /// (0, pi), so pi/2 is returned; side point (5,-3) gives 3pi/2 and falls through.
    /// </summary>
    private static double GetAngleToOffset(LineSegment2d segment2D, Point2d pickedSidePoint)
    {
      PointOnCurve2d normal = segment2D.GetNormalPoint(pickedSidePoint);
      Vector2d vector2D = normal.Point.GetVectorTo(pickedSidePoint);

      //Condition 1
      if ((segment2D.Direction.Angle >= 0) && (segment2D.Direction.Angle <= Math.PI / 2))
      {
        if ((vector2D.Angle > segment2D.Direction.Angle) && (vector2D.Angle < segment2D.Direction.Angle + Math.PI))
        {
          return (segment2D.Direction.Angle + Math.PI / 2);
        }
      }
      //Condition 2
      if ((segment2D.Direction.Angle > Math.PI / 2) && (segment2D.Direction.Angle <= 3 * Math.PI / 2))
      {
        if (vector2D.Angle > segment2D.Direction.Angle)
        {
          return (segment2D.Direction.Angle + Math.PI / 2);
        }
      }
      //Condition 3
      if ((segment2D.Direction.Angle > 3 * Math.PI / 2) && (segment2D.Direction.Angle < 2 * Math.PI))
      {
        // For directions in the last quadrant, the left normal's angle wraps past 2pi to the
        // direction minus 3pi/2. That is the only perpendicular angle that lies below the
        // direction minus pi.
        if (vector2D.Angle < segment2D.Direction.Angle)
        {
          if (vector2D.Angle < segment2D.Direction.Angle - Math.PI)
          {
            return (segment2D.Direction.Angle + Math.PI / 2);
          }
        }
      }
      // Every case not caught above is treated as lying right of the segment. The returned angle
      // may exceed 2pi.
      return (segment2D.Direction.Angle + 3 * Math.PI / 2);
    }

    /// <summary>
    /// Gets the surface.
    /// </summary>
    /// <param name="surfaceIDs">The surface I ds.</param>
    /// <param name="ts">The ts.</param>
    /// <param name="ed">The ed.</param>
    /// <returns></returns>
    private static Surface GetSurface(ObjectIdCollection surfaceIDs,
                                      Autodesk.AutoCAD.DatabaseServices.Transaction ts,
                                      AecEditor.Editor ed)
    {
      // Prompts the user to pick one of the drawing's surfaces by index. A cancel, an invalid
      // index, or a chosen object that is not a Surface yields null.
      return GetChoosenObject(surfaceIDs, ts, ed, "Surface") as Surface;
    }

    /// <summary>
    /// Gets the choosen object.
    /// </summary>
    /// <param name="objectIDs">The object I ds.</param>
    /// <param name="ts">The ts.</param>
    /// <param name="ed">The ed.</param>
    /// <param name="objectType">Type of the object.</param>
    /// <returns></returns>
    private static DBObject GetChoosenObject(ObjectIdCollection objectIDs,
                                             Autodesk.AutoCAD.DatabaseServices.Transaction ts,
                                             AecEditor.Editor ed,
                                             string objectType)
    {
      // Lists each id that opens as "[index] -> Name" in one prompt, then reads a non-negative
      // integer. Example with three surfaces A, B and C: "Please choose a Surface: [0] -> A/ [1]
      // -> B/ [2] -> C". With an empty collection nothing is listed, and any answer returns null.
      DBObject dbObject;
      string tmpMessage = "\nPlease choose a " + objectType + ": ";
      Dictionary<int, DBObject> objs = new Dictionary<int, DBObject>(objectIDs.Count);

      foreach (ObjectId selectedObjectId in objectIDs)
      {
        dbObject = ts.GetObject(selectedObjectId, OpenMode.ForRead);

        // Skipped ids leave a gap in the numbering, so the numbers shown still match positions in
        // objectIDs.
        if (dbObject == null)
        {
          continue;
        }

        tmpMessage += "[" + objectIDs.IndexOf(selectedObjectId) + "] -> " + ((Autodesk.Civil.DatabaseServices.Entity)dbObject).Name;

        // The separator depends on the position in objectIDs, not on how many objects were listed,
        // so no separator follows the last id.
        if (objectIDs.IndexOf(selectedObjectId) < objectIDs.Count - 1)
        {
          tmpMessage += "/ ";
        }

        objs.Add(objectIDs.IndexOf(selectedObjectId), dbObject);
      }

      AecEditor.PromptIntegerOptions integerPromptOptions = new AecEditor.PromptIntegerOptions(tmpMessage) { AllowNone = false, AllowNegative = false };

      AecEditor.PromptIntegerResult integerPromptResult = ed.GetInteger(integerPromptOptions);

      // An index past the end of objectIDs is rejected here; a cancel returns null as well.
      if ((integerPromptResult.Status != AecEditor.PromptStatus.OK) ||
          (integerPromptResult.Value > (objectIDs.Count - 1)))
      {
        return null;
      }

      // This catches an index whose object could not be opened and was skipped while the list was
      // built.
      if (!objs.TryGetValue(integerPromptResult.Value, out dbObject))
      {
        return null;
      }

      return dbObject;
    }

    /// <summary>
    /// Structure to transfer the settings from the user 
    /// </summary>
    private class StructureSettings
    {
      /// <summary>
      /// The values are set only by the constructor and never change afterwards.
      /// </summary>
      private readonly bool _useRotation;
      private readonly bool _useOffset;
      private readonly double _offset;

      public StructureSettings(bool useRotation, bool useOffset, double offset)
      {
        _useRotation = useRotation;
        _useOffset = useOffset;
        _offset = offset;
      }

      public bool UseRotation
      {
        get
        {
          return _useRotation;
        }
      }

      public bool UseOffset
      {
        get
        {
          return _useOffset;
        }
      }

      public double Offset
      {
        get
        {
          return _offset;
        }
      }
    }
  }
}
