/*
 * Selects which of several named branches a conditional geometry element follows, by matching the
 * code of the current target against per-branch code lists. It emits one phantom point per branch
 * plus two extra points, one for a blank code and one for an unmatched code. The TargetGroups text
 * is parsed into a dictionary whose enumeration positions serve as branch indices, point-id
 * offsets and label positions, so all three must agree. GetGeometry drives the work: it lays out
 * the points and conditional links, calls GetTruePathIndex to pick the branch, marks the chosen
 * point as existing and writes target code, location and delta values into named variables.
 * Between calls, state is kept on the parent subassembly under this GeometryId: branch predictions
 * and the last known target data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using BelviRen.GsaGeometry.Logical;
using BelviRen.GeomParams;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using SybeTraAppUtils.OSUtils;
using SybeTraAppUtils.Messaging;
using SybeTraAppUtils.DbAccessUtils;
using SybeTraAppUtils.StringUtils;
using SybeTraAppUtils.Conversion;
using TordaVel;

using MoreLinq;

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    /// <summary>
    /// Conditional geometry element whose branch count comes from TargetGroups. With N groups it
    /// owns N+2 numbered points: positions 0 to N-1 are the groups, N is the point chosen for a
    /// blank target code, and N+1 is the point for a code no group matches.
    /// </summary>
    [System.SerializableAttribute()]
    [GeometrySubcategory("Intellassembly")]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IntellassemblyCurrentTargetGroup)]
    [GeometrySubcategory("Conditions")]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.UltimateEdition)]
    public class IntellassemblyCurrentTargetGroup : LogicalGeometryBase, IGeomWithRefPt, IGeomWithRefPoints, IRequiresSetDefaultValuesInEditor,
                                               IHasConditionalBranches
    {
        /// <summary>
        /// Raw TargetGroups text as last assigned; the property setter keeps it paired with
        /// _CodeGroupData.
        /// </summary>
        private string _TargetGroups;
        /// <summary>
        /// Parsed form of TargetGroups: the key is the group's target code, and the value is a
        /// two-element array with [0] the group's codes and [1] the keys of groups predicted to
        /// come next. Branch indices used throughout are positions in this dictionary's enumeration
        /// order, read with ElementAt.
        /// </summary>
        private Dictionary<string, IEnumerable<string>[]> _CodeGroupData;

        /// <summary>
        /// Every string parameter is given a non-null value here, since GetGeometry and
        /// CheckConditionInLayoutMode call Trim, ToLower and StartsWith on them. ApplyInLayoutMode
        /// set to "No" leaves the layout-mode test off.
        /// </summary>
        public IntellassemblyCurrentTargetGroup()
            : base()
        {
            LayoutHorizontalSeparation = "1.0";
            LayoutVerticalSeparation = "1.0";

            LayoutModeCode = string.Empty;
            ApplyInLayoutMode = "No";
            LayoutModeDeltaElevationOut = "0.0";
            LayoutModeDeltaOffsetOut = "1.0";
            LayoutModeNextDeltaElevationOut = "0.0";
            LayoutModeNextDeltaOffsetOut = "2.0";


            NextDeltaElevationFromCurrentHookpointVariableName = string.Empty;
            NextDeltaOffsetFromCurrentHookpointVariableName = string.Empty;
            DeltaElevationFromCurrentHookpointVariableName = string.Empty;
            DeltaOffsetFromCurrentHookpointVariableName = string.Empty;
            ElevationVariableName = string.Empty;
            OffsetVariableName = string.Empty;
            CodeVariableName = string.Empty;
            IndexVariableName = string.Empty;
            // Assigning through the property runs ParseCodeGroups on the empty string. That yields
            // one group with an empty key, one empty code and no predictions, so a fresh instance
            // reports one group and owns three point ids.
            TargetGroups = string.Empty;
            PreviousCodeVariableName = string.Empty;
            NextCodeVariableName = string.Empty;
        }

        /// <summary>
        /// Replaces the constructor's separations of 1.0 with the application's saved defaults,
        /// stored as the text of those settings.
        /// </summary>
        public virtual void SetDefaultValues()
        {
            LayoutHorizontalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
            LayoutVerticalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalVerticalSeparation.ToString();
        }

        /// <summary>
        /// Returns the same type code named in the class's GeometryTypeCode attribute.
        /// </summary>
        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IntellassemblyCurrentTargetGroup;
        }

        /// <summary>
        /// Separation text is evaluated through GetParamValue and parsed as a double only in Prim
        /// mode with conditionals not collapsed. The vertical separation spaces the branch rows;
        /// the horizontal separation sets the column's offset from the reference point and is
        /// multiplied by the side factor.
        /// </summary>
        [Param("LayoutVerticalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutVerticalSeparation { get; set; }

        [Param("LayoutHorizontalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutHorizontalSeparation { get; set; }

        /// <summary>
        /// Expression evaluated in Prim mode by GetTruePathIndex; its result is the code compared
        /// against each group's codes in place of a real target's code.
        /// </summary>
        [Param("Layout Mode Test Code", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Layout Geometry")]
        public string LayoutModeCode { get; set; }

        /// <summary>
        /// The four Layout Mode values feed the posted variables in Prim mode when
        /// ApplyInLayoutMode is on. Each is evaluated and parsed, and if it is empty or not numeric
        /// the posted value stays NaN. Offset values are multiplied by the side factor; elevation
        /// values are not.
        /// </summary>
        [Param("Layout Mode Delta Offset Out", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutModeDeltaOffsetOut { get; set; }

        [Param("Layout Mode Elevation Out", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutModeDeltaElevationOut { get; set; }

        [Param("Layout Mode Next Delta Offset Out", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutModeNextDeltaOffsetOut { get; set; }

        [Param("Layout Mode Next Elevation Out", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutModeNextDeltaElevationOut { get; set; }

        /// <summary>
        /// Only text starting with "y" or "Y" turns the layout-mode test on; see
        /// CheckConditionInLayoutMode.
        /// </summary>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        /// <summary>
        /// Groups are separated by '|' and each is written key:codes;predictions, where codes and
        /// predictions are comma lists. Example: "Ditch:C1,C2;Curb|Curb:K1" gives Ditch with codes
        /// C1 and C2 predicting Curb, and Curb with code K1 and no predictions. Changing this text
        /// changes how many point ids GetMyPointIds returns.
        /// </summary>
        [TriggerUpdateGeomComponentIds]
        [Param("Target Groups", false, false, false, false, new Enumerations.ParamDataTypeEnum[] { Enumerations.ParamDataTypeEnum.String },
            null, Category = "Misc")]
        public string TargetGroups
        {
            get { return _TargetGroups; }
            set
            {
                _TargetGroups = value;
                // Parsing on every set keeps _CodeGroupData in step with the text. The raw value
                // is stored first, so if parsing throws (on a null value, or a repeated key
                // rejected by Dictionary.Add), _TargetGroups holds the new text while
                // _CodeGroupData keeps the old groups.
                _CodeGroupData = ParseCodeGroups(value);
            }
        }

        /// <summary>
        /// Each of these names a variable that GetGeometry writes after choosing a target; an empty
        /// name skips that write. Codes are written as text, numbers as the text of a double, and
        /// values that were not found stay NaN.
        /// </summary>
        [Param("Next Target Code Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NextCodeVariableName { get; set; }

        [Param("Previous Target Code Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string PreviousCodeVariableName { get; set; }

        [Param("Target Code Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CodeVariableName { get; set; }

        [Param("Target Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string OffsetVariableName { get; set; }

        [Param("Target Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ElevationVariableName { get; set; }

        /// <summary>
        /// Receives the chosen branch index: 0 to N-1 for a matching group, N for a blank code and
        /// N+1 for an unmatched code.
        /// </summary>
        [Param("Target Index Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string IndexVariableName { get; set; }

        [Param("Delta Elevation From Current Hook Point Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaElevationFromCurrentHookpointVariableName { get; set; }

        [Param("Delta Offset From Current Hook Point Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaOffsetFromCurrentHookpointVariableName { get; set; }

        [Param("Delta Elevation To Next Target From Current Hook Point Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NextDeltaElevationFromCurrentHookpointVariableName { get; set; }

        [Param("Delta Offset To Next Target From Current Hook Point Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NextDeltaOffsetFromCurrentHookpointVariableName { get; set; }


        /// <summary>
        /// Returns 0 while no groups have been parsed; callers add 2 to this to get the number of
        /// owned points.
        /// </summary>
        private int CodeGroupCount()
        {
            if (_CodeGroupData != null)
                return _CodeGroupData.Count;
            else
                return 0;
        }

        /// <summary>
        /// Builds the key-to-codes dictionary from TargetGroups text, adding groups in the order
        /// they appear in the text.
        /// </summary>
        private Dictionary<string, IEnumerable<string>[]> ParseCodeGroups(string RawValue)
        {
            var RetDict = new Dictionary<string, IEnumerable<string>[]>();

            // String.Split always returns at least one element, so an empty string still yields
            // one empty group and the result is never empty for non-null input.
            var Groups = RawValue.Split("|".ToCharArray());

            foreach(var Group in Groups)
            {
                // Keyval[0] is the key and Keyval.Last() the code part, so a group without ':'
                // uses its whole text as both. With more than one ':' only the text after the last
                // one is read as codes.
                var Keyval = Group.Split(":".ToCharArray());
                var TargetCode = Keyval[0];
                // Codes[0] holds the group's codes and Codes[1] its predicted group keys; anything
                // after a second ';' is dropped. An empty code part gives a single empty code
                // rather than an empty list.
                var Codes = Keyval.Last().Split(";".ToCharArray());
                var Groupcodes = Codes.Count() > 0 ? new List<string>(Codes[0].Split(",".ToCharArray())) : new List<string>();
                var PathPredictions = Codes.Count() > 1 ? new List<string>(Codes[1].Split(",".ToCharArray())) : new List<string>();
                var Value = new List<string>[] { Groupcodes, PathPredictions };
                // Dictionary.Add throws ArgumentException when two groups share a key.
                RetDict.Add(TargetCode, Value);
            }
            return RetDict;
        }
        /// <summary>
        /// Returns the branch to follow: N when the compare code is blank, otherwise the first
        /// matching group index, or N+1 when nothing matches, so the result lines up with the N+2
        /// points. Groups listed in the stored predictions are tested first, in stored order, then
        /// the rest in index order. After a choice, the chosen group's predictions replace the
        /// stored list for the next call.
        /// </summary>
        private int GetTruePathIndex(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            //NOTE: needs to return as many paths as we put in the 
            // code groups string.
            var RetVal = -1;
            // Predictions are group indices saved on the parent subassembly under this GeometryId
            // by the previous call.
            var PathPredictions = GetParentSubassembly().GetIassyCurrentTargetGroupPathPredictions(this.GeometryId).ToList();
            CriticalStationData RefTargCritStatData = null;
            var CodeGroupQtyUnderHeader = CodeGroupCount();
            var CompareCode = string.Empty;
            // Outside Prim mode the compare code is the code of the owner of the baseline record's
            // head. If the record, its head or the owner is missing, the code stays empty and the
            // result is N.
            if (Mode != Enumerations.SaMode.Prim)
            {
                var bl = GetParentSubassembly().GetIntellassemblyBaselineRecord();
                if (bl != null)
                {
                    RefTargCritStatData = bl.Peek(0);
                    if (RefTargCritStatData != null)
                    {
                        var owner = RefTargCritStatData.GetOwner();
                        if (owner != null)
                        {
                            CompareCode = owner.Code;
                        }
                    }
                }
            }
            else
            {
                // In Prim mode the LayoutModeCode expression stands in for a real target,
                // evaluated at the point whose id is the RefPoint property text.
                CompareCode = SaRtUtils.GetParamValue()(this.LayoutModeCode, GetParentSubassembly(),
                                                     SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            }


            // Blank or whitespace-only codes go to the NULL point at index N without any group
            // being tested.
            if(CompareCode.Trim() == string.Empty)
            {
                RetVal = CodeGroupQtyUnderHeader; //phantom target is index [codegroups+1];
            }
            else
            {
                if (PathPredictions.Count > 0)
                {
                    foreach (var PathIndex in PathPredictions)
                    {
                        if (IsMatch(CompareCode, GetGroupCodesAtIndex(PathIndex)))
                        {
                            RetVal = PathIndex;
                            break;
                        }
                    }
                }

                // The fallback scan skips indices already tried from the predictions. Example:
                // with groups Ditch 0, Curb 1 and Walk 2, predictions [1], and code K1 listed only
                // under Walk, group 1 is tested first, then 0 and 2, giving 2.
                if (RetVal < 0)
                {
                    for (int i = 0; i < CodeGroupQtyUnderHeader; i++)
                    {
                        if (!PathPredictions.Contains(i))
                        {
                            if (IsMatch(CompareCode, GetGroupCodesAtIndex(i)))
                            {
                                RetVal = i;
                                break;
                            }
                        }
                    }
                }
                // No match selects the last point, N+1, which is labelled Unknown.
                if (RetVal < 0)
                {
                    RetVal = CodeGroupQtyUnderHeader + 1;
                }
            }

            if (RetVal >= 0)
            {
                // For N and N+1 this lookup is past the end and returns null, and a group without
                // predictions gives an empty list; in both cases the stored predictions are left
                // as they were. Example: choosing Ditch from "Ditch:C1;Curb|Curb:K1" stores [1]
                // for the next call.
                var NextPredictions = GetPathPredictionsAtIndex(RetVal);
                if (NextPredictions != null && NextPredictions.Count() > 0)
                {
                    // Prediction names in the chosen group are group keys. They become positions
                    // in the key order, and names that match no key give -1 and are dropped. The
                    // new indices replace the existing list, and the list is stored back for the
                    // next call.
                    var KeysList = _CodeGroupData.Keys.ToList();
                    PathPredictions = NextPredictions.Select(s =>
                    {
                        return KeysList.IndexOf(s);
                    }).Where(idx=>idx >= 0).Distinct().ToList();
                    
                    GetParentSubassembly().SetIassyCurrentTargetGroupPathPredictions(this.GeometryId, PathPredictions);
                }

            }
            return RetVal;
        }

        /// <summary>
        /// Returns the codes of the group at a position, or null past the end. Any exception from
        /// ElementAt, such as for a negative index, or from a null dictionary also yields null.
        /// </summary>
        private IEnumerable<string> GetGroupCodesAtIndex(int idx)
        {
            IEnumerable<string> RetVal = null;
            try
            {
                RetVal = idx < _CodeGroupData.Count() ? _CodeGroupData.ElementAt(idx).Value[0] : null;

            }
            catch (Exception)
            { }
            return RetVal;
        }

        /// <summary>
        /// Same lookup as GetGroupCodesAtIndex, but returns the group's predicted keys from element
        /// [1].
        /// </summary>
        private IEnumerable<string> GetPathPredictionsAtIndex(int idx)
        {
            IEnumerable<string> RetVal = null;
            try
            {
                RetVal = idx < _CodeGroupData.Count() ? _CodeGroupData.ElementAt(idx).Value[1] : null;
            }
            catch (Exception)
            { }
            return RetVal;
        }



        /// <summary>
        /// Exact, case-sensitive membership test; a null code, or a null or empty code list, never
        /// matches.
        /// </summary>
        private bool IsMatch(string CurrentTargetCode, IEnumerable<string> GroupCodes)
        {
            return GroupCodes != null && CurrentTargetCode != null && GroupCodes.Count() != 0 
                                        && GroupCodes.Contains(CurrentTargetCode);
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Reinterprets a Point's X and Y as a Vector's components.
        /// </summary>
        private Vector VectFromPoint(Point p)
        {
            return new Vector(p.X, p.Y);
        }

        /// <summary>
        /// Returns the numbered branch points, helper points and, when drawn, conditional links,
        /// and writes the chosen index and target values into variables. Prim mode places the rows
        /// as a vertical column beside the reference point, while Sec mode stacks them all on the
        /// reference point. Returns true at its single exit.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Side factor from the runtime; offsets below are multiplied by it, elevations are
            // not.
            var sideMult = SaRtUtils.GetSide()();
            var bTargetRecordFound = false;
            // The local RefPoint is the resolved point and shadows the property, whose text is
            // still read as this.RefPoint and parsed as the point id. bTargetRecordFound is the
            // flag returned with it, and it gates index selection and variable writes below.
            var RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out bTargetRecordFound);
            var RetPoints = new List<ISaPointBase>();
            List<ISaLinkBase> RetLinks = null;
            Shapes = null;
            var LayoutElevSep = 0.0;
            var LayoutOffsetSep = 0.0;
            var TargetIndex = -1;

            // Three helper points with Id -1, virtual and deferred, so they sit outside the
            // numbered ids; in Prim mode they carry the column's connecting spine.
            var PhTopPt = new SaPointBase();
            var PhCenterPt = new SaPointBase();
            var PhBtmPt = new SaPointBase();

            PhTopPt.GeometryId = this.GeometryId;
            PhTopPt.SetGeom(this);
            PhTopPt.IsVirtual = true;
            PhTopPt.IsDeferred = true;
            PhTopPt.Id = -1;

            PhCenterPt.GeometryId = this.GeometryId;
            PhCenterPt.SetGeom(this);
            PhCenterPt.IsVirtual = true;
            PhCenterPt.IsDeferred = true;
            PhCenterPt.Id = -1;

            PhBtmPt.GeometryId = this.GeometryId;
            PhBtmPt.SetGeom(this);
            PhBtmPt.IsVirtual = true;
            PhBtmPt.IsDeferred = true;
            PhBtmPt.Id = -1;

            var ElevationOffsetTop = 0.0;
            // The column position defaults to the reference point, so with zero separations every
            // row lands on it.
            var PhElev = RefPoint.Elevation;
            var PhOffset = RefPoint.Offset;
            var UseIntellassembly = true;

            var HostIsSaSRoot = SaRtUtils.GetHostIsSaS()();

            // Prim mode picks separations in three cases: zero when the host is not the SaS root
            // and no target record was found; evaluated values when conditionals are not
            // collapsed, which also switches UseIntellassembly off so links are drawn; and zero
            // when they are collapsed.
            if (Mode == Enumerations.SaMode.Prim)
            {
                if(!HostIsSaSRoot && !bTargetRecordFound)
                {
                    LayoutOffsetSep = 0;
                    LayoutElevSep = 0;
                }
                else if (!this.GetParentSubassembly().CollapseConditionals)
                {
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutVerticalSeparation, GetParentSubassembly(),
                                                     SaRtUtils.GetPoint(), int.Parse(this.RefPoint), sideMult), out LayoutElevSep);
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutHorizontalSeparation, GetParentSubassembly(),
                                                     SaRtUtils.GetPoint(),int.Parse(this.RefPoint), sideMult), out LayoutOffsetSep);
                    // Only the horizontal separation is multiplied by the side factor.
                    LayoutOffsetSep *= SaRtUtils.GetSide()();
                    UseIntellassembly = false;
                }
                else
                {
                    LayoutElevSep = 0;
                    LayoutOffsetSep = 0;
                }
                

                // The column is centred on the reference elevation. Example: N=3 and vertical
                // separation 1.0 give ElevationOffsetTop 4.0 and PhElev ref+2.0, and the five rows
                // below land at ref+2, +1, 0, -1 and -2.
                ElevationOffsetTop = (CodeGroupCount() + 1) * LayoutElevSep;
                PhElev = RefPoint.Elevation + ElevationOffsetTop / 2.0;
                PhOffset = RefPoint.Offset + LayoutOffsetSep;

                // Helper points sit at half the horizontal separation: one level with the
                // reference point, one at the column's top elevation and one at its bottom,
                // forming a vertical spine.
                PhTopPt.FromPoint(RefPoint.ToPoint() + new Vector(LayoutOffsetSep / 2.0, 0));
                PhCenterPt.FromPoint(RefPoint.ToPoint() + new Vector(LayoutOffsetSep / 2.0, ElevationOffsetTop / 2.0));
                PhBtmPt.FromPoint(RefPoint.ToPoint() + new Vector(LayoutOffsetSep / 2.0, -ElevationOffsetTop / 2.0));
                

                // Links run from the reference point to the spine and along the spine from bottom
                // to top. All are marked Conditional and carry the parent's flow link code.
                if (!UseIntellassembly)
                {
                    RetLinks = new List<ISaLinkBase>();
                    var l = new SaLinkBase()
                    {
                        GeometryId = GeometryId,
                        Id = -1,
                        P0 = RefPoint,
                        P1 = PhTopPt,
                        LinkType = LinkTypeEnum.Conditional,
                        Codes = GetParentSubassembly().FlowLinkCode
                    };
                    RetLinks.Add(l);
                    l = null;

                    l = new SaLinkBase()
                    {
                        GeometryId = GeometryId,
                        Id = -1,
                        P0 = PhBtmPt,
                        P1 = PhCenterPt,
                        LinkType = LinkTypeEnum.Conditional,
                        Codes = GetParentSubassembly().FlowLinkCode
                    };
                    RetLinks.Add(l);
                }

                RetPoints.Add(PhTopPt);
                RetPoints.Add(PhCenterPt);
                RetPoints.Add(PhBtmPt);

                // In Prim mode the branch is chosen only when the layout-mode test is on, a target
                // record was found, and (under an SaS root) the reference point actually exists
                // for calculation; otherwise TargetIndex stays -1.
                if (CheckConditionInLayoutMode())
                {
                    if (bTargetRecordFound && (!HostIsSaSRoot || RefPoint.ActualExistsForCalcInSaS()))
                    {
                        TargetIndex = GetTruePathIndex(Mode, SaRtUtils);
                        if (this.IndexVariableName != string.Empty)
                        {
                            SaRtUtils.SetVariableValue()(this.IndexVariableName, TargetIndex.ToString(),
                                                                    GetParentSubassembly());
                        }
                    }
                }
                
                
                
            }
            else
            {
                // Outside Prim mode there is no layout spacing, and the branch is chosen whenever
                // a target record was found.
                LayoutElevSep = 0;
                LayoutOffsetSep = 0;
                if (bTargetRecordFound)
                {
                    TargetIndex = GetTruePathIndex(Mode, SaRtUtils);
                    if (this.IndexVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(this.IndexVariableName, TargetIndex.ToString(),
                                                                GetParentSubassembly());
                    }
                }
            }
            // GetMyPointIds returns N+2 ids in the same order as this loop, so i is both the
            // branch index and the position of the point id.
            var MyPointIds = GetMyPointIds();
            var SetElevationVariable = false;
            for (int i = 0; i < CodeGroupCount() + 2; i++)
            {
                // Only the last row, index N+1, counts as the bottom point.
                var isBtmPt = (i == (MyPointIds.Count - 1));
                var pt = new SaPointBase();
                pt.GeometryId = GeometryId;
                pt.SetGeom(this);
                pt.IsVirtual = true;
                pt.Id = int.Parse(MyPointIds.ElementAt(i));
                if (Mode == Enumerations.SaMode.Prim)
                {

                    // Row i sits at PhElev minus i times the separation, at the column offset.
                    pt.FromPoint(new Point(PhOffset, PhElev - i * LayoutElevSep));
                    pt.Exists = true; //always exists for calc in GSAS.  It will disappear in GTP via the conditional link back to itself.
                    //Postback to project exists only if an appropriate destination branch is identified.
                    var isOwnerOfRef = new SaPointBase();
                    isOwnerOfRef.FromPoint(new Point(PhTopPt.Offset, pt.Elevation));
                    isOwnerOfRef.Id = -1;
                    isOwnerOfRef.GeometryId = GeometryId;
                    isOwnerOfRef.SetGeom(this);
                    isOwnerOfRef.IsVirtual = true;
                    isOwnerOfRef.IsDeferred = true;                 
                    RetPoints.Add(isOwnerOfRef);

                    if (!UseIntellassembly)
                    {
                        var l = new SaLinkBase()
                        {

                            GeometryId = GeometryId,
                            Id = -1,
                            P0 = isOwnerOfRef,
                            P1 = pt,
                            LinkType = LinkTypeEnum.Conditional,
                            Codes = GetParentSubassembly().FlowLinkCode
                        };
                        RetLinks.Add(l);
                    }
                    
                }
                // Existence is decided here in Sec mode, or when the same layout-mode and host
                // conditions that allowed choosing the branch hold.
                if ((Mode == Enumerations.SaMode.Sec || (CheckConditionInLayoutMode() && bTargetRecordFound!=false
                     && (!HostIsSaSRoot || RefPoint.ActualExistsForCalcInSaS()))))
                {
                    if(Mode == Enumerations.SaMode.Sec)
                    {
                        // In Sec mode every row collapses onto the reference point, so only
                        // existence tells the rows apart.
                        pt.FromPoint(RefPoint.ToPoint());
                    }
                    if (bTargetRecordFound)
                    {
                        // The chosen row exists and is marked as actually existing for
                        // calculation; if TargetIndex is negative, the bottom row takes that role.
                        // Choosing the bottom row also sets SetElevationVariable, which later
                        // stops the previous-target data from being overwritten.
                        if (i == TargetIndex || (TargetIndex < 0 && isBtmPt == true))
                        {
                            pt.Exists = true;
                            pt.SetActualExistsForCalcInSaS(true);
                            if (isBtmPt == true)
                            {
                                SetElevationVariable = true;
                            }
                        }
                        else
                        {
                            // Rows not chosen still exist in Prim mode but are flagged as not
                            // existing for calculation; in other modes they do not exist.
                            if (Mode == Enumerations.SaMode.Prim)
                            {
                                //The primary recipient of the conditional elevation flow:
                                pt.SetActualExistsForCalcInSaS(false);
                                pt.Exists = true;
                            }
                            else
                            {
                                //the secondary recipients in GTP:
                                pt.Exists = false;
                            }
                        }

                    }
                    else
                    {
                        // Without a target record no row is chosen, and every row gets the same
                        // Prim versus other-mode treatment as a row not chosen.
                        if (Mode == Enumerations.SaMode.Prim)
                        {
                            pt.SetActualExistsForCalcInSaS(false);
                            pt.Exists = true;
                        }
                        else
                        {
                            pt.Exists = false;
                        }
                    }

                }
                else if (Mode == Enumerations.SaMode.Prim && !bTargetRecordFound && !SaRtUtils.GetHostIsSaS()()) //if Pline which has this thing isn't found, allow it to exist in prim and be offline, to provide some kind of baseline reference for thing.
                {
                    pt.SetActualExistsForCalcInSaS(false);
                    pt.Exists = false;
                }
                
                
                // The bottom row is typed PhantomBottom and all others are typed Phantom.
                pt.PointType = isBtmPt ? BelviRen.SaGeometryBase.PointTypeEnum.PhantomBottom : PointTypeEnum.Phantom;
                RetPoints.Add(pt);
            }

            // Variables are written only with a target record, or under an SaS root whose
            // reference point actually exists for calculation. Even then, they are written only
            // outside Prim mode or with the layout-mode test on.
            if (bTargetRecordFound || (HostIsSaSRoot && RefPoint.ActualExistsForCalcInSaS()))
            {

                if (Mode != Enumerations.SaMode.Prim || CheckConditionInLayoutMode())
                {
                    // Values start as NaN and codes as empty strings, so anything not found is
                    // written as the text of double.NaN or as an empty string.
                    var CurrentTargetElevation = double.NaN;
                    var CurrentTargetOffset = double.NaN;
                    var DeltaElevation = double.NaN;
                    var DeltaOffset = double.NaN;
                    var NextDeltaElevation = double.NaN;
                    var NextDeltaOffset = double.NaN;
                    var CurrentTargetCode = string.Empty;
                    var PrevTargetCode = string.Empty;
                    var NextTargetCode = string.Empty;

                    if (Mode != Enumerations.SaMode.Prim)
                    {
                        // Outside Prim mode, values come from the baseline record: Peek(0) is the
                        // current target and Peek(1) the next one. A missing record leaves every
                        // value at its not-found default.
                        var bl = this.GetParentSubassembly().GetIntellassemblyBaselineRecord();
                        if (bl != null)
                        {
                            var RefTargCritStatData = bl.Peek(0);

                            // Last known target data, kept on the parent subassembly under this
                            // GeometryId, supplies the previous code.
                            var PrevTargCritStatData = GetParentSubassembly().GetIassyPrevKnownTargetData(this.GeometryId);

                            if (RefTargCritStatData != null)
                            {
                                var owner = RefTargCritStatData.GetOwner();
                                if (owner != null)
                                {
                                    if (this.PreviousCodeVariableName.Trim() != null)
                                    {
                                        var prevOwner = (PrevTargCritStatData == null ? null : PrevTargCritStatData.GetOwner());
                                        PrevTargetCode = prevOwner == null ? string.Empty : prevOwner.Code;
                                    }

                                    // With no next record the next code is empty, and the next
                                    // deltas equal the current ones because nextTargLoc falls back
                                    // to curTargLoc.
                                    var NextRefTargetRecord = bl.Peek(1);
                                    var NextTargOwner = NextRefTargetRecord == null ? null : NextRefTargetRecord.GetOwner();
                                    {
                                        
                                        if (this.NextCodeVariableName.Trim() != null)
                                        {
                                            NextTargetCode = NextTargOwner == null ? string.Empty :
                                                             NextTargOwner.Code;
                                        }
                                    }
                                    
                                    // Locations are (offset to baseline, elevation) vectors, and
                                    // deltas are measured from the origin. Example: origin (5,
                                    // 100), target (12, 103) and side factor -1 give offset -12,
                                    // elevation 103, delta offset -7 and delta elevation 3.
                                    var origin = SaRtUtils.GetOriginRelativeToBaseline()();
                                    var curTargLoc = new Vector(RefTargCritStatData.OffsetToBaseline,
                                                                RefTargCritStatData.Elevation);
                                    var curTargLocRelOrigin = curTargLoc - origin;

                                    var nextTargLoc = NextRefTargetRecord == null ? curTargLoc :
                                                      new Vector(NextRefTargetRecord.OffsetToBaseline,
                                                                 NextRefTargetRecord.Elevation);
                                    var nextTargLocRelOrigin = nextTargLoc - origin;

                                    CurrentTargetElevation = curTargLoc.Y;
                                    CurrentTargetOffset = curTargLoc.X;
                                    DeltaElevation = curTargLocRelOrigin.Y;
                                    DeltaOffset = curTargLocRelOrigin.X;
                                    CurrentTargetCode = owner.Code;

                                    CurrentTargetOffset = sideMult * curTargLoc.X;
                                    DeltaOffset = sideMult * curTargLocRelOrigin.X;

                                    NextDeltaOffset = sideMult * nextTargLocRelOrigin.X;
                                    NextDeltaElevation = nextTargLocRelOrigin.Y;

                                }
                            }
                            else
                            {
                                if (this.PreviousCodeVariableName.Trim() != null)
                                {
                                    var prevOwner = (PrevTargCritStatData == null ? null : PrevTargCritStatData.GetOwner());
                                    PrevTargetCode = prevOwner == null ? string.Empty : prevOwner.Code;
                                }
                                NextTargetCode = string.Empty;

                            }
                            // The stored previous-target data is replaced with the current head
                            // record, even when that is null. The exception is when the bottom row
                            // was chosen, which keeps the earlier stored value.
                            if (!SetElevationVariable) //This is the subsequent round in the primary mode.  Need to preserve the value on the first round.
                            {
                                this.GetParentSubassembly().SetIassyPrevKnownTargetData(GeometryId, RefTargCritStatData); //Preserve the previous destination targeted
                            }



                        }
                    }
                    else
                    {
                        // In Prim mode the Layout Mode parameters stand in for target data,
                        // evaluated at the reference point's id. Example: reference offset 10,
                        // side factor -1 and Delta Offset Out 1.0 give DeltaOffset -1 and
                        // CurrentTargetOffset 9. The codes stay empty on this path.
                        var seedPh = int.Parse(this.RefPoint);
                        var curVal = double.NaN;
                        if (this.LayoutModeDeltaElevationOut != string.Empty 
                            &&  ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutModeDeltaElevationOut,
                                                                                    this.GetParentSubassembly(),
                                                                                    SaRtUtils.GetPoint(), seedPh, sideMult), out curVal))
                        {
                            DeltaElevation = curVal;
                            CurrentTargetElevation = RefPoint.Elevation + DeltaElevation;
                        }

                        curVal = double.NaN;
                        if (this.LayoutModeDeltaOffsetOut != string.Empty
                            && ConversionUtils.TryParseDouble(
                            SaRtUtils.GetParamValue()(this.LayoutModeDeltaOffsetOut, this.GetParentSubassembly(),
                                                      SaRtUtils.GetPoint(), seedPh, sideMult), out curVal))
                        {
                            DeltaOffset = sideMult * curVal;
                            CurrentTargetOffset = RefPoint.Offset + DeltaOffset;
                        }

                        curVal = double.NaN;
                        if (this.LayoutModeNextDeltaElevationOut != string.Empty
                            && ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutModeNextDeltaElevationOut,
                                                                                    this.GetParentSubassembly(),
                                                                                    SaRtUtils.GetPoint(), seedPh, sideMult), out curVal))
                        {
                            NextDeltaElevation = curVal;
                        }

                        curVal = double.NaN;
                        if (this.LayoutModeNextDeltaOffsetOut != string.Empty &&
                            ConversionUtils.TryParseDouble(
                                SaRtUtils.GetParamValue()(this.LayoutModeNextDeltaOffsetOut, this.GetParentSubassembly(),
                                                          SaRtUtils.GetPoint(), seedPh, sideMult), out curVal))
                        {

                            NextDeltaOffset = sideMult * curVal;
                        }
                    }

                    // Each write happens only when its variable name is non-empty, and passes the
                    // default ToString text of the value.
                    if (ElevationVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(ElevationVariableName, CurrentTargetElevation.ToString(),
                                                            GetParentSubassembly());
                    }
                    if (DeltaElevationFromCurrentHookpointVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(DeltaElevationFromCurrentHookpointVariableName, DeltaElevation.ToString(),
                                                            GetParentSubassembly());
                    }
                    if (NextDeltaElevationFromCurrentHookpointVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(NextDeltaElevationFromCurrentHookpointVariableName, NextDeltaElevation.ToString(),
                                                            GetParentSubassembly());
                    }

                    if (OffsetVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(OffsetVariableName, CurrentTargetOffset.ToString(),
                                                            GetParentSubassembly());
                    }

                    if (DeltaOffsetFromCurrentHookpointVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(DeltaOffsetFromCurrentHookpointVariableName, DeltaOffset.ToString(),
                                                            GetParentSubassembly());
                    }

                    if (NextDeltaOffsetFromCurrentHookpointVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(NextDeltaOffsetFromCurrentHookpointVariableName, NextDeltaOffset.ToString(),
                                                            GetParentSubassembly());
                    }

                    if (CodeVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(this.CodeVariableName, CurrentTargetCode,
                                                            GetParentSubassembly());
                    }

                    if (this.PreviousCodeVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(this.PreviousCodeVariableName, PrevTargetCode,
                                                                GetParentSubassembly());
                    }

                    if (this.NextCodeVariableName != string.Empty)
                    {
                        SaRtUtils.SetVariableValue()(this.NextCodeVariableName, NextTargetCode,
                                                                GetParentSubassembly());
                    }
                }
            }


            // Points holds the numbered rows, plus the helper and junction points in Prim mode;
            // Links stays null unless Prim mode drew the column with links.
            Points = RetPoints;
            Links = RetLinks;
            return true;
        }

        /// <summary>
        /// True for any value whose lower-case form starts with "y", such as Yes or Y; No and empty
        /// text give false.
        /// </summary>
        protected bool CheckConditionInLayoutMode()
        {
            return this.ApplyInLayoutMode.ToLower().StartsWith("y");
        }

        /// <summary>
        /// Ids run from PointIdSeed to PointIdSeed+N+1 as strings. Example: seed 20 and three
        /// groups give 20 through 24, with 23 the NULL point and 24 the Unknown point.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            var RetVal = new List<string>();

            for (int i = 0; i < CodeGroupCount() + 2; i++)
            {
                RetVal.Add((PointIdSeed + i).ToString());
            }

            return RetVal;
        }

        /// <summary>
        /// First of this element's consecutive point ids.
        /// </summary>
        [Param("SeedPointId", ParamAttribute.ParamTypeEnum.Ignore)]
        public int PointIdSeed { get; set; }

        public override void SetMyPointIds(int seed)
        {
            this.PointIdSeed = seed;
        }

        /// <summary>
        /// Shifts the whole id block only when it starts at or after StartAt. Example: seed 20,
        /// StartAt 15 and Offset 5 give 25, while seed 10 stays unchanged.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            if (this.PointIdSeed >= StartAt)
            {
                this.SetMyPointIds(PointIdSeed + Offset);
            }
        }

        public override bool UseGetLabelText()
        {
            return true;
        }
        /// <summary>
        /// Labels each point by its position in GetMyPointIds: the last is Unknown, the second to
        /// last is NULL, and the others show their group key. Example: seed 20 with groups Ditch,
        /// Curb and Walk gives "(21) Curb", "23) Target is NULL" and "24) Target is Unknown"; an id
        /// not owned here gives "Err!".
        /// </summary>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            var RetVal = string.Empty;
            var mypts = GetMyPointIds();
            if (Id == mypts.Last())
            {
                RetVal = string.Format("{0}) Target is Unknown", mypts.Last().ToString());
            }
            else if (Id == mypts.ElementAt(mypts.Count - 2))
            {

                RetVal = string.Format("{0}) Target is NULL", mypts.ElementAt(mypts.Count - 2).ToString());
            }
            else
            {
                var g = mypts.IndexOf(Id);
                RetVal = g < 0 || g >= _CodeGroupData.Count ? "Err!" :
                    string.Format("({0}) {1}", Id, _CodeGroupData.Keys.ElementAt(g));

            }

            return RetVal;
        }
    }
}
