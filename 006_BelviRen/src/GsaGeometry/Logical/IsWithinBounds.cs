/*
 * Routes flow into one of four branches by comparing a resolved test value with a lower and an
 * upper bound, using a tolerance and a choice of inclusive or strict comparison at each end. The
 * branch points take consecutive ids counted from PointIdSeed, in the order within, below, above
 * and NaN, and their labels come from MyTestCaseLabels by the same position. GetGeometry builds
 * the branch points, plus connecting links in construction layout, and calls GetTruePathId to pick
 * the selected id. It stores that id's position in _TruePathIdx, which GetPointLabelText reads to
 * star the chosen label, so labels reflect a selection only after GetGeometry has run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Linq.Expressions;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Flow Path Selection Array - General case, with Tolerance and User Choice of "need not" strictly exceed or be strictly smaller than a bound.
    /// </summary>
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.IsWithinBounds)]
    [GeometrySubcategory("Conditions")]
    [Serializable]
    public class IsWithinBounds : LogicalGeometryBase, IHasConditionalBranches
    {
        /// <summary>
        /// *Convenience* array to hold the Labels from MyPointIDs.
        /// </summary>
        private string[] MyTestCaseLabels = new string[] { "OK", "<<", ">>", "NaN" };

        /// <summary>
        /// Position of the selected branch within GetMyPointIds, or -1 when none is selected.
        /// GetGeometry writes it and GetPointLabelText reads it, where -1 puts a star on every
        /// label.
        /// </summary>
        protected int _TruePathIdx = -1;

        /// <summary>
        /// Defaults: layout evaluation on, both bounds inclusive, no default path, blank test value
        /// and bounds (which FindErrors reports), and a small tolerance.
        /// </summary>
        public IsWithinBounds()
        {
            this.ApplyInLayoutMode = "Yes";
            this.LowerBoundIsInclusive = "Yes";
            this.UpperBoundIsInclusive = "Yes";
            // Goes through the property setter, so this assigns PointIdSeed = -1 rather than
            // storing a string.
            this.IsWithinBoundsPointId = "-1";
            this.LayoutHorizontalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
            this.LayoutVerticalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalVerticalSeparation.ToString();
            this.LayoutModeDefaultPathIndex = "-1"; // Null for pathIndex = -1
            this.TestValue = string.Empty;
            this.LowerBoundDatumValue = string.Empty;
            this.UpperBoundDatumValue = string.Empty;
            // Only a default; GetTruePathId takes the absolute value of whatever this resolves to.
            this.ToleranceValue = "0.00001";
        }

        /// <summary>
        /// When yes, construction layout computes the branch from the values; when no,
        /// LayoutModeDefaultPathIndex chooses it, and the same flag drives isDefaultPathCase in
        /// GetGeometry.
        /// </summary>
        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }

        [Param("Lower Bound is Inclusive", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string LowerBoundIsInclusive { get; set; }

        [Param("Upper Bound is Inclusive", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string UpperBoundIsInclusive { get; set; }

        [Param("Is Within Bounds Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsWithinBoundsPointId
        {
            get
            {
                return GetMyPointIds().ElementAt(0); // NB: This one will have the Seed in it.
            }
            set
            {
                // Assigning this id re-seeds all four branch ids, since the other three are
                // derived from PointIdSeed.
                PointIdSeed = int.Parse(value);
            }
        }

        [Param("Is Below Minimum Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsBelowMinimumPointId
        {
            get
            {
                return GetMyPointIds().ElementAt(1);
            }
            // The setter discards its value; this id is always PointIdSeed-derived, and the same
            // holds for the next two ids.
            set { }
        }

        [Param("Is Above Maximum Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string IsAboveMaximumPointId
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

        [Param("LayoutVerticalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutVerticalSeparation { get; set; }

        [Param("LayoutHorizontalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutHorizontalSeparation { get; set; }

        /// <summary>
        /// Read only when ApplyInLayoutMode is no. It names a point id, not a position, and both -1
        /// and an unparseable value mean that no path is selected.
        /// </summary>
        [Param("Layout Mode Default Path Index", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Layout Geometry")]
        public string LayoutModeDefaultPathIndex { get; set; }

        [Param("Test Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue, false, Category = "Logical Properties")]
        public string TestValue { get; set; }

        [Param("Lower Boundary Datum Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue, false, Category = "Logical Properties")]
        public string LowerBoundDatumValue { get; set; }

        [Param("Upper Boundary Datum Value", ParamAttribute.ParamTypeEnum.ConditionalTestValue, false, Category = "Logical Properties")]
        public string UpperBoundDatumValue { get; set; }
        
        /// <summary>
        /// Resolved like the other values, then made non-negative before use.
        /// </summary>
        [Param("Tolerance", ParamAttribute.ParamTypeEnum.ConditionalTolerance, false, Category = "Logical Properties")]
        public string ToleranceValue { get; set; }

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.IsWithinBounds;
        }

        /// <summary>
        /// Adds one message for each blank test value, lower bound and upper bound, then appends
        /// the base errors after them. Both bounds use the same resource string, so two blank
        /// bounds give that message twice.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> S = new List<string>();

            IEnumerable<string> b = base.FindErrors();
            
            if (this.TestValue.Trim() == string.Empty)
            { 
                S.Add(BelviRen.Properties.Resources.TestValueIsNotSpecified); 
            }
            if (this.LowerBoundDatumValue.Trim() == string.Empty)
            { 
                S.Add(BelviRen.Properties.Resources.DatumValueIsNotSpecified); 
            }

            if (this.UpperBoundDatumValue.Trim() == string.Empty)
            { 
                S.Add(BelviRen.Properties.Resources.DatumValueIsNotSpecified); 
            }

            if (b != null && b.Count() > 0) S.AddRange(b);
            return S;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Resolves each parameter string through GetParamValue at the current point and side,
        /// parses it to a double, and maps the comparison outcome to one of the four branch ids,
        /// returned as an int. Origin is not used; every lookup uses SaRtUtils.GetPoint() and
        /// RefPoint instead.
        /// </summary>
        private int GetTruePathId(BelviRen.SaGeometryBase.ISaPointBase Origin, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            int I = -1;
            
            double AtSide = SaRtUtils.GetSide().Invoke();


            double K = double.NaN;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.TestValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out K);

            double L = double.NaN;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.LowerBoundDatumValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out L);
            
            double U = double.NaN;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.UpperBoundDatumValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out U);
            
            double T = 0.0;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.ToleranceValue, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out T);
            // Absolute value makes a tolerance of -0.001 act like 0.001, so the tolerance band
            // never reverses direction.
            T = Math.Abs(T);

            // LowerBoundIsInclusive picks the form of gtTest (the test value lies above the lower
            // bound), and UpperBoundIsInclusive picks the form of ltTest (the test value lies
            // below the upper bound).
            bool ltEq = SaRtUtils.ParseBool().Invoke(SaRtUtils.GetParamValue().Invoke(this.LowerBoundIsInclusive, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), null);
            bool gtEq = SaRtUtils.ParseBool().Invoke(SaRtUtils.GetParamValue().Invoke(this.UpperBoundIsInclusive, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), null);
        
            bool gtTest = false, ltTest = false;
            // These differences are measured from the test value to each bound; the comparisons
            // below check them against ±T.
            double tGtMinusL = K - L;
            double tLtMinusU = K - U;

            bool isNaN = false;

            // A difference is NaN when K, L or U is NaN, or when K and a bound are the same
            // infinity; that case goes straight to the NaN branch without any comparison.
            if (double.IsNaN(tGtMinusL) || double.IsNaN(tLtMinusU))
            {
                isNaN = true;
            }
            else
            {
                // Example with L=10, T=0.00001: K=10 passes when inclusive, while K must exceed
                // 10.00001 when not.
                if (ltEq) gtTest = ((tGtMinusL >= -T));  // NEED NOT STRICTLY EXCEED the Bound. Tolerance applies ONLY to excess
                else gtTest = (tGtMinusL > T)          ;  // STRICTLY exceed the Bound. Tolerance applies ONLY to excess

                // Example with U=20, T=0.00001: K=20 passes when inclusive; when not, the test
                // value must sit more than T below the upper bound.
                if (gtEq) ltTest = ((tLtMinusU <= T)); // NEED NOT STRICTLY BE SMALLER than the Bound. Tolerance applies ONLY to excess
                else ltTest = ((tLtMinusU < -T))       ; // STRICTLY BE SMALLER than the Bound. Tolerance applies ONLY to excess

            }

            // Precedence: NaN first, then both tests (within), then ltTest alone, meaning K fell
            // below the lower bound, then gtTest alone, meaning K rose above the upper bound.
            // Neither test can hold with inverted bounds: for L=20, U=10 and K=15, 15 >= 20-T and
            // 15 <= 10+T both fail, so the NaN id is returned as well.
            if (isNaN) 
            {
                I = int.Parse(this.IsNaNPointId);
            }
            else if (ltTest && gtTest) 
            {
                I =  int.Parse(this.IsWithinBoundsPointId);
            }
            else if (ltTest) 
            {
                I = int.Parse(this.IsBelowMinimumPointId);
            }
            else if (gtTest) 
            {
                I =  int.Parse(this.IsAboveMaximumPointId);
            }
            else
            {
                I = int.Parse(this.IsNaNPointId);
            }
         
            return I;
        }

        /// <summary>
        /// In Construction mode with a usable reference point, lays out a branching diagram: three
        /// split points, a link from the reference point to the middle split, a vertical link
        /// joining the outer splits, and four stacked branch points, each linked from a stub at the
        /// split column. In other cases all four branch points sit at the reference point. As a
        /// side effect, it records the selected position in _TruePathIdx. It always returns true.
        /// </summary>
        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            double AtSide = SaRtUtils.GetSide().Invoke();

            bool pRefPointWasFound = false;
            BelviRen.SaGeometryBase.ISaPointBase pRefPoint = SaRtUtils.GetRefPoint().Invoke(this.RefPoint, out pRefPointWasFound);
            
            var geomPoints = new List<BelviRen.SaGeometryBase.ISaPointBase>();
            var geomLinks = default(List<BelviRen.SaGeometryBase.ISaLinkBase>); // We'll allocate this one only if we actually need to. Not needed in Reference Mode.
            Shapes = null;                                                         // IsWithinBounds doesn't have any Shapes.


            double odeltaX, odeltaY;
            int trueId = -1;

            // The three split points form the Z-shaped junction: A is level with the reference
            // point, B is above it and C below it by half the stack height, all at half the
            // horizontal separation. Each is virtual and deferred, with Id -1.
            BelviRen.SaGeometryBase.SaPointBase subSplitA = new BelviRen.SaGeometryBase.SaPointBase();         // for doing the branching art.
            BelviRen.SaGeometryBase.SaPointBase subSplitB = new BelviRen.SaGeometryBase.SaPointBase();         // for doing the branching art.
            BelviRen.SaGeometryBase.SaPointBase subSplitC = new BelviRen.SaGeometryBase.SaPointBase();         // for doing the branching art.

            subSplitA.GeometryId = GeometryId;
            subSplitA.SetGeom(this);
            subSplitA.IsVirtual = true;
            subSplitA.IsDeferred = true;
            subSplitA.Id = -1;

            subSplitB.GeometryId = GeometryId;
            subSplitB.SetGeom(this);
            subSplitB.IsVirtual = true;
            subSplitB.IsDeferred = true;
            subSplitB.Id = -1;

            subSplitC.GeometryId = GeometryId;
            subSplitC.SetGeom(this);
            subSplitC.IsVirtual = true;
            subSplitC.IsDeferred = true;
            subSplitC.Id = -1;

            // These defaults leave the branch points at the reference point whenever no layout
            // spacing applies.
            double pIsWithinBoundsNVP3D = 0.0;
            double pIsWithinBoundsElevation = pRefPoint.Elevation;
            double pIsWithinBoundsOffset = pRefPoint.Offset;

            bool hostIsSaS = SaRtUtils.GetHostIsSaS().Invoke();


            List<string> myPointIds = this.GetMyPointIds();

            if (Mode == Enumerations.SaMode.Construction)
            { 
                // Branching layout needs either a found reference point or, on an SaS host, a
                // reference point that exists for calculation in SaS.
                if ((hostIsSaS && pRefPoint.ActualExistsForCalcInSaS()) 
                || (pRefPointWasFound))
                {
                    // Branching time. We will try to lay this out logically.
                    if (!(GetParentSubassembly().CollapseConditionals))
                    {
                        CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.LayoutVerticalSeparation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out odeltaY);
                        CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.LayoutHorizontalSeparation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out odeltaX);
                        // Multiplying by the side value reverses the horizontal direction when the
                        // side is negative.
                        odeltaX *= SaRtUtils.GetSide().Invoke();
                    }
                    else
                    {
                        odeltaY = 0.0;
                        odeltaX = 0.0;
                    }

                    // Example: odeltaY=1, odeltaX=2 and side 1 give a stack height of 3, so A lies
                    // at (+1, 0), B at (+1, +1.5) and C at (+1, -1.5). The branch points lie at
                    // offset +2 and elevations +1.5, +0.5, -0.5 and -1.5, so the stack spans
                    // exactly from C to B.
                    pIsWithinBoundsNVP3D = 3 * odeltaY;
                    pIsWithinBoundsElevation = pRefPoint.Elevation + (pIsWithinBoundsNVP3D / 2.0);
                    pIsWithinBoundsOffset = pRefPoint.Offset + odeltaX;

                    subSplitA.FromPoint(pRefPoint.ToPoint() + new System.Windows.Vector(odeltaX/2.0, 0.0));
                    subSplitB.FromPoint(pRefPoint.ToPoint() + new System.Windows.Vector(odeltaX/2.0, pIsWithinBoundsNVP3D/2.0));
                    subSplitC.FromPoint(pRefPoint.ToPoint() + new System.Windows.Vector(odeltaX/2.0, - pIsWithinBoundsNVP3D/2.0));


                    // Links are allocated only here, so any other path returns null Links.
                    geomLinks = new List<BelviRen.SaGeometryBase.ISaLinkBase>();
                    BelviRen.SaGeometryBase.SaLinkBase SubSplitP0toSplitA = new BelviRen.SaGeometryBase.SaLinkBase();
                    SubSplitP0toSplitA.GeometryId = GeometryId;
                    SubSplitP0toSplitA.Id = -1;
                    SubSplitP0toSplitA.P0 = pRefPoint;
                    SubSplitP0toSplitA.P1 = subSplitA;
                    SubSplitP0toSplitA.LinkType = BelviRen.SaGeometryBase.LinkTypeEnum.Conditional;
                    geomLinks.Add(SubSplitP0toSplitA);
                    SubSplitP0toSplitA = null;

                    SubSplitP0toSplitA = new BelviRen.SaGeometryBase.SaLinkBase();
                    SubSplitP0toSplitA.GeometryId = GeometryId;
                    SubSplitP0toSplitA.Id = -1;
                    SubSplitP0toSplitA.P0 = subSplitC; // This ordering is important, for a Z-junction branch
                    SubSplitP0toSplitA.P1 = subSplitB;  // which is what we're building here.
                    SubSplitP0toSplitA.LinkType = BelviRen.SaGeometryBase.LinkTypeEnum.Conditional;
                    geomLinks.Add(SubSplitP0toSplitA);

                    geomPoints.Add(subSplitA);
                    geomPoints.Add(subSplitB);
                    geomPoints.Add(subSplitC);

                    trueId = -1;

                    // With ApplyInLayoutMode set to yes, the branch is computed from the values.
                    // Otherwise the resolved LayoutModeDefaultPathIndex is parsed as a point id;
                    // on failure int.TryParse leaves trueId at 0 and the decrement turns it into
                    // -1, meaning no selection.
                    if (SaRtUtils.ParseBool().Invoke(this.ApplyInLayoutMode, null))
                    {
                        trueId = GetTruePathId(pRefPoint, SaRtUtils);
                    }
                    else if (!int.TryParse(SaRtUtils.GetParamValue().Invoke(this.LayoutModeDefaultPathIndex, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), AtSide), out trueId))
                    {
                        trueId--;
                    }

                    // IndexOf turns the selected id into its position in the id list; an id that
                    // matches no entry gives -1.
                    _TruePathIdx = myPointIds.IndexOf(trueId.ToString());
                }
                else
                {
                    odeltaY = 0.0;
                    odeltaX = 0.0;

                    if (pRefPointWasFound)
                    {
                        trueId = GetTruePathId(pRefPoint, SaRtUtils);
                        _TruePathIdx = myPointIds.IndexOf(trueId.ToString());
                    }
                }
            }
            else
            {
                // Outside Construction there is no spacing; the selection is computed only when
                // the reference point was found.
                odeltaY = 0.0;
                odeltaX = 0.0;

                if (pRefPointWasFound)
                {
                    trueId = GetTruePathId(pRefPoint, SaRtUtils);
                    _TruePathIdx = myPointIds.IndexOf(trueId.ToString());
                }
            }

            if (!(pRefPointWasFound))
            {
                // Without a reference point no path is marked as selected.
                _TruePathIdx = -1;
            }
           

            // True when ApplyInLayoutMode is no. With no selection, this lets every branch feed
            // calculation in construction mode, instead of only the last branch.
            bool isDefaultPathCase = !(SaRtUtils.ParseBool().Invoke(this.ApplyInLayoutMode, null));
            for (int i = 0; i < 4; i++)
            {
                // isLast marks the point whose id equals the final entry of GetMyPointIds, the NaN
                // branch.
                bool isLast = (myPointIds.ElementAt(i) == myPointIds.Last());

                BelviRen.SaGeometryBase.SaPointBase V = new BelviRen.SaGeometryBase.SaPointBase();
                V.GeometryId = GeometryId;
                V.SetGeom(this);
                V.IsVirtual = true;
                V.Id = int.Parse(myPointIds.ElementAt(i)); // < = WE SEED IN an INCREMENTING FASHION, and NEVER REASSIGN the values.

                if (Mode == Enumerations.SaMode.Construction)
                { 
                    // Branch i sits i vertical separations below the top branch, which is half the
                    // stack height above the reference point. On an SaS host every branch exists;
                    // otherwise a found reference point is needed, and then all branches exist
                    // when none is selected, or only the selected one.
                    V.FromPoint(new System.Windows.Point(pIsWithinBoundsOffset, pIsWithinBoundsElevation - (i * odeltaY)));
                    // Here trueId is compared with the point id, as in the next statement.
                    V.Exists = (hostIsSaS || (pRefPointWasFound && ((trueId < 0) || (int.Parse(myPointIds[i]) == trueId)))); // => Hide Entire Cascade
                    // Only the selected branch feeds calculation. With no selection, every branch
                    // feeds it when ApplyInLayoutMode is no, and only the last branch otherwise.
                    // Example: an unparseable default index gives trueId -1, so with
                    // ApplyInLayoutMode no all four points count for calculation.
                    V.SetActualExistsForCalcInSaS((pRefPointWasFound || (hostIsSaS && pRefPoint.ActualExistsForCalcInSaS())) 
                                                  && (((int.Parse(myPointIds[i]) == trueId)) || (trueId < 0 && (isDefaultPathCase || isLast)))); // = > Do NOT feed these PTs to the Corridor.

                    // Each branch gets a stub at the split column and at the branch's elevation;
                    // it is added in every construction case, even when no links are built.
                    BelviRen.SaGeometryBase.SaPointBase subStart = new BelviRen.SaGeometryBase.SaPointBase();
                    subStart.FromPoint(new System.Windows.Point(subSplitA.Offset, V.Elevation));
                    subStart.Id = -1;
                    subStart.GeometryId = GeometryId;
                    subStart.SetGeom(this);
                    subStart.IsVirtual = true;
                    subStart.IsDeferred = true;
                    geomPoints.Add(subStart);
                    // geomLinks is non-null only after the branching layout, so in the other
                    // construction case the stubs are emitted without links.
                    if (geomLinks != null)
                    {
                        BelviRen.SaGeometryBase.SaLinkBase SubLinkC = new BelviRen.SaGeometryBase.SaLinkBase();
                        SubLinkC.GeometryId = GeometryId;
                        SubLinkC.Id = -1;
                        SubLinkC.P0 = subStart; 
                        SubLinkC.P1 = V; 
                        SubLinkC.LinkType = BelviRen.SaGeometryBase.LinkTypeEnum.Conditional;
                        geomLinks.Add(SubLinkC);
                    }
                }
                else
                { // All children @ refPoint
                    V.FromPoint(pRefPoint.ToPoint());

                    // Outside Construction only the selected branch exists, or the last (NaN)
                    // branch when nothing is selected; for example, trueId -1 makes only the
                    // fourth point exist.
                    if (pRefPointWasFound &&
                        (
                            (int.Parse(myPointIds.ElementAt(i)) == trueId) 
                            || ((trueId < 0) && isLast)
                                ))
                    {
                        V.Exists = true;
                    }
                    else
                    {
                        V.Exists = false;
                    }
                }

                // The last branch point is emitted as a wireframe point and the other three as
                // construction points.
                V.PointType = (isLast ? BelviRen.SaGeometryBase.PointTypeEnum.WireframePoint : BelviRen.SaGeometryBase.PointTypeEnum.ConstructionPoint);
                geomPoints.Add(V);

            }

            // Points always holds the branch points, plus splits and stubs in construction. Links
            // stay null unless the branching layout ran, and Shapes is null.
            Points = geomPoints;
            Links = geomLinks;
            return true;
        }

        /// <summary>
        /// Appends four consecutive ids, PointIdSeed to PointIdSeed+3, to the base list; seed 40
        /// gives 40, 41, 42 and 43 for within, below, above and NaN.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            List<string> L = base.GetMyPointIds();

            for (int i = 0; i < 4; i++)
            {
                L.Add((this.PointIdSeed + i).ToString());
            }

            return L;
        }

        /// <summary>
        /// The only stored source of the four branch ids; the IsWithinBoundsPointId setter also
        /// writes it.
        /// </summary>
        [Param("SeedPointId", ParamAttribute.ParamTypeEnum.Ignore)]
        public int PointIdSeed { get; set; }

        /// <summary>
        /// The seed is stored before the base call, so the derived ids already match the new seed
        /// during that call.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            this.PointIdSeed = seed;
            base.SetMyPointIds(seed);
        }

        /// <summary>
        /// Shifts the ids only when the seed is at or beyond StartAt; seed 40 with StartAt 30 and
        /// Offset 5 becomes 45, giving ids 45 to 48. A seed below StartAt skips both base calls.
        /// Otherwise the base is re-seeded with the shifted value.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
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

        /// <summary>
        /// Builds labels such as "*(41) &lt;&lt;": a star when no path is selected or this is the
        /// selected one, the id in parentheses, then the case label found by position. An id not in
        /// the list gives an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string S = string.Empty;
            int Idx = GetMyPointIds().IndexOf(Id);

            if (Idx >= 0)
            {
                var ss = new System.Text.StringBuilder();
                if ((this._TruePathIdx == -1) || (this._TruePathIdx == Idx)) ss = ss.Append("*");
                ss = ss.Append("("+Id+")");
                string s = MyTestCaseLabels.ElementAt(Idx);
                if (s.Trim() != string.Empty)
                {
                    ss = ss.Append(" " + s);
                }
                S = ss.ToString();
                ss.Length = 0; ss = null;
            }

            return S;
        }
    }
}
