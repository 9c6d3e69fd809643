/*
 * Builds a link between two reference points whose ends lie on a target surface, with the
 * surface's own points between them as midpoints. GetGeometry places the start and end points at
 * the two reference points. In editor mode it adds a dashed extension line and skips any surface
 * lookup. Otherwise it resolves both offsets, takes end elevations from the surface, and clamps
 * the ends to the fetched surface points. It then adds the interior surface points as hidden
 * midpoints and writes the link's high and low elevations to variables. DeltaElevation finally
 * shifts the link vertically. The remaining members keep the start point id and link id in step
 * with the inherited point id handling, and build layout labels and lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;

using CdRtAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Geometry;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Points_Complex
{
  [Serializable]
  [GeometrySubcategory("Surface")]
  [GeometryTypeCode(GeometryTypeCodeEnum.StripSurfaceBetweenPoints)]
  [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
  public class StripSurfaceBetweenPoints: PointGeometryBase, IRequiresSetDefaultValuesInEditor
  {
    /// <summary>
    /// These fields are overwritten on each GetGeometry call: Origin0 comes from RefPoint (start)
    /// and Origin1 from EndRefPoint (end).
    /// </summary>
    protected bool Origin0Exists = false;
    protected bool Origin1Exists = false;
    protected ISaPointBase Origin0 = null;
    protected ISaPointBase Origin1 = null;

    /// <summary>
    /// Holds the surface points fetched by the last runtime GetGeometry call; it stays null until
    /// one runs with both reference points present.
    /// </summary>
    protected IEnumerable<Point> SurfacePoints = null;

    public StripSurfaceBetweenPoints(): base()
    {
      // Ids default to "-1", which GetGeometry parses to -1.
      LinkId = "-1";
      LinkCodes = string.Empty;
      DeltaElevation = "-1.0";
      OffsetTargetStart = string.Empty;
      OffsetTargetEnd = string.Empty;
      TargetSurface = string.Empty;
      StartPointId = "-1";
      StartPointCodes = string.Empty;
      HighElevationVariableName = string.Empty;
      LowElevationVariableName = string.Empty;
      EndRefPoint = "-1";
    }
    public void SetDefaultValues()
    {
      // Replaces the constructor's "-1.0" DeltaElevation with the value from application settings.
      this.DeltaElevation = global::BelviRen.Properties.Settings.Default.DefaultStripSurfaceDeltaElevation.ToString();
    }
    [Param("(End) Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
    public string EndRefPoint { get; set; }
    [Param("High Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
    public string HighElevationVariableName { get; set; }
    [Param("Low Elevation Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
    public string LowElevationVariableName { get; set; }
    [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
    public string TargetSurface { get; set; }
    [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
    public string StartPointId { get; set; }
    [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string StartPointCodes { get; set; }
    [Param("Offset Target (Start) Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
    public string OffsetTargetStart { get; set; }
    [Param("Offset Target (End) Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
    public string OffsetTargetEnd { get; set; }
    [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
    public string LinkId { get; set; }
    [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string LinkCodes { get; set; }
    [Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
    public string DeltaElevation { get; set; }

    public override IEnumerable<string> FindErrors()
    {
      List<string> ErrList = new List<string>();

      IEnumerable<string> ParentErrs = base.FindErrors();

      if (this.TargetSurface.Trim() == string.Empty)
      {
        ErrList.Add(Properties.Resources.RequiredTargetSurfaceNotSpecified);
      }
      // After trimming and upper-casing, rejects any target surface containing a
      // backslash-backslash "MOD[" modifier, in any letter case.
      if (this.TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
      {
        ErrList.Add(Properties.Resources.TargetSurfaceNoModifier);
      }

      if (ParentErrs != null && ParentErrs.Count() > 0)
      {
        ErrList.AddRange(ParentErrs);
      }

      return ErrList;
    }
    /// <summary>
    /// Relabels the inherited PointCodes, PointId and RefPoint properties so they read as the end
    /// point and start reference; every other name is left to the base class.
    /// </summary>
    public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
    {
      bool RetVal = false; //Default return value indicates no display name override.

      //The DisplayName override from the Param attribute is not used when custom type editors are needed.
      //This method is called in those cases to get the right value.
      if (propertyName == "PointCodes")
      {
        NewDisplayName = "End Point Codes";
        RetVal = true;
      }
      else if (propertyName == "PointId")
      {
        NewDisplayName = "End Point Id";
        RetVal = true;
      }
      else if (propertyName == "RefPoint")
      {
        NewDisplayName = "(Start) Reference Point Id";
        RetVal = true;
      }
      else
      {
        RetVal = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
      }

      return RetVal;
    }
    public override bool AllowAddLink()
    {
      // The only link comes from GetGeometry, so links cannot be added by hand.
      return false;
    }
    protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
    {
      return GeometryTypeCodeEnum.StripSurfaceBetweenPoints;
    }
    public override bool IsGetGeometryImplemented()
    {
      return true;
    }

    public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
    {
      //This type points to a default target surface, at an offset & points over that surface are used
      //to create a stripped surface link between the points.

      bool RetVal = true;
      
      //1. Get ref point
      Origin0 = SaRtUtils.GetRefPoint()(RefPoint, out Origin0Exists);
      // Both references must resolve; if either is missing, the generated points are marked as not
      // existing and no links are returned.
      Origin1 = SaRtUtils.GetRefPoint()(EndRefPoint, out Origin1Exists);

      bool RefPointsExist = (Origin0Exists && Origin1Exists);

      //2. Calculate start and end offset & elevation
      List<ISaPointBase> MyPts = new List<ISaPointBase>();
      
      SaPointBase MyPt0 = new SaPointBase();
      // Codes are resolved through the runtime parameter lookup, using the start reference point
      // id and the current side.
      MyPt0.Codes = SaRtUtils.GetParamValue()(StartPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
      MyPt0.Id = int.Parse(StartPointId);
      // Both ends start at their reference point coordinates; runtime mode moves them afterwards.
      MyPt0.FromPoint(Origin0.ToPoint());
      SaPointBase MyPt1 = new SaPointBase();
      MyPt1.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
      MyPt1.Id = int.Parse(PointId);
      MyPt1.FromPoint(Origin1.ToPoint());
      MyPts.Add(MyPt0);
      MyPts.Add(MyPt1);
      foreach (SaPointBase WorkingPoint in MyPts)
      {
        WorkingPoint.GeometryId = GeometryId;
        WorkingPoint.SetGeom(this);
        WorkingPoint.Exists = RefPointsExist;
      }

      // Points holds only the two ends for now; surface midpoints are added to it later.
      Points = MyPts;

      //3. Create controlling link.
      SaLinkBase MyLink = new SaLinkBase();
      SaLinkBase HostLink = null; //For ref point to link extension line.
      MyLink.P0 = MyPt0;
      MyLink.P1 = MyPt1;
      MyLink.GeometryId = GeometryId;
      MyLink.Id = int.Parse(LinkId);
      MyLink.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
      MyLink.LinkType = LinkTypeEnum.Normal;
      double Side = SaRtUtils.GetSide()();

      // In editor mode the ends stay at the reference points, and a target extension line runs
      // from the start reference to the start point.
      if (Mode == SaMode.SaEditor)
      {
        HostLink = new SaLinkBase();
        HostLink.P0 = Origin0;
        HostLink.P1 = MyPt0;
        HostLink.GeometryId = GeometryId;
        HostLink.Id = -1;
        HostLink.LinkType = LinkTypeEnum.TargetPointExtensionLine;
      }
      else if (RefPointsExist)
      {
        //4. Validate offsets - fix or flag wrong.
        string OffsetText = SaRtUtils.GetParamValue()(OffsetTargetStart, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side);
        // An empty offset text, or the text of NaN, leaves NaN here so that the reference point's
        // offset is used. Otherwise the parsed value is multiplied by Side: for example, "2.5"
        // with Side -1 gives -2.5.
        double OffsetValue = double.NaN;
        if (OffsetText != string.Empty)
        {
          if (OffsetText != double.NaN.ToString())
          {
            ConversionUtils.TryParseDouble(OffsetText, out OffsetValue);
            OffsetValue = OffsetValue * Side;
          }
        }
        MyPt0.Offset = double.IsNaN(OffsetValue) ? Origin0.Offset : OffsetValue;

        OffsetText = SaRtUtils.GetParamValue()(OffsetTargetEnd, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side);
        OffsetValue = double.NaN;
        if (OffsetText != string.Empty)
        {
          if (OffsetText != double.NaN.ToString())
          {
            ConversionUtils.TryParseDouble(OffsetText, out OffsetValue);
            OffsetValue = OffsetValue * Side;
          }
        }
        MyPt1.Offset = double.IsNaN(OffsetValue) ? Origin1.Offset : OffsetValue;

        // A NaN elevation marks that end as an error, and the point keeps its reference point
        // elevation.
        double Elev = SaRtUtils.GetElevationOnSurface()(TargetSurface, MyPt0.Offset);

        bool StartError = false;
        bool EndError = false;
        if (!double.IsNaN(Elev))
        {
          MyPt0.Elevation = Elev;
        }
        else
        {
          StartError = true;
        }

        Elev = SaRtUtils.GetElevationOnSurface()(TargetSurface, MyPt1.Offset);
        if (!double.IsNaN(Elev))
        {
          MyPt1.Elevation = Elev;
        }
        else
        {
          EndError = true;
        }

        // Fetches the surface points lying between the two resolved offsets, in whatever order the
        // lookup returns them.
        SurfacePoints = SaRtUtils.GetSurfacePoints()(TargetSurface, GetParentSubassembly(), MyLink.P0.Offset, MyLink.P1.Offset);

        // This fails only when an end elevation is missing and no surface points came back; with
        // surface points present, the ends are clamped onto them below.
        if ((StartError || EndError) && SurfacePoints.IsNullOrEmpty())
        {
          RetVal = false;
        }
        else
        {
          //Validate the surface points are within the offsets that are defined, get rid of the ones where
          //the ultimate start/end are further in...
          if (SurfacePoints.HasItems()) //May not be there . . . 
          {
            // Reorders the surface points so they run from P0 toward P1. For example, with P0 at
            // offset 5 and P1 at -3, points ordered -3 … 5 are reversed to 5 … -3. With equal
            // offsets, no reordering happens.
            if (MyLink.P0.Offset > MyLink.P1.Offset)
            {
              //If the link is going "backwards" - pay attention to how the points were ordered. If 
              //the x in the first is less than the x in the last, WE HAVE TO REVERSE THEM, silly.
              if (SurfacePoints.First().X < SurfacePoints.Last().X)
              {
                SurfacePoints = SurfacePoints.Reverse();
              }
            }
            else if (MyLink.P0.Offset < MyLink.P1.Offset)
            {
              if (SurfacePoints.First().X > SurfacePoints.Last().X)
              {
                SurfacePoints = SurfacePoints.Reverse();
              }
            }
            
            // Forward is true when the start has the larger offset. In either direction, an end
            // that reaches beyond the surface is pulled in to the nearest surface end, taking its
            // elevation. For example, start 5, end -3, first surface X 4 moves the start to offset
            // 4.
            bool Forward = MyPt0.Offset > MyPt1.Offset;
            if (Forward)
            {
              //Line is going towards negative offsets, so the order for the strip surface points
              //should be the first point is the most positive x
              if (SurfacePoints.First().X < MyPt0.Offset)
              {
                MyPt0.Offset = SurfacePoints.First().X;
                MyPt0.Elevation = SurfacePoints.First().Y;
              }
              if (SurfacePoints.Last().X > MyPt1.Offset)
              {
                MyPt1.Offset = SurfacePoints.Last().X;
                MyPt1.Elevation = SurfacePoints.Last().Y;
              }
            }
            else
            {
              if (SurfacePoints.First().X > MyPt0.Offset)
              {
                MyPt0.Offset = SurfacePoints.First().X;
                MyPt0.Elevation = SurfacePoints.First().Y;
              }
              if (SurfacePoints.Last().X < MyPt1.Offset)
              {
                MyPt1.Offset = SurfacePoints.Last().X;
                MyPt1.Elevation = SurfacePoints.Last().Y;
              }
            }
          }

          // The filter is strict, so surface points at exactly the end offsets are not repeated as
          // midpoints. For example, ends at 4 and -3 with surface X values 4, 1, -2, -3 keep only
          // 1 and -2.
          double minOffset = Math.Min(MyPt0.Offset, MyPt1.Offset);
          double maxOffset = Math.Max(MyPt0.Offset, MyPt1.Offset);
          //Actually get rid of points outside the range now that this should be handled...
          IEnumerable<Point> IncrementalPoints = (SurfacePoints ?? Enumerable.Empty<Point>()).Where(p => (minOffset < p.X) && (p.X < maxOffset));

          //8. Apply the midpoints from the link.
          Func<Point, SaPointBase> CreatePoint = (p) =>
                                                          {
                                                                SaPointBase GenPt = new SaPointBase();
                                                                GenPt.Id = -2;
                                                                GenPt.IsDeferred = true;
                                                                GenPt.GeometryId = GeometryId;
                                                                GenPt.SetGeom(this);
                                                                GenPt.Codes = string.Empty;
                                                                GenPt.IsHidden = true;
                                                                GenPt.FromPoint(p);
                                                                GenPt.Exists = MyLink.P0.Exists && MyLink.P1.Exists && MyLink.Exists;
                                                                return GenPt;
                                                          };

          // NewPoints is built once, so the link and Points hold the same SaPointBase
          // instances.
          var NewPoints = IncrementalPoints.Select(CreatePoint).ToArray();
          // The midpoints are attached to the link and then appended after the two end points.
          if (NewPoints != null && NewPoints.Count() > 0)
          {
            MyLink.AddMidpoints(NewPoints.Cast<ISaPointBase>().ToArray());

            //7. Add the new midpts to the points.
            if (Points == null)
            {
              Points = NewPoints.Cast<ISaPointBase>().ToArray();
            }
            else
            {
              Points = Points.Union(NewPoints.Cast<ISaPointBase>().ToArray());
            }
          }

          //10. Hit the targets from the link controlling this mess, provided they are set.
          if (HighElevationVariableName.Trim() != string.Empty || LowElevationVariableName.Trim() != string.Empty)
          {
            double HighElev = double.NaN;
            double LowElev = double.NaN;

            if (MyLink.GetHighLowZ(out HighElev, out LowElev))
            {
              if (HighElevationVariableName.Trim() != string.Empty)
              {
                SaRtUtils.SetVariableValue()(HighElevationVariableName, HighElev, GetParentSubassembly());
              }
              if (LowElevationVariableName.Trim() != string.Empty)
              {
                SaRtUtils.SetVariableValue()(LowElevationVariableName, LowElev, GetParentSubassembly());
              }
            }
          }
        } //End of can not set start/end elevations.
      }

      // Links are returned when the calculation succeeded with both references present, or in
      // editor mode.
      if (RetVal && (RefPointsExist || (Mode == SaMode.SaEditor)))
      {
        //11. Need to offset all of the definition points in the subassembly to the ref point.
        double ElevDif = 0;
        // For example, a DeltaElevation resolving to "-1.0" translates the link by (0, -1). A
        // value of zero or NaN leaves it unmoved.
        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side), out ElevDif);
        if (!double.IsNaN(ElevDif) && ElevDif != 0)
        {
          Vector Translation = new Vector(0, ElevDif);
          MyLink.Translate(Translation);
        }

        List<ISaLinkBase> MyLinks = new List<ISaLinkBase>();
        MyLinks.Add(MyLink);
        // HostLink is only set in editor mode.
        if (HostLink != null)
        {
          MyLinks.Add(HostLink);
        }
        Links = MyLinks;
      }
      else
      {
        // On failure or a missing reference, no links are returned. Both ends are put at the start
        // reference point and marked as not existing, and RetVal carries the failure out.
        Links = null;

        //All definition points get the ref point coordinates, cause we can't get there from here.
        //They are defaulted to the ukn coordinates with Exists = false, but just in case, will ensure 
        //that they are at the ref point in the ref point cs.
        Point RefPt = Origin0.ToPoint();
        MyPt0.FromPoint(RefPt);
        MyPt1.FromPoint(RefPt);
        MyPt0.Exists = false;
        MyPt1.Exists = false;
      }

      Shapes = null;

      return RetVal;
    }
    /// <summary>
    /// Returns one segment, from the RefPoint coordinates to the last point of GetLayoutGeometry.
    /// The start's Y is set to the end's Y, so the segment is horizontal.
    /// </summary>
    public List<Point[]> GetLinkLayoutGeometry(GetPointCoordsDelegate GetPointCoordsMethod)
    {
      //Returns line ends to draw dashed line for ref point to link - profile view only, please.
      List<Point[]> Points = new List<Point[]>();
      Point StartPoint = GetPointCoordsMethod(RefPoint);
      Point EndPoint = GetLayoutGeometry(GetPointCoordsMethod).Last();
      StartPoint.Y = EndPoint.Y; //Yes, it already is in the profile bank...
      Points.Add(new Point[] { StartPoint, EndPoint });
      return Points;
    }

    public override List<string> GetMyPointIds()
    {
      // The start point id comes first, then the inherited end point id.
      return new string[] { StartPointId, PointId }.ToList();
    }
    /// <summary>
    /// For example, seed 10 gives the start point id "10" and passes 11 on to the base class for
    /// the end point.
    /// </summary>
    public override void SetMyPointIds(int seed)
    {
      this.StartPointId = seed.ToString();
      seed++;
      base.SetMyPointIds(seed);
    }
    /// <summary>
    /// Only numeric ids at or above StartAt shift. For example, "7" with StartAt 5 and Offset 3
    /// becomes "10"; a non-numeric id is left unchanged.
    /// </summary>
    public override void OffsetPointIds(int Offset, int StartAt)
    {
      int CurrentVal = -1;
      if (int.TryParse(StartPointId, out CurrentVal))
      {
        if (CurrentVal >= StartAt)
        {
          CurrentVal += Offset;
          StartPointId = CurrentVal.ToString();
        }
      }
      base.OffsetPointIds(Offset, StartAt);
    }
    /// <summary>
    /// Same rule as the point ids, applied to the single link id.
    /// </summary>
    public override void OffsetLinkIds(int Offset, int StartAt)
    {
      int CurrentVal = -1;
      if (int.TryParse(LinkId, out CurrentVal))
      {
        if (CurrentVal >= StartAt)
        {
          CurrentVal += Offset;
          LinkId = CurrentVal.ToString();
        }
      }
    }

    public override List<string> GetMyLinkIds()
    {
      return new List<string> { LinkId };
    }
    public override void SetMyLinkIds(int seed)
    {
      LinkId = seed.ToString();
    }

    public override bool UseGetLabelText()
    {
      return true;
    }
  /// <summary>
  /// The end point uses the base label. The start point gets "(id)", plus " Codes: " and the
  /// expanded codes when any are set. Any other id gets an empty string.
  /// </summary>
  public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
    {
      //Override Label to display...
      string RetStr = string.Empty;
      if (Id == PointId)
      {
        RetStr = base.GetPointLabelText(Id, GetPointCodesMethod);
      }
      else if (Id == StartPointId)
      {
        //Display Codes, as appropriate...
        StringBuilder sb = new StringBuilder();
        sb = sb.Append("(" + StartPointId + ")");

        if (StartPointCodes.Trim() != string.Empty)
        {
          string ExpandedCodes = GetParamValueGseLayout(StartPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
          sb = sb.Append(" Codes: " + ExpandedCodes);
        }

        RetStr = sb.ToString();
        sb.Length = 0;
        sb = null;
      }

      return RetStr;
    }
  /// <summary>
  /// The controlling link gets "[id]", plus " Codes: " and the expanded codes when any are set. Any
  /// other id gets an empty string.
  /// </summary>
  public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
    {
      string RetStr = string.Empty;
      StringBuilder sb = null;
      if (Id == LinkId)
      {
        sb = new StringBuilder();
        sb = sb.Append("[" + LinkId + "]");

        if (LinkCodes.Trim() != string.Empty)
        {
          string ExpandedCodes = GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
          sb = sb.Append(" Codes: " + ExpandedCodes);
        }

        RetStr = sb.ToString();
        sb.Length = 0;
        sb = null;
      }

      return RetStr;
    }
  }
}
