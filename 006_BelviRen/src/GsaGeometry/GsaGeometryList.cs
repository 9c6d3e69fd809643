/*
 * Holds the ordered geometry steps of one subassembly and keeps each step's parent subassembly in
 * line with the parent stored on the list. The Items property is the XML-serialized view. Its
 * getter returns a snapshot array, cut to steps whose GeometryId is at most the regen limit when
 * one is set. Its setter replaces the contents and reparents them. Steps already in the list are
 * reparented when SetParentSubassembly is called. AddItem and SetItemsSource hand each new step
 * whatever parent the list holds at that moment, so setting the parent first gives those steps the
 * right one. GetItemsSource exposes the live list, which skips both the filtering and the
 * reparenting.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Linq;
using MoreLinq;

using SybeTraAppUtils;
using MideLia;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Logical;
using BelviRen.GsaGeometry.Logical.Intellassembly;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.GsaGeometry.Shapes;
using BelviRen.GsaGeometry.Strings;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// A taggable list of geometry steps whose display name reports how many steps it holds.
    /// </summary>
    [Serializable()]
    public class GsaGeometryList : TaggedItemBase
    {
        /// <summary>
        /// Backing store for every step in execution order. Items, GetItem and the display name all
        /// read from it.
        /// </summary>
        private List<GsaGeometryBase> ItemsList;
        /// <summary>
        /// Null until SetParentSubassembly is called. AddItem and SetItemsSource pass on whatever
        /// this holds when they run.
        /// </summary>
        private Subassembly ParentSubassembly;

        /// <summary>
        /// Parameterless constructor of the kind XmlSerializer needs. It seeds an Origin, but
        /// assigning Items clears the list first, so deserialized content replaces that Origin
        /// rather than following it.
        /// </summary>
        public GsaGeometryList() : this(true) { }
         
        /// <summary>
        /// Any negative value means no limit. Otherwise the Items getter hides steps whose
        /// GeometryId is above it.
        /// </summary>
        private int _RegenMaxGeomId = -1;

        /// <summary>
        /// Passing false gives an empty list, as used when the contents will be supplied
        /// separately.
        /// </summary>
        public GsaGeometryList(bool AddOrigin)
        {
            ItemsList = new List<GsaGeometryBase>();

            // add the origin geometry object
            if (AddOrigin)
            {
                // Added first so the Origin precedes every step appended later.
                ItemsList.Add(new Origin());
            }

        }

        /// <summary>
        /// Attaches the list to a subassembly and pushes that parent down to every step currently
        /// held.
        /// </summary>
        public void SetParentSubassembly(Subassembly ParentSubassembly)
        {
            this.ParentSubassembly = ParentSubassembly;
            // Must run after the field is assigned, because the helper compares each step's parent
            // against this field.
            SetItemsParentSubassembly();
        }

        public Subassembly GetParentSubassembly()
        {
            return ParentSubassembly;
        }

        /// <summary>
        /// Each attribute maps an XML element name to a concrete step type, by default the type
        /// name. A step type must be listed here for the serializer to write or read it through
        /// Items. Link and Shape use the explicit element names CreateLink and CreateShape.
        /// IntersectSlopesFromPoints also uses an explicit element name, so files must use that
        /// exact spelling.
        /// </summary>
        [XmlElement(typeof(RPNCalculator))]
        [XmlElement(typeof(SetAttachmentPoint))]
        [XmlElement(typeof(ShapeWithRefPoint))]
        [XmlElement(typeof(SkipIntellassemblyTargets))]
        [XmlElement(typeof(SkipToIntellassemblyTargetByCode))]
        [XmlElement(typeof(And))]
        [XmlElement(typeof(Not))]
        [XmlElement(typeof(ProjectLinkPointsToVertical))]
        [XmlElement(typeof(ShapeFromValidLinks))]
        [XmlElement(typeof(IntellassemblyTargetCount))]
        [XmlElement(typeof(IntellassemblyEvents))]
        [XmlElement(typeof(MinMax))]
        [XmlElement(typeof(InterpolateValue))]
        [XmlElement(typeof(GetSECriticalRegion))]
        [XmlElement(typeof(FilletCurve))]
        [XmlElement(typeof(Comment))]
        [XmlElement(typeof(NormalizeString))]
        [XmlElement(typeof(DeltaElevationByCatenaryCurve))]
        [XmlElement(typeof(InsertBlock))]
        [XmlElement(typeof(ConstrainedCurve))]
        [XmlElement(typeof(RandomNumber))]
        [XmlElement(typeof(SuperelevatedTrack))]
        [XmlElement(typeof(ContactRail))]
        [XmlElement(typeof(IsBoolValueTrue))]
        [XmlElement(typeof(TargetIsSpecified))]
        [XmlElement(typeof(ComplexCurve))]
        [XmlElement(typeof(StructuralLayer))]
        [XmlElement(typeof(IntellassemblyCurrentTargetGroup))]
        [XmlElement(typeof(PostDebugMessage))]
        [XmlElement(typeof(ModifyPoint))]
        [XmlElement(typeof(CompareValues))]
        [XmlElement(typeof(GetCachedValue))]
        [XmlElement(typeof(IntersectFilletCurve))]
        [XmlElement(typeof(ClearCachedOutputParameters))]
        [XmlElement(typeof(SubbaseToSurface))]
        [XmlElement(typeof(IsNaN))]
        [XmlElement(typeof(Dike_CaltransTypeA))]
        [XmlElement(typeof(Dike_CaltransTypeC))]
        [XmlElement(typeof(Dike_CaltransTypeD))]
        [XmlElement(typeof(Dike_CaltransTypeE))]
        [XmlElement(typeof(Dike_CaltransTypeF))]
        [XmlElement(typeof(Curb_CaltransTypeA1_6))]
        [XmlElement(typeof(Curb_CaltransTypeA1_8))]
        [XmlElement(typeof(CalculateVirtualPointBySlopeToSurface))]
        [XmlElement(typeof(StructuralSubLayer))]
        [XmlElement(typeof(GetWorldCoordinates))]
        [XmlElement(typeof(OverrideNullCodes))]
        [XmlElement(typeof(IntersectLinks))]
        [XmlElement(typeof(SampledMultiLink))]
        [XmlElement(typeof(GetSubassemblyName))]
        [XmlElement(typeof(ComplexLinkFromInvokedSubassemblyLinks))]
        [XmlElement(typeof(ComplexLinkFromMarkedPoints))]
        [XmlElement(typeof(ResolveSuperOnTarget))]
        [XmlElement(typeof(ResolveSuperelevatedSlope))]
        [XmlElement(typeof(GetBaselineProperties))]
        [XmlElement(typeof(RepeatNTimes))]
        [XmlElement(typeof(GetRailCantInfo))]
        [XmlElement(typeof(CutFillShapesFromLinksAndSurface))]
        [XmlElement(typeof(RockShatter))]
        [XmlElement(typeof(StripSurfaceCriticalDepth))]
        [XmlElement(typeof(MultiPointLink))]
        [XmlElement(typeof(RestrictValueWithinLimits))]
        [XmlElement(typeof(CutFillShapesFromLinks))]
        [XmlElement(typeof(GenericShapesFromLinks))]
        [XmlElement(typeof(CantedTrack))]
        [XmlElement(typeof(StripSurfaceBetweenPoints))]
        [XmlElement(typeof(OffsetLinkParallel))]
        [XmlElement(typeof(IsDebugModeEnabled))]
        [XmlElement(typeof(GetCorridorProperties))]
        [XmlElement(typeof(SampleSlopeFromSurface))]
        [XmlElement(typeof(ApplySlopeTolerance))]
        [XmlElement(typeof(IsEqualTo))]
        [XmlElement(typeof(PostToLogFile))]
        [XmlElement(typeof(BuildString))]
        [XmlElement(typeof(GetShapeProperties))]
        [XmlElement(typeof(IsFirstStationOnCorridor))]
        [XmlElement(typeof(IsFirstStationOnRegion))]
        [XmlElement(typeof(IsOnFirstRegion))]
        [XmlElement(typeof(IsOnLastRegion))]
        [XmlElement(typeof(IsWithinBounds))]
        [XmlElement(typeof(LinkWithRefPoint))]
        [XmlElement(typeof(LogFileHasEntries))]
        [XmlElement(typeof(Replace))]
        [XmlElement(typeof(HideGeometry))]
        [XmlElement(typeof(GetDwgName))]
        [XmlElement(typeof(IntersectLineWithCircle))]
        [XmlElement(typeof(InsertMidpointOnLink))]
        [XmlElement(typeof(PointOnLink))]
        [XmlElement(typeof(ParsedComplexLink))]
        [XmlElement(typeof(LinkToText))]
        [XmlElement(typeof(MillAndOverlay))]
        [XmlElement(typeof(PointsInSameLocation))]
        [XmlElement(typeof(AbortIntellassembly))]
        [XmlElement(typeof(CombineMultipleStrings))]
        [XmlElement(typeof(ShapeFromValidLinksWithRefPoint))]
        [XmlElement(typeof(IsLicensed))]
        [XmlElement(typeof(Sum))]
        [XmlElement(typeof(SlopeToSurface2))]
        [XmlElement(typeof(PostToCommandHistory))]
        [XmlElement(typeof(Case))]
        [XmlElement(typeof(Conditional))]
        [XmlElement("CreateLink", typeof(Link))]
        [XmlElement("CreateShape", typeof(Shape))]
        [XmlElement(typeof(Daylight))]
        [XmlElement(typeof(DeltaElevationDeltaOffset))]
        [XmlElement(typeof(ElevationDeltaOffset))]
        [XmlElement(typeof(EndOfSurface))]
        [XmlElement(typeof(MarkedPointGet))]
        [XmlElement(typeof(MarkedPointSet))]
        [XmlElement(typeof(NearVertical))]
        [XmlElement(typeof(OffsetDeltaElevation))]
        [XmlElement(typeof(OffsetElevation))]
        [XmlElement(typeof(Origin))]
        [XmlElement(typeof(Rollback))]
        [XmlElement(typeof(SlopeDeltaElevation))]
        [XmlElement(typeof(SlopeDeltaOffset))]
        [XmlElement(typeof(SlopeElevation))]
        [XmlElement(typeof(SlopeOffset))]
        [XmlElement(typeof(Vertical))]
        [XmlElement(typeof(StripSurface))]
        [XmlElement(typeof(MidPoint))]
        [XmlElement(typeof(OffsetOnSurface))]
        [XmlElement(typeof(DeltaOffsetOnSurface))]
        [XmlElement(typeof(InterpolatedPoint))]
        [XmlElement(typeof(IntersectSlopes))]
        [XmlElement(typeof(ModifyVariable))]
        [XmlElement(typeof(ModifyParameter))]
        [XmlElement(typeof(Perpendicular))]
        [XmlElement(typeof(PostErrorEventMessage))]
        [XmlElement(typeof(PostWarningEventMessage))]
        [XmlElement(typeof(Abort))]
        [XmlElement(typeof(TwoPointHeightArcLink))]
        [XmlElement(typeof(TwoPointRadiusArcLink))]
        [XmlElement(typeof(ThreePointArcLink))]
        [XmlElement(typeof(ParabolicLink))]
        [XmlElement(typeof(AngleOffset))]
        [XmlElement(typeof(AngleDeltaOffset))]
        [XmlElement(typeof(AngleElevation))]
        [XmlElement(typeof(AngleDeltaElevation))]
        [XmlElement(typeof(IntersectAngles))]
        [XmlElement(typeof(MergeFlow))]
        [XmlElement("InsersectSlopesFromPoints", typeof(IntersectSlopesFromPoints))]
        [XmlElement(typeof(SlopeToSurface))]
        [XmlElement(typeof(Ditch))]
        [XmlElement(typeof(MergeFlowHighestPoint))]
        [XmlElement(typeof(MergeFlowLowestPoint))]
        [XmlElement(typeof(Pipe))]
        [XmlElement(typeof(AngleDistance))]
        [XmlElement(typeof(SlopeDistance))]
        [XmlElement(typeof(NullifyPath))]
        [XmlElement(typeof(StopProcessingConditional))]
        [XmlElement(typeof(CalculateValue))]
        [XmlElement(typeof(CalculateSlopeBetweenPoints))]
        [XmlElement(typeof(CalculateDistanceBetweenPoints))]
        [XmlElement(typeof(MergeFlowLeftMostPoint))]
        [XmlElement(typeof(MergeFlowRightMostPoint))]
        [XmlElement(typeof(PointExists))]
        [XmlElement(typeof(MarkedPointExists))]
        [XmlElement(typeof(MergeFlowInsideMostPoint))]
        [XmlElement(typeof(MergeFlowOutsideMostPoint))]
        [XmlElement(typeof(BenchedDaylight))]
        [XmlElement(typeof(IntellassemblyOrigin))]
        [XmlElement(typeof(InvokeSubassembly))]
        [XmlElement(typeof(MultiPipeWithBackfill))]
        [XmlElement(typeof(FollowSurface))]
        [XmlElement(typeof(DeltaAngleDistance))]
        [XmlElement(typeof(DeflectionAngleDistance))]
        [XmlElement(typeof(RepeatUntilConditionIsTrue))]
        [XmlElement(typeof(RepeatWhileConditionIsTrue))]
        [XmlElement(typeof(RepeatUntilOutOfTargets))]
        [XmlElement(typeof(SortMultiTargetAtPoint))]
        [XmlElement(typeof(XRecordGet))]
        [XmlElement(typeof(XRecordSet))]
        [XmlElement(typeof(IsLayoutMode))]
        [XmlElement(typeof(IsRightSide))]
        [XmlElement(typeof(IsLeftSide))]
        [XmlElement(typeof(LayoutDeltaElevationDeltaOffset))]
        [XmlElement(typeof(UncreatePoint))]
        [XmlElement(typeof(XRecordGetMultipleToParameters))]
        [XmlElement(typeof(XRecordGetMultipleToVariables))]
        [XmlElement(typeof(XRecordSetMultipleFromParameters))]
        [XmlElement(typeof(XRecordSetMultipleFromVariables))]
        [XmlElement(typeof(CombineStrings))]
        [XmlElement(typeof(GetMarkedPointCoordinates))]
        [XmlElement(typeof(CompareVirtualPointToSurface))]
        [XmlElement(typeof(MultiTargetCount))]
        [XmlElement(typeof(ComplexLinkExtremaByProjectionToSlope))]
        public virtual GsaGeometryBase[] Items
        {
            // Builds a new array on each call, so changes to the returned array do not reach the
            // list.
            get
            {
                // With no limit set, every step is returned in stored order.
                if (_RegenMaxGeomId < 0)
                {
                    return ItemsList.ToArray();
                }
                else
                {
                    // Keeps stored order and drops steps above the limit. For example, with a
                    // limit of 5 and steps with ids 1, 3 and 7, only 1 and 3 are returned.
                    return ItemsList.Where(item => item.GeometryId <= _RegenMaxGeomId).ToArray();
                }
            }
            // Replaces the whole contents, as deserialization does when it assigns the parsed
            // array.
            set
            {
                ItemsList.Clear();
                // A null value leaves the list empty, with no Origin.
                if (value != null)
                {
                    ItemsList.AddRange(value);
                    // Ensures deserialized steps point to this list's parent, if one has been set.
                    SetItemsParentSubassembly();
                }
            }
        }

        /// <summary>
        /// Excluded from XML and write-only, so the limit is a runtime setting that callers set and
        /// reset themselves.
        /// </summary>
        [XmlIgnore()]
        public int RegenMaxGeomId
        {
            set { _RegenMaxGeomId = value; }
        }

        /// <summary>
        /// Removes every step, including the Origin. The stored parent is kept.
        /// </summary>
        public void ClearItems()
        {
            ItemsList.Clear();
        }

        /// <summary>
        /// Pushes the stored parent onto each step that does not already refer to it.
        /// </summary>
        private void SetItemsParentSubassembly()
        {
            // ReferenceEquals tests object identity, so steps already attached to this exact
            // subassembly are skipped.
            foreach (GsaGeometryBase item in ItemsList.Where(item => !ReferenceEquals(item.GetParentSubassembly(), ParentSubassembly)))
            {
                item.SetParentSubassembly(ParentSubassembly);
            }
        }

        /// <summary>
        /// Returns the live list rather than a copy. Edits made through it bypass reparenting and
        /// the regen limit.
        /// </summary>
        public List<GsaGeometryBase> GetItemsSource()
        {
            return ItemsList;
        }

        /// <summary>
        /// Unlike the Items setter, this calls SetParentSubassembly on every step without checking
        /// its current parent. It then stores a new list copied from the source.
        /// </summary>
        public void SetItemsSource(IEnumerable<GsaGeometryBase> src)
        {
            if (src != null)
            {
                // set parent subassembly of each item in the source
                foreach (GsaGeometryBase item in src)
                {
                    item.SetParentSubassembly(ParentSubassembly);
                }

                // ToList makes a separate list, so later changes to the caller's collection do not
                // alter this one.
                ItemsList = src.ToList();
            }
            else
            {
                // A null source resets to a fresh empty list with no Origin.
                ItemsList = null;
                ItemsList = new List<GsaGeometryBase>();
            }
        }

        /// <summary>
        /// Appends at the end, so the step runs after all steps already held.
        /// </summary>
        public void AddItem(GsaGeometryBase value)
        {
            // Set before the add. A null value throws here, before the list changes.
            value.SetParentSubassembly(ParentSubassembly);
            ItemsList.Add(value);
        }

        /// <summary>
        /// Linear search over all stored steps, ignoring the regen limit. When several steps share
        /// an id, the first one in list order is returned. If no step matches, the result is null.
        /// </summary>
        public GsaGeometryBase GetItem(int GeometryId)
        {
            GsaGeometryBase retVal = null;
            foreach (GsaGeometryBase item in ItemsList)
            {
                if (item.GeometryId == GeometryId)
                {
                    retVal = item;
                    break;
                }
            }
            return retVal;
        }

        protected override string GetDisplayName()
        {
            // Shows the resource text followed by the count in parentheses, for example " (4)"
            // after the text for four steps. The count includes steps hidden by the regen limit.
            return string.Format(Resources.Geometry + " ({0})", ItemsList.Count.ToString());
        }
    }
}
