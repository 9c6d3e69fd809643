/*
 * Implements a conditional node that compares a test value with a datum within a tolerance and
 * routes flow into one of four branch points: greater, equal, less, or not-a-number. The branch
 * ids come from PointIdSeed through GetMyPointIds, and the four Id properties read them back by
 * position. GetGeometry lays the branches out as a comb of virtual points and conditional links
 * during assembly creation, and it decides which branches exist by using GetTruePathId or a
 * default index parameter. It stores the chosen branch position in _TruePathIdx, which
 * GetPointLabelText reads to star the active branch, so labels follow the latest GetGeometry call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Logical;
using BelviRen.SaGeometryBase;
using BelviRen.Properties;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.CompareValues)]
    [GeometrySubcategory("Conditions")]
    public class CompareValues : LogicalGeometryBase, IHasConditionalBranches
    {
        //Construction and Destruction
        public CompareValues()
            : base()
        {
            this.PointIdSeed = 9999;
            // The IsGreaterThanPointId setter parses its value into PointIdSeed, so this
            // assignment replaces the 9999 set just above with -1; the other three Id setters
            // ignore their values.
            this.IsGreaterThanPointId = "-1";
            this.IsEqualToPointId = "-1";
            this.IsLessThanPointId = "-1";
            this.LayoutHorizontalSeparation = Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
            this.LayoutVerticalSeparation = Properties.Settings.Default.DefaultConditionalVerticalSeparation.ToString();
            this.LayoutModeDefaultPathIndex = "-1";
            this.TestValue = string.Empty;
            this.DatumValue = string.Empty;
            // With the default tolerance, a difference within 0.00001 of zero selects the equal
            // branch.
            this.ToleranceValue = "0.00001";
            this.ApplyInLayoutMode = "No";
        }

        /// <summary>
        /// Labels are indexed by branch position, in the same greater, equal, less, NaN order that
        /// the Id properties read from the id list.
        /// </summary>
        private string[] MyTestCaseLabels = new string[] { ">", "==", "<", "NaN" };
        /// <summary>
        /// Position of the active branch within GetMyPointIds, or -1 when no branch is singled out;
        /// GetGeometry writes it and GetPointLabelText reads it.
        /// </summary>
        protected int _TruePathIdx = -1;

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode {get;set;}

        [Param("Is Greater Than Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsGreaterThanPointId
        {
            get
            {
                // Reads position 0 of the id list. Setting this property re-seeds all four branch
                // ids, so a value of "200" yields 200 to 203 after any base ids.
                return GetMyPointIds().ElementAt(0);
            }
            set
            {
                this.PointIdSeed = int.Parse(value);
            }
        }

        [Param("Is Equal To Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsEqualToPointId
        {
            get
            {
                return GetMyPointIds().ElementAt(1);
            }
            // The value is derived from the seed, so assigned values are discarded.
            set { }
        }

        [Param("Is Less Than Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsLessThanPointId
        {
            get
            {
                return GetMyPointIds().ElementAt(2);
            }
            set { }
        }

        [Param("Is Not a Number Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsNaNPointId
        {
            get
            {
                return GetMyPointIds().ElementAt(3);
            }
            set { }
        }

        [Param("LayoutVerticalSeparation",ParamAttribute.ParamTypeEnum.LayoutDistance,false,Category="Layout Geometry")]
        public string LayoutVerticalSeparation{get;set;}

        [Param("LayoutHorizontalSeparation",ParamAttribute.ParamTypeEnum.LayoutDistance,false,Category="Layout Geometry")]
        public string LayoutHorizontalSeparation { get; set; }

        [Param("Layout Mode Default Path Index", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Layout Geometry")]
        public string LayoutModeDefaultPathIndex { get; set; }

        [Param("Test Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue,false,Category="Logical Properties")]
        public string TestValue { get; set; }

        [Param("Datum Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue,false,Category="Logical Properties")]
        public string DatumValue { get; set; }

        [Param("Tolerance", ParamAttribute.ParamTypeEnum.ConditionalTolerance, false, Category = "Logical Properties")]
        public string ToleranceValue { get; set; }

       

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.CompareValues;
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> errors = new List<string>();
            var InheritedErrors = base.FindErrors();
            // Missing test or datum expressions are reported before any inherited errors, and
            // whitespace alone counts as missing.
            if (this.TestValue.Trim() == string.Empty)
            {
                errors.Add(Resources.TestValueIsNotSpecified);
            }

            if (this.DatumValue.Trim() == string.Empty)
            {
                errors.Add(Resources.DatumValueIsNotSpecified);
            }
            if ((InheritedErrors != null) && (InheritedErrors.Count() > 0))
            {
                errors.AddRange(InheritedErrors);
            }
            return errors;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Resolves the test, datum and tolerance expressions for the reference point and side,
        /// then returns the point id of the matching branch. For example, test 10.2, datum 10 and
        /// tolerance 0.1 give a Delta of 0.2 &gt; 0.1, so the greater-than id is returned, while a
        /// test of 10.05 falls in the equal band.
        /// </summary>
        private int GetTruePathId(ISaPointBase Origin, SubassemblyRuntimeUtilities SaRtUtils)
        {
            int TruePathId = -1;

            var side = SaRtUtils.GetSide()();
            var baseTestValue = double.NaN;
            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.TestValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out baseTestValue);
            var baseDatumValue = double.NaN;
            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DatumValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out baseDatumValue);
            var baseToleranceValue = 0.0;
            SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.ToleranceValue, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out baseToleranceValue);
            // A negative tolerance is treated as its magnitude, so -0.1 and 0.1 give the same
            // band.
            baseToleranceValue = Math.Abs(baseToleranceValue);
                
            double Delta = baseTestValue - baseDatumValue;
            
            // If either value is NaN after parsing, Delta is NaN, and this check must come first
            // because NaN fails every comparison below.
            if(double.IsNaN(Delta))
            {
                TruePathId = int.Parse(this.IsNaNPointId);
            }
            else if (Delta < -baseToleranceValue)
            {
                TruePathId = int.Parse(this.IsLessThanPointId);
            }
            else if (Delta > baseToleranceValue)
            {
                TruePathId = int.Parse(this.IsGreaterThanPointId);
            }
            else
            {
                TruePathId = int.Parse(this.IsEqualToPointId);
            }
            
            return TruePathId;
        }

       
       


        /// <summary>
        /// Always emits the four branch points, with their placement and Exists flags depending on
        /// Mode, the host, and whether the reference chain is broken; links are built only when the
        /// layout is drawn.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var side = SaRtUtils.GetSide()();
            bool chainbroken = false;
            // chainbroken is set by the reference lookup and drives both branch selection and
            // whether _TruePathIdx survives this call.
            var Origin = SaRtUtils.GetRefPoint()(this.RefPoint,out chainbroken);

            List<ISaPointBase> points = new List<ISaPointBase>();
            List<ISaLinkBase> links = null;
            Shapes = null;
            var LayoutVert = 0.0;
            var LayoutHorz = 0.0;

            // tPoint sits at the fork, and fPoint and lPoint sit at the top and bottom of the
            // vertical trunk; all three are deferred virtual points with Id -1.
            var tPoint = new SaPointBase();
            var fPoint = new SaPointBase();
            var lPoint = new SaPointBase();

            tPoint.GeometryId = this.GeometryId;
            tPoint.SetGeom(this);
            tPoint.IsVirtual = true;
            tPoint.IsDeferred = true;
            tPoint.Id = -1;

            fPoint.GeometryId = this.GeometryId;
            fPoint.SetGeom(this);
            fPoint.IsVirtual = true;
            fPoint.IsDeferred = true;
            fPoint.Id = -1;

            lPoint.GeometryId = this.GeometryId;
            lPoint.SetGeom(this);
            lPoint.IsVirtual = true;
            lPoint.IsDeferred = true;
            lPoint.Id = -1;

            
            var HTDCElevn = 0.0;
            var HTDCElevn_noVert = Origin.Elevation;
            var HTDCOffst_orig = Origin.Offset;
            bool isSaS = SaRtUtils.GetHostIsSaS()();

            var LayoutModeDefaultPathIdx = -1;

            List<string> IdsList = this.GetMyPointIds();
            
          
            // The layout is drawn only during assembly creation, either when the host is SaS and
            // the origin actually exists there, or when the chain is broken.
            if ((Mode == SaMode.AssemblyCreation) && ((isSaS && Origin.ActualExistsForCalcInSaS()) || chainbroken))
            {
                // Collapsed conditionals use zero separation, which stacks every branch point on
                // top of the origin.
                if (!(this.GetParentSubassembly()).CollapseConditionals)
                {
                    SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutVerticalSeparation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out LayoutVert);
                    SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutHorizontalSeparation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out LayoutHorz);
                    // The horizontal separation is mirrored by side, so for side -1 the branches
                    // fan out in the opposite direction.
                    LayoutHorz *= SaRtUtils.GetSide()();
                }
                else
                {
                    LayoutVert = 0.0;
                    LayoutHorz = 0.0;
                }

                // With vertical separation V, the branches sit at origin elevation +1.5V, +0.5V,
                // -0.5V and -1.5V, so V=2 gives +3, +1, -1 and -3. The branches are at offset
                // origin+H, while the fork and trunk are at H/2.
                HTDCElevn = 3.0 * LayoutVert;
                HTDCElevn_noVert = Origin.Elevation + HTDCElevn / 2.0;
                HTDCOffst_orig = (Origin.Offset + LayoutHorz);

                tPoint.FromPoint(Origin.ToPoint() + new Vector(LayoutHorz / 2.0, 0));
                fPoint.FromPoint(Origin.ToPoint() + new Vector(LayoutHorz / 2.0, 3.0 * LayoutVert / 2.0));
                lPoint.FromPoint(Origin.ToPoint() + new Vector(LayoutHorz / 2.0, -3.0 * LayoutVert / 2.0));

                links = new List<ISaLinkBase>();

                // The first link joins the origin to the fork; the second is the vertical trunk
                // from lPoint up to fPoint.
                var link0 = new SaLinkBase();
                link0.GeometryId = this.GeometryId;
                link0.Id = -1;

                link0.P0 = Origin;
                link0.P1 = tPoint;
                link0.LinkType = LinkTypeEnum.Conditional;
                links.Add(link0);

                link0 = null;
                link0 = new SaLinkBase();
                link0.GeometryId = this.GeometryId;
                link0.Id = -1;

                link0.P0 = lPoint;
                link0.P1 = fPoint;
                link0.LinkType = LinkTypeEnum.Conditional;
                links.Add(link0);

                points.Add(tPoint);
                points.Add(fPoint);
                points.Add(lPoint);

                LayoutModeDefaultPathIdx = -1;

                // When ApplyInLayoutMode is set, the evaluated comparison picks a branch point id;
                // otherwise the default index parameter is used.
                if (SaRtUtils.ParseBool()(this.ApplyInLayoutMode,null))
                {
                    LayoutModeDefaultPathIdx = GetTruePathId(Origin, SaRtUtils);
                }
                else if (!(int.TryParse(SaRtUtils.GetParamValue()(this.LayoutModeDefaultPathIndex, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out LayoutModeDefaultPathIdx)))
                {
                    // A failed TryParse leaves 0, so this yields -1, which means no default
                    // branch.
                    LayoutModeDefaultPathIdx -= 1;
                }

                // Converts the chosen value to a position in the id list, giving -1 if it matches
                // no id.
                this._TruePathIdx = IdsList.IndexOf(LayoutModeDefaultPathIdx.ToString());
            }
            else
            {
                LayoutVert = 0.0;
                LayoutHorz = 0.0;
                // When the layout is not drawn, a broken chain still evaluates the comparison to
                // pick the branch.
                if (chainbroken)
                {
                    LayoutModeDefaultPathIdx = GetTruePathId(Origin, SaRtUtils);
                    this._TruePathIdx = IdsList.IndexOf(LayoutModeDefaultPathIdx.ToString());
                }
                
            }
            // An intact chain clears the selection, so every branch label gets an asterisk.
            if (!chainbroken)
            {
                this._TruePathIdx = -1;
            }

            // ConditionalChoice is true when the branch comes from the default index rather than
            // from the evaluated comparison.
            var ConditionalChoice = !SaRtUtils.ParseBool()(this.ApplyInLayoutMode,null);

            for (int i = 0; i < 4; i++)
            {
                // IsLast marks the entry equal to the final id, which serves as the fallback
                // branch and becomes the extrapolation point.
                var IsLast = IdsList.ElementAt(i) == IdsList.Last();
                var point = new SaPointBase();
                point.GeometryId = this.GeometryId;
                point.SetGeom(this);
                point.IsVirtual = true;
                point.Id = int.Parse(IdsList.ElementAt(i));

                if (Mode == SaMode.AssemblyCreation)
                {
                    // Branches step down by LayoutVert from the top of the trunk, keeping the same
                    // offset.
                    point.FromPoint(new Point(HTDCOffst_orig, HTDCElevn_noVert - i * LayoutVert));
                    // In a SaS host every branch exists. Otherwise a branch exists only with a
                    // broken chain, and then either all branches exist when no default is set, or
                    // only the selected one.
                    point.Exists = (isSaS || (chainbroken && ((LayoutModeDefaultPathIdx < 0) || (ConditionalChoice ? (i == LayoutModeDefaultPathIdx) : (int.Parse(IdsList[i]) == LayoutModeDefaultPathIdx)))));
                    // Note that an index from the default-path parameter is matched against a
                    // point id here, while Exists above matches such an index against the loop position.
                    point.SetActualExistsForCalcInSaS(((chainbroken || (isSaS && Origin.ActualExistsForCalcInSaS())) && ((int.Parse(IdsList[i]) == LayoutModeDefaultPathIdx) || ((LayoutModeDefaultPathIdx < 0) && (ConditionalChoice || IsLast)))));
                    // tempPoint sits on the trunk at this branch's elevation and is linked to the
                    // branch point, forming one tooth of the comb.
                    var tempPoint = new SaPointBase();
                    tempPoint.FromPoint(new Point(tPoint.Offset, point.Elevation));
                    tempPoint.Id = -1;
                    tempPoint.GeometryId = this.GeometryId;
                    tempPoint.SetGeom(this);
                    tempPoint.IsVirtual = true;
                    tempPoint.IsDeferred = true;
                    points.Add(tempPoint);

                    // links is null when the layout was not drawn, so the branch and trunk points
                    // are added without connectors.
                    if (links != null)
                    {
                        var link0 = new SaLinkBase();
                        link0.GeometryId = this.GeometryId;
                        link0.Id = -1;

                        link0.P0 = tempPoint;
                        link0.P1 = point;
                        link0.LinkType = LinkTypeEnum.Conditional;
                        links.Add(link0);
                    }

                }
                else
                {
                    // Outside assembly creation, all branches collapse onto the origin. Only the
                    // branch whose id matches the selection exists, or the last branch when
                    // nothing was selected, and only when the chain is broken.
                    point.FromPoint(Origin.ToPoint());
                    if (chainbroken && ((int.Parse(IdsList[i]) == LayoutModeDefaultPathIdx) || ((LayoutModeDefaultPathIdx < 0) && IsLast)))
                    {
                        point.Exists = true;
                    }
                    else
                    {
                        point.Exists = false;
                    }
                }

                // The last branch is typed as an extrapolation point and the others as
                // interpolation points.
                point.PointType = (IsLast ? PointTypeEnum.ExtrapolationPoint : PointTypeEnum.InterpolationPoint);
                points.Add(point);
            }

            Points = points;
            Links = links;
            return true;
        }

       

        [Param("SeedPointId", ParamAttribute.ParamTypeEnum.Ignore)]
        public int PointIdSeed { get; set; }

        public override List<string> GetMyPointIds()
        {
            // Appends four consecutive ids after the base ids, so a seed of 9999 adds 9999, 10000,
            // 10001 and 10002.
            var retObj = base.GetMyPointIds();
            for (int i = 0; i < 4; i++)
            {
                retObj.Add((this.PointIdSeed + i).ToString());
            }
            return retObj;
        }

        public override void SetMyPointIds(int seed)
        {
            this.PointIdSeed=seed;
            base.SetMyPointIds(seed);
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // Renumbering applies only when this seed is at or beyond StartAt. For example, seed
            // 9999 with StartAt 5000 and Offset 100 moves the ids to 10099 to 10102, and the base
            // is then reseeded with the new value.
            if (this.PointIdSeed >= StartAt)
            {
                this.PointIdSeed += Offset;
                base.OffsetPointIds(Offset, StartAt);
                base.SetMyPointIds(this.PointIdSeed); 
            }
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            // Ids that are not in this node's list produce an empty label.
            int IdIdx = GetMyPointIds().IndexOf(Id);
            if (IdIdx >= 0)
            {
                StringBuilder sbLbllTxt = new StringBuilder(); 
                // The asterisk marks the active branch, or every branch when none is singled out,
                // so id 10000 at position 1 with no selection gives "*(10000) ==".
                if ((this._TruePathIdx == -1) || (this._TruePathIdx == IdIdx))
                {
                    sbLbllTxt = sbLbllTxt.Append("*");
                }
                sbLbllTxt = sbLbllTxt.Append("(" + Id + ")");
                string testcaselbl = this.MyTestCaseLabels[IdIdx];

                if (testcaselbl.Trim() != string.Empty)
                {
                    sbLbllTxt = sbLbllTxt.Append(" " + testcaselbl);
                }
                retVal = sbLbllTxt.ToString();
                sbLbllTxt.Length = 0;
                sbLbllTxt = null;
            }

            return retVal;
        }
    }

}
