using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media.Media3D;
using Media3D = System.Windows.Media.Media3D;
using BelviRen.SaGeometryBase;

namespace BelviRen.SybeTraC3DM
{
    /// <summary>
    /// Interface to define methods exposed by the C3DManager class
    /// </summary>
    public interface IC3DManager : IDisposable
    {
        #region External method declarations, as implemented in C3DManager.cs

        #region C3DManager.ParamCreate.cs

        /// <summary>
        /// Access takes ParamAccessType, whose None member is documented as not allowed on
        /// parameters.
        /// </summary>
        void AddParamBool(string Name, string DisplayName, bool value, Autodesk.Civil.Runtime.ParamAccessType Access);

        void AddParamDouble(string Name, string DisplayName, double value, Autodesk.Civil.Runtime.ParamAccessType Access);

        /// <summary>
        /// Despite the Long name this takes an int, so values are limited to the 32-bit range;
        /// GetParamLong returns int to match.
        /// </summary>
        void AddParamLong(string Name, string DisplayName, int value, Autodesk.Civil.Runtime.ParamAccessType Access);

        void AddParamString(string Name, string DisplayName, string value, Autodesk.Civil.Runtime.ParamAccessType Access);

        #endregion

        #region C3DManager.AppendSpecialStation.cs

        /// <summary>
        /// The bool result reports the outcome of adding the station.
        /// </summary>
        bool AddSpecialStation(double station);

        #endregion

        #region C3DManager.CalcOffset.cs

        double AdjustOffset(double value);

        /// <summary>
        /// Surface, target and id arguments throughout are typed object, so any value compiles and
        /// the implementation decides what it accepts.
        /// </summary>
        double CalcElevationOnSurface(object SurfaceId, double ActualOffsetToAlignment);

        double CalcAlignmentOffsetToThisAlignment(object OffsetTarget, bool Adjust, bool IsRelative);

        /// <summary>
        /// ParamLogicalNameType selects how value is resolved against CurrentPoint; its None member
        /// is documented as not allowed on parameters.
        /// </summary>
        double EvalTarget(Autodesk.Civil.Runtime.ParamLogicalNameType ParamLogicalNameType, object value, ISaPointBase CurrentPoint);

        /// <summary>
        /// Gets the input parameter value, i.e., converts the actual elevation into one relative to the baseline
        /// </summary>
        double GetRelativeElevation(double ActualElev, double station);

        /// <summary>
        /// Gets the input parameter value, i.e., converts the actual offset into one relative to the baseline
        /// </summary>
        double GetRelativeOffset(double ActualOffset, double station);

        /// <summary>
        /// Gets the output parameter value, i.e., converts the relative elevation into one with respect to the origin
        ///    
        /// this uses the API's call to Corridor.Entity.AlignmentToOriginOffset
        /// </summary>
        double GetActualElevation(double RelativeElev, double station);

        /// <summary>
        /// Gets the output parameter value, i.e., converts the relative offset into one with respect to the origin
        ///    
        /// this uses the API's call to Corridor.Entity.AlignmentToOriginOffset
        /// </summary>
        double GetActualOffset(double RelativeOffset, double station);

        #endregion

        #region C3DManager.GetAutoMultiTarget.cs

        /// <summary>
        /// Gets all targets of an alignment in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetAlignment(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of an elevation target in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetElevation(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of an offset target in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetOffset(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of an elevation-target-pipe in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetPipeElevation(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of an offset-target-pipe in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetPipeOffset(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of a profile in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetProfile(string TargetProperty, string MatchString);

        /// <summary>
        /// Gets all targets of a surface in an AutoMatchString search
        /// </summary>
        IEnumerable<object> GetAutoMultiTargetSurface(string TargetProperty, string MatchString);

        #endregion

        #region C3DManager.GetCorridorHelpers.cs

        /// <summary>
        /// Each takes the corridor link, point or shape entity as object and returns its codes.
        /// </summary>
        IEnumerable<string> GetCorridorLinkCodes(object cl);

        /// <summary>
        /// Returns None, Layout or Design.
        /// </summary>
        Enumerations.CorridorMode GetCorridorMode();

        IEnumerable<string> GetCorridorPointCodes(object cp);

        IEnumerable<string> GetCorridorShapeCodes(object cs);

        #endregion

        #region C3DManager.GetCurrentBaselineRadius.cs

        double GetCurrentBaselineRadius();

        /// <summary>
        /// Overload that takes an explicit station.
        /// </summary>
        double GetCurrentBaselineRadius(double station);

        #endregion

        #region C3DManager.GetElevFromTargetOffset.cs

        /// <summary>
        /// These overloads repeat the CalcOffset members with an explicit station argument.
        /// </summary>
        double CalcElevationOnSurface(object SurfaceId, double station, double ActualOffsetToAlignment);

        double CalcAlignmentOffsetToThisAlignment(object OffsetTarget, double station, bool Adjust, bool IsRelative);

        double EvalTarget(Autodesk.Civil.Runtime.ParamLogicalNameType ParamLogicalNameType, object value, ISaPointBase CurrentPoint, double currentStation);

        #endregion

        #region C3DManager.GetPointAndConvertToAlignmentOffset.cs

        double GetCurrentStation();

        #endregion

        #region C3DManager.MarkedPoints.Get.cs

        /// <summary>
        /// Uses the same name, station and UseVirtual arguments as SetMarkedPoint, which writes the
        /// point. The bool result comes with LocalPointCoords as an out value.
        /// </summary>
        bool GetMarkedPoint(string name, double station, bool UseVirtual, out Point LocalPointCoords);

        #endregion

        #region C3DManager.MarkedPoints.Set.cs

        Vector GetOriginRelativeToBaseline(double station);

        #endregion

        #region C3DManager.ParamGet.cs

        /// <summary>
        /// Alignment, profile, surface and target parameters come back as object; scalar parameters
        /// come back typed.
        /// </summary>
        object GetParamAlignment(string name);

        bool GetParamBool(string name);

        double GetParamDouble(string name);

        object GetParamElevationTarget(string name);

        int GetParamLong(string name);

        object GetParamOffsetTarget(string name);

        Media3D.Point3D GetParamPoint(string name);

        object GetParamProfile(string name);

        string GetParamString(string name);

        object GetParamSurface(string name);

        #endregion

        #region C3DManager.GetPipeProperties.cs

        /// <summary>
        /// The shape comes back as PipeCrossSectionShapeEnum, whose 0 value is Undefined. Mode and
        /// IsRightSide are passed in because side and mode are arguments here, not state.
        /// </summary>
        bool GetPipeProperties(object PipeTargetRef, Subassembly ActiveSubassembly, double station, 
            BelviRen.Enumerations.SaMode Mode, bool IsRightSide, out double DiameterOrWidth, out double Height, 
            out double InsideDiameterOrWidth, out double InsideHeight, out BelviRen.Enumerations.PipeCrossSectionShapeEnum XSectionShape, 
            out Point CenterOffsetElevationToInsertionPt);

        #endregion

        #region C3DManager.GetPointFromCorridorPoint.cs

        Point GetPointFromCorridorPoint(object corridorPoint);

        #endregion

        #region C3DManager.GetSide.cs

        double GetSide(string SideParamName, int LeftTarget);

        #endregion

        #region C3DManager.HideCorridorPoint.cs

        void HideCorridorPoint(object cp, bool Hide);

        #endregion

        #region C3DManager.IntersectSurface.cs

        /// <summary>
        /// IntersectionPt is an out value that comes with the bool result.
        /// </summary>
        bool IntersectSurface(object TargetSurface, Subassembly ActiveSubassembly, Point SlopeStart, double SignedSlope, bool LookRight, int IntersectionIndex, out Point IntersectionPt);

        #endregion

        #region C3DManager.IsFirst.cs

        bool IsFirstStationOnCurrentBaseline();

        bool IsFirstStationOnCurrentBaseline(double station);

        #endregion

        #region C3DManager.IsLast.cs

        bool IsLastStationOnCurrentBaseline();

        bool IsLastStationOnCurrentBaseline(double station);

        #endregion

        #region C3DManager.IsFirstOrLastStationOnCurrentRegion.cs

        bool IsFirstStationOnCurrentRegion(double station);

        bool IsLastStationOnCurrentRegion(double station);

        #endregion

        #region C3DManager.IsNullOid.cs

        /// <summary>
        /// Works with NullOid below; object ids are tested through these members.
        /// </summary>
        bool IsNullOid(object oid);

        #endregion

        #region C3DManager.MakeCorridorDataEntities.cs

        /// <summary>
        /// Each Make method has two overloads: codes as one string or as a sequence of strings.
        /// </summary>
        CorridorLinkPlaceholder MakeCorridorLink(ISaPointBase P0, ISaPointBase P1, IEnumerable<string> Codes);

        CorridorLinkPlaceholder MakeCorridorLink(ISaPointBase P0, ISaPointBase P1, string Codes);

        CorridorPointPlaceholder MakeCorridorPoint(double Offset, double Elevation, string Codes);

        CorridorPointPlaceholder MakeCorridorPoint(double Offset, double Elevation, IEnumerable<string> Codes);

        CorridorShapePlaceholder MakeCorridorShape(IEnumerable<CorridorLinkPlaceholder> Links, string Codes);

        CorridorShapePlaceholder MakeCorridorShape(IEnumerable<CorridorLinkPlaceholder> Links, IEnumerable<string> Codes);

        #endregion

        #region C3DManager.MakeSpAPICalls.cs

        /// <summary>
        /// Points, links and shapes are committed in one call, each kind with its own null code.
        /// </summary>
        void CommitCorridorEntities(IEnumerable<CorridorPointPlaceholder> Points, IEnumerable<CorridorLinkPlaceholder> Links, IEnumerable<CorridorShapePlaceholder> Shapes, 
            string nullPointCode, string nullLinkCode, string nullShapeCode);

        object NullOid();

        #endregion

        #region C3DManager.ProjectPointsToStaOffset.cs

        IEnumerable<Point> ProjectXYZPointsToLocalStaOffset(double[] pts, double Side, string InvalidProjectionMessage, double CurrentStation);

        #endregion

        #region C3DManager.RecordError.cs

        /// <summary>
        /// Severity uses CorridorErrorLevel: None, Informational, AsWarning or Severe.
        /// ShowInEventViewer is a separate switch.
        /// </summary>
        void RecordError(Enumerations.CorridorError ErrType, Enumerations.CorridorErrorLevel Severity, string msg, string MessageSource, bool ShowInEventViewer);

        #endregion

        #region C3DManager.ResolveSuperelevation.cs

        double ResolveSuper(string val, double station, double side);

        #endregion

        #region C3DManager.SetDisplayMode.cs

        void SetLayoutDisplayModeToConditional();

        #endregion

        #region C3DManager.XRecords.SetOne.cs

        /// <summary>
        /// Writer counterpart of GetMarkedPoint, with the same name, station and UseVirtual
        /// arguments.
        /// </summary>
        void SetMarkedPoint(string name, double station, bool UseVirtual, Point LocalPointCoords);

        #endregion

        #region C3DManager.XRecords.cs

        /// <summary>
        /// Single-key xrecord access at a station; the plural forms below take a path plus several
        /// keys.
        /// </summary>
        IEnumerable<object> GetXRecordData(string key, double station);

        void SetXRecordData(string key, string SerializedData, double station);

        void EraseXRecord(string key, double station);

        /// <summary>
        /// Fetches an array of xrecords at the given station
        /// station is sent as key #2 to the Xrecord path
        /// the path requested should not end in /
        /// </summary>
        Dictionary<string, string> GetXRecords(string Path, IEnumerable<string> Keys, double station);

        /// <summary>
        /// Sets an array of xrecords at the given station
        /// station is sent as key #2 to the Xrecord path
        /// the path to set should not end in /
        /// </summary>
        void SetXRecords(string Path, Dictionary<string, string> KeysAndVals, double station);

        /// <summary>
        /// Erases an array of xrecords at the given station
        /// station is sent as key #2 to the Xrecord path
        /// the path requested should not end in /
        /// </summary>
        void EraseXRecords(string Path, IEnumerable<string> Keys, double station);

        #endregion

        #region C3DManager.TesselateLinearObject.cs

        /// <summary>
        /// tessDist is the sampling distance along the object whose id is passed.
        /// </summary>
        IEnumerable<Media3D.Point3D> TesselateLinearObject(object oid, double tessDist);

        #endregion

        #region C3DManager.Flatten3DPoints.cs

        IEnumerable<Point> Flatten3DPoints(IEnumerable<Media3D.Point3D> points);

        #endregion

        #region C3DManager.TranslateAlignmentOrigin.cs

        /// <summary>
        /// deltaVect is a two-dimensional Vector applied at the given station.
        /// </summary>
        void TranslateOriginPIM(Vector deltaVect, double station);

        #endregion

        #region C3DManager.ModifyPointsLinksAndShapes.cs

        /// <summary>
        /// Modify the properties of a Corridor Point entity
        /// </summary>
        void ModifyCorridorPoint(CorridorPointPlaceholder Point, double Offset, double Elevation, string Codes);

        #endregion

        #region C3DManager.PostCommandHistoryMessage.cs

        void PostMessageToCommandHistory(string msg);

        #endregion

        #region C3DManager.GetIntellassemblyBaselineRecord.cs

        TordaVel.BaselineRecord GetIntellassemblyBaselineRecord(bool SetInitialPosition);

        #endregion

        #region C3DManager.GetBaselineProfileGrade.cs

        double GetBaselineProfileGrade(double station);

        #endregion

        #region C3DManager.GetBaselinealignmentAzimuth.cs

        /// <summary>
        /// Returns the "unit-less" azimuth direction at the station where 1.0 is north, -1.0 is South, and 0.0 is east and west
        /// </summary>
        double GetBaselineAlignmentAzimuth(double station);

        #endregion

        #region C3DManager.cs

        /// <summary>
        /// Returns the "unit-less" azimuth direction for a distance centered about the station, i.e., station-0.5dist to station+0.5dist
        /// </summary>
        double GetBaselineAlignmentDeltaAzimuth(double station, double dist);

        /// <summary>
        /// Alignment, corridor and assembly ids come back as IntPtr, while
        /// GetProjectedStationOnOffsetAlignment takes long ids. A caller passes the result through
        /// ToInt64 before using it there.
        /// </summary>
        IntPtr GetCurrentBaselineAlignmentId();

        #endregion

        #region C3DManager.CalcPointsOnAlignmentOffset.cs

        IEnumerable<Point> CalcPointsOnSurface(object SurfaceOid, Subassembly ActiveSubassembly, double LocalStartOffset, double LocalEndOffset, double Side, string InvalidProjectionMessage);

        /// <summary>
        /// Overload that takes an explicit station.
        /// </summary>
        IEnumerable<Point> CalcPointsOnSurface(object SurfaceOid, Subassembly ActiveSubassembly, double station, double LocalStartOffset, double LocalEndOffset, double Side, string InvalidProjectionMessage);

        #endregion

        #region C3DManager.GetOffsetFromIntersectFunc.cs

        /// <summary>
        /// Returns a delegate, so the caller can run the intersection later without holding this
        /// interface.
        /// </summary>
        TordaVel.Utilities.IntersectOffsetTargetDelegate GetIntersectOffsetTargetMethod();

        #endregion

        #region C3DManager.GetElevationFromOffsetTarget.cs

        double GetElevationFromOffsetTarget(object OffsetTarget, double station);

        #endregion

        #region C3DManager.AddOriginOffset.cs

        void AddNewOriginOffset(double station);

        /// <summary>
        /// Two overloads: separate offset and elevation doubles, or a Vector carrying both.
        /// </summary>
        void AddOriginOffset(double station, double offset, double elevation);

        void AddOriginOffset(double station, Vector offElev);

        #endregion

        #region C3DManager.GetSuperelevationCriticalStation.cs

        /// <summary>
        /// Description, both distances and ErrorMessage are out values that come with the bool
        /// result.
        /// </summary>
        bool GetSuperelevationCriticalStationData(double CurrentStation, out string Description, out double DistanceFromPrevious, out double DistanceBetween, out string ErrorMessage);

        #endregion

        #region C3DRuntimeCore.MarkedPoints.GetVirtual.cs

        Dictionary<string, Point> GetVirtualMarkedPoints(double station);

        /// <summary>
        /// Clears every station, while RemoveVirtualMarkedPoints below clears a single station.
        /// </summary>
        void ClearVirtualMarkedPoints();

        /// <summary>
        /// Removes this station from the dictionary of virtual marked point stations
        /// Use this when progressing the model to the next station as a cleanup
        /// </summary>
        void RemoveVirtualMarkedPoints(double station);

        #endregion

        #region C3DManager.GetCurrentRegionStations.cs

        IEnumerable<double> GetCurrentRegionStations();

        #endregion

        #region C3DManager.GetCurrentBaselineStations.cs

        /// <summary>
        /// Returns a collection of the Baseline stations in use in this corridor
        /// </summary>
        IEnumerable<double> GetCurrentBaselineStations();

        #endregion

        #region C3DRuntimeCore.InsertBlock.cs

        /// <summary>
        /// Rotation is in radians; scale is a Size3D, one factor per axis.
        /// </summary>
        void InsertBlock(string BlockName, double station, Point OffElev, Size3D scale, double RotInRadians);

        #endregion

        #region C3D_CRT_Operations.GetCorridorId.cs

        IntPtr GetCurrentCorridorId();

        #endregion

        #region C3D_CRT_Operations.GetCurrentAssemblyId.cs

        IntPtr GetCurrentAssemblyId();

        #endregion

        #region C3DManager.MakeLinkBasedSolid.cs

        /// <summary>
        /// WidthOrDia and Length size the solid; AdditionalDims holds any further dimensions for
        /// shapes that need them.
        /// </summary>
        void MakeLinkBasedSolid(string Id, SaLinkBase link, Enumerations.LinkBasedSolidShape SolidShape,
            double WidthOrDia, double Length, double[] AdditionalDims, string Layer, double currentStation);

        #endregion

        #region C3DManager.MakeOrAppendToLoftedSolid.cs

        /// <summary>
        /// Id names the lofted solid, so calls with the same Id at later stations may append to it.
        /// </summary>
        void MakeOrAppendToLoftedSolid(string Id, SaShapeBase shape, string Layer, double currentStation);

        #endregion

        #region C3DManager.MarkedPolyline.Store.cs

        /// <summary>
        /// Calls with the same name at successive stations build one polyline; GetMarkedPolyline
        /// reads it back.
        /// </summary>
        void MakeOrAppendMarkedPolyline(string name, ISaPointBase pt, string Layer, double currentStation);

        #endregion

        #region C3DManager.MarkedPolyline.Get.cs

        /// <summary>
        /// The station range and pt are out values that come with the bool result.
        /// </summary>
        bool GetMarkedPolyline(string name, double currentStation, out double StartStation, out double EndStation, out Point pt);

        #endregion

        #region C3DManager.GetTargetProperties.cs

        /// <summary>
        /// All five descriptive values are out values that come with the bool result.
        /// </summary>
        bool GetTargetProperties(object targetEnt, double currentStation, 
            out string Name, out string StyleName, out double StartStation, out double EndStation, 
            out string EntType);
        
        #endregion

        #region C3DManager.GetWorldCoordinates.cs

        /// <summary>
        /// Overload that takes an explicit station.
        /// </summary>
        Media3D.Point3D GetWorldCoordinates(ISaPointBase localPt, double currentStation);

        /// <summary>
        /// Returns the world coordinates of a given point in Local frame
        /// </summary>
        Media3D.Point3D GetWorldCoordinates(ISaPointBase localPt);

        #endregion

        #region C3DManager.GetSubassemblyName.cs

        string GetSubassemblyName();

        #endregion

        #region C3DManager.ResolveSuperOnTarget.cs

        double ResolveSuperOnTarget(object targetEnt, string val, double station, double side);

        #endregion

        #region C3DManager.GetProjectedStationOnOffsetAlignment.cs

        /// <summary>
        /// Both ids are long here; the overload below takes the target entity as object instead.
        /// </summary>
        double GetProjectedStationOnOffsetAlignment(long BaselineAlignmentId, long OffsetAlignmentId,  double StationOnBaseline);

        double GetProjectedStationOnOffsetAlignment(long BaselineAlignmentId, object targetEnt, double StationOnBaseline);

        #endregion

        #region C3DManager.FailedToGetOrigin.cs

        bool FailedToGetOrigin();

        #endregion

        #region C3DManager.GetBaselineProperties.cs

        /// <summary>
        /// All arguments are ref, so the caller must assign every variable before the call, even
        /// one it only reads afterwards.
        /// </summary>
        bool GetBaselineProperties(ref string AlignmentName, ref double AlignmentStartStation, ref double AlignmentEndStation,
           ref string ProfileName, ref double ProfileStartStation, ref double ProfileEndStation,
           ref double ProfileMinElevation, ref double ProfileMaxElevation,
           ref string RegionDescription, ref double RegionStartStation, ref double RegionEndStation);

        #endregion

        #region C3DManager.GetCantData.cs

        RailCANTData GetCantData();

        /// <summary>
        /// Overload that takes an explicit alignment id and station.
        /// </summary>
        RailCANTData GetCantData(long BaselineAlignmentId, double StationOnBaseline);

        #endregion

        #region C3DManager.GetCorridorProperties.cs
         
        /// <summary>
        /// Both arguments are ref and must be assigned before the call.
        /// </summary>
        bool GetCorridorProperties(ref string corridorNameValue, ref string corridorDescriptionValue);

        #endregion

        #region C3DManager.IsOnRegion.cs

        bool IsOnFirstRegion();
        
        /// <summary>
        /// Each region test has an overload without a station and one that takes an explicit
        /// station.
        /// </summary>
        bool IsOnFirstRegion(double station);

        bool IsOnLastRegion();

        bool IsOnLastRegion(double station);

        #endregion

        #region C3DManager.GetDwgName.cs

        string GetDwgName();

        #endregion

        #endregion
        
    }
}
