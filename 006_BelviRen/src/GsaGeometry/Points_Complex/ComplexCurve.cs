/*
 * Builds a polyline that starts at a reference point and grows step by step. On each pass it
 * evaluates an RPN stack and reads two subassembly variables to form the next offset/elevation
 * delta from the reference point. Steps continue until a limit (iteration count or min/max delta)
 * is exceeded or the test case evaluates false. At that point the last accepted step becomes the
 * end point, and the earlier steps become deferred midpoints of the single link. GetGeometry
 * stores the reference point, its existence flag and the lookup delegate in fields. These are used
 * while conditions are evaluated: AlternateGetRefPointMethod maps the id "n" to the most recently
 * accepted point, using the shared step counter and EndPtVector.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using SybeTraAppUtils.Attributes;
    using SybeTraAppUtils.Cloning;
    using SybeTraAppUtils.Conversion;
    using BelviRen.EditRows;
    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry.Points_Control;
    using BelviRen.GsaGeometry.Shapes;
    using BelviRen.Parameters;
    using BelviRen.Runtime;
    using BelviRen.RpnCalc;
    using BelviRen.SaGeometryBase;

    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.ComplexCurve)]
    [GeometrySubcategory("Curves")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class ComplexCurve : PointGeometryBase, IHasRPNStack
    {
        /// <summary>
        /// Count of accepted steps in the current GetGeometry pass. AlternateGetRefPointMethod
        /// reads it to decide whether "n" still means the reference point itself.
        /// </summary>
        protected int n;
        /// <summary>
        /// These three are captured at the start of GetGeometry and are valid only after it has
        /// run. AlternateGetRefPointMethod relies on them.
        /// </summary>
        private ISaPointBase MyRefPoint;
        private bool MyRefPointActuallyExists;
        private GsaGeometryHelper.GetRefPointDelegate GetRefPointMethod;
        /// <summary>
        /// Delta from the reference point to the most recently accepted step. During condition
        /// evaluation it still holds the previous step, because it is updated only after a step
        /// passes.
        /// </summary>
        private System.Windows.Vector EndPtVector = new System.Windows.Vector();
        /// <summary>
        /// Holds exactly one test case while it is set through TestCase. The constructor seeds it,
        /// so the TestCase getter has an element to return.
        /// </summary>
        private List<ComplexCondition> TestCasesSrc;
        private RpnStack _stack;

        public ComplexCurve() : base()
        {
            LayoutDeltaElevation = "0.0";
            LayoutDeltaOffset = "0.0";
            LinkCodes = string.Empty;
            LinkId = "-1";
            MaxDeltaElevation = string.Empty;
            MaxDeltaOffset = string.Empty;
            MinDeltaElevation = string.Empty;
            MinDeltaOffset = string.Empty;
            ResultVariableName = string.Empty;
            XVariableName = string.Empty;
            YVariableName = string.Empty;
            ApplyInLayoutMode = "Yes";
            XVariableIsDeltaOffset = "No";
            YVariableIsDeltaElevation = "No";
            MaxIterations = "99";
            StartPointId = "-1";
            StartPointCodes = string.Empty;
            ApplySideToCalculatedOffsets = "Yes";

            // The default case compares "0" with "0" using EqualTo, so a new curve needs no
            // condition editing before it can run.
            var newCase = new ComplexCondition
            {
                Description = "Default Test Case (True)"
            };

            var newConditional = new Condition
            {
                Value0 = "0",                
                Value1 = "0",
                Comparator = ConditionalComparatorEnum.EqualTo
            };

            newCase.GetConditionsSource().Add(newConditional);

            TestCasesSrc = new ComplexCondition[] { newCase }.ToList();
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ComplexCurve;
        }

        #region Parameters 
        [Param("X Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Logical Properties")]
        public string XVariableName { get; set; }

        [Param("Y Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Logical Properties")]
        public string YVariableName { get; set; }

        [Param("Calculation Result Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ResultVariableName { get; set; }

        [Param("Max Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string MaxDeltaOffset { get; set; }

        [Param("Min Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string MinDeltaOffset { get; set; }

        [Param("Max Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string MaxDeltaElevation { get; set; }

        [Param("Min Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string MinDeltaElevation { get; set; }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

        [Param("Test Case - Continue While True", ParamAttribute.ParamTypeEnum.Condition, Category = "Logical Properties")]
        public ComplexCondition TestCase
        {
            // Throws if the list has been emptied, because there is no guard on index 0.
            get { return TestCasesSrc[0]; }
            set
            {
                // Assigning replaces the whole list, so the list always holds the single case set
                // last.
                TestCasesSrc.Clear();
                TestCasesSrc.Add(value);
            }
        }

        public List<ComplexCondition> GetTestCasesSrc()
        {
            return TestCasesSrc;
        }

        [Param("Stack", ParamAttribute.ParamTypeEnum.RpnStack, Category = "Logical Properties")]
        public RpnStack Stack { get { return GetRpnStack(); } set { SetRpnStack(value); } }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplyInLayoutMode { get; set; }

        [Param("X Variable Is Delta Offset", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string XVariableIsDeltaOffset { get; set; }

        [Param("Y Variable Is Delta Elevation", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string YVariableIsDeltaElevation { get; set; }

        [Param("Max Iterations", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegativeNonZero }, null)]
        public string MaxIterations { get; set; }

        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string StartPointId { get; set; }

        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string StartPointCodes { get; set; }

        [Param("Apply Side to Calculated Offsets", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ApplySideToCalculatedOffsets { get; set; }

        #endregion


        #region Gsa Geometry Methods 

        /// <summary>
        /// The base class's PointId and PointCodes are this curve's end point, so only those two
        /// names are relabelled. Any other name returns false and keeps its own name.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            var retVal = true;
            if (propertyName == "PointId")
            {
                NewDisplayName = "End Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "End Point Codes";
            }
            else
            {
                NewDisplayName = propertyName;
                retVal = false;
            }
            return retVal;
        }


        public override bool AllowAddLink()
        {
            return false;
        }


        public override IEnumerable<string> FindErrors()
        {
            return base.FindErrors();
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// The start and end points and one link are always returned. The stepping loop runs only
        /// in the mode conditions below and only when the reference point exists. Otherwise both
        /// points remain at the reference point.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var retVal = true;
            var bRefPoint = int.Parse(RefPoint);
            bool bExists;
            var refPt = SaRtUtils.GetRefPoint().Invoke(RefPoint, out bExists);

            // These must be stored before the loop, because EvaluateCondition passes
            // AlternateGetRefPointMethod, which reads them, to the conditional evaluator.
            MyRefPoint = refPt;
            MyRefPointActuallyExists = bExists;
            GetRefPointMethod = SaRtUtils.GetRefPoint();

            var mySide = SaRtUtils.GetSide().Invoke();

            var startPoint = new SaPointBase();
            startPoint.Exists = bExists;
            startPoint.GeometryId = GeometryId;
            startPoint.Id = int.Parse(StartPointId);
            // Both endpoints begin on the reference point. The loop may move the start on its
            // first accepted step and the end after the loop ends.
            startPoint.FromPoint(refPt.ToPoint());
            startPoint.Codes = SaRtUtils.GetParamValue().Invoke(StartPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide);
            startPoint.SetGeom(this);

            var endPoint = new SaPointBase();
            endPoint.Exists = bExists;
            endPoint.GeometryId = GeometryId;
            endPoint.Id = int.Parse(PointId);
            endPoint.FromPoint(refPt.ToPoint());
            endPoint.Codes = SaRtUtils.GetParamValue().Invoke(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide);
            endPoint.SetGeom(this);

            var points = new List<ISaPointBase>();
            points.Add(startPoint);
            points.Add(endPoint);

            var link = new SaLinkBase();
            link.Id = int.Parse(LinkId);
            link.Codes = SaRtUtils.GetParamValue().Invoke(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, SaRtUtils.GetSide().Invoke());
            link.GeometryId = GeometryId;
            // The link is hidden when IsHidden begins with Y or T, regardless of case.
            link.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
            link.Exists = bExists;
            link.P0 = startPoint;
            link.P1 = endPoint;
            link.LinkType = LinkTypeEnum.Normal;

            // Outside Design mode the loop always runs. In Design mode it runs only when
            // ApplyInLayoutMode starts with "y", and then, on an SaS host, only if the reference
            // point actually exists for calculation there.
            if ((Mode != SaMode.Design) || (ApplyInLayoutMode.ToLower().StartsWith("y") && (!(SaRtUtils.GetHostIsSaS().Invoke()) || refPt.ActualExistsForCalcInSaS())))
            {
                if (bExists)
                {
                    // n is reset on every call, because it is a field shared with
                    // AlternateGetRefPointMethod and would otherwise carry over from the previous
                    // build.
                    n = 0;
                    bool IsCaseTwoRight = false;
                    var xParam = GetParentSubassembly().InternalParameters.GetParameter(XVariableName) as InputParameter;
                    var yParam = GetParentSubassembly().InternalParameters.GetParameter(YVariableName) as InputParameter;
                    // Either flag not set to "y" means the variable is read as an absolute coordinate,
                    // and the reference point's offset or elevation is subtracted from it.
                    bool isDirectOffset = XVariableIsDeltaOffset.ToLower().StartsWith("y");
                    bool isAbsElevation = YVariableIsDeltaElevation.ToLower().StartsWith("y");
                    // NaN means no limit. A limit is set only when its text is non-blank and
                    // evaluates to a number.
                    double aMaxOffset = double.NaN;
                    double aMaxElevation = double.NaN;
                    double aMinOffset = double.NaN;
                    double aMinElevation = double.NaN;
                    double dTmp = double.NaN;

                    if ((MinDeltaOffset.Trim() != string.Empty) && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(MinDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dTmp)))
                    {
                        aMinOffset = dTmp;
                    }
                    if ((MaxDeltaOffset.Trim() != string.Empty) && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(MaxDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dTmp)))
                    {
                        aMaxOffset = dTmp;
                    }
                    if ((MinDeltaElevation.Trim() != string.Empty) && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(MinDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dTmp)))
                    {
                        aMinElevation = dTmp;
                    }
                    if ((MaxDeltaElevation.Trim() != string.Empty) && (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(MaxDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dTmp)))
                    {
                        aMaxElevation = dTmp;
                    }

                    // Defaults to 99 if the value does not parse. A negative value is clamped to
                    // 0, which still allows one accepted step.
                    int aMaxIterations = 99;
                    int iTmp = -1;
                    if (int.TryParse(SaRtUtils.GetParamValue().Invoke(MaxIterations, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out iTmp))
                    {
                        aMaxIterations = iTmp < 0 ? 0 : iTmp;
                    }

                    SaPointBase lastPoint = null;
                    var nullCode = GetParentSubassembly().GetNullPointCode();
                    var midPoints = new List<ISaPointBase>();
                    // Side multiplies only the offset, never the elevation. When the flag is off,
                    // the factor is 1 and the X value keeps its sign.
                    double applySide = ApplySideToCalculatedOffsets.ToLower().StartsWith("y") ? mySide : 1;

                    do
                    {
                        // The stack is evaluated once per pass before the variables are read. Its
                        // result is written back only if this step is accepted.
                        double calcResult = RpnUtils.EvalRPN(_stack, GetParentSubassembly(), SaRtUtils);
                        double deltaOffset = 0;
                        double deltaElevation = 0;

                        if (xParam != null)
                        {
                            dTmp = xParam.GetCurrentValue<double>(double.NaN);
                            if (!double.IsNaN(dTmp))
                            {
                                // For example, with applySide -1, X = 5 and refPt.Offset = 2, a
                                // direct offset gives -5, while an absolute X gives -5 - 2 = -7.
                                // If a variable is missing or NaN, its delta stays 0.
                                deltaOffset = isDirectOffset ? (applySide * dTmp) : (applySide * dTmp) - refPt.Offset;
                            }
                        }
                        if (yParam != null)
                        {
                            dTmp = yParam.GetCurrentValue<double>(double.NaN);
                            if (!double.IsNaN(dTmp))
                            {
                                deltaElevation = isAbsElevation ? (dTmp) : (dTmp) - refPt.Elevation;
                            }
                        }
                        // Limits are checked before the test case, and n > max stops the loop.
                        // With max 99, steps n = 0 through 99 can be accepted, which is at most
                        // 100 steps.
                        if ((n > aMaxIterations) ||
                            (!double.IsNaN(aMaxOffset) && deltaOffset > aMaxOffset) ||
                            (!double.IsNaN(aMinOffset) && deltaOffset < aMinOffset) ||
                            (!double.IsNaN(aMaxElevation) && deltaElevation > aMaxElevation) ||
                            (!double.IsNaN(aMinElevation) && deltaElevation < aMinElevation))
                        {
                            IsCaseTwoRight = true;
                        }
                        else if (TestCasesSrc != null && TestCasesSrc.Count > 0)
                        {
                            IsCaseTwoRight = !(EvaluateCondition(Mode, SaRtUtils));
                        }

                        if (IsCaseTwoRight)
                        {
                            // backup 1 step.
                            if (midPoints.Count > 0)
                            {
                                lastPoint = midPoints.Last() as SaPointBase;
                                midPoints.Remove(lastPoint);
                            }
                            else
                            {
                                lastPoint = null;
                            }
                        }
                        else
                        {
                            EndPtVector = new System.Windows.Vector(deltaOffset, deltaElevation);
                            // The first accepted step moves the start point instead of adding a
                            // midpoint.
                            if (n == 0)
                            {
                                startPoint.FromPoint(refPt.ToPoint() + EndPtVector);
                            }
                            else
                            {
                                // Later steps become deferred midpoints with id -1 and the
                                // subassembly's null point code.
                                lastPoint = new SaPointBase();
                                
                                lastPoint.FromPoint(refPt.ToPoint() + EndPtVector);
                                lastPoint.Exists = bExists;
                                lastPoint.GeometryId = GeometryId;
                                lastPoint.Id = -1;
                                lastPoint.Codes = nullCode;
                                lastPoint.SetGeom(this);
                                lastPoint.IsDeferred = true;
                                midPoints.Add(lastPoint);
                            }


                            // The RPN result is posted back only for accepted steps, and only when
                            // it is a number and a target name is given.
                            if (!double.IsNaN(calcResult) && ResultVariableName.Trim() != string.Empty)
                            {
                                SaRtUtils.SetVariableValue().Invoke(ResultVariableName, calcResult,GetParentSubassembly());
                            } 

                            n++;
                        }

                    } while (!IsCaseTwoRight);

                    if (midPoints.Count > 0)
                    {
                        link.AddMidpoints(midPoints);
                        points.AddRange(midPoints);
                    }

                    // lastPoint is non-null only when the stop backed up over a midpoint, so
                    // otherwise the end point keeps its initial position.
                    if (lastPoint != null)
                    {
                        endPoint.FromPoint(lastPoint.ToPoint());
                    } 
                }
            }
            else
            {
                if (Mode == SaMode.Design)
                {
                    if (bExists && !(ApplyInLayoutMode.ToLower().StartsWith("y")))
                    {
                        var dx = double.NaN;
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dx);
                        dx = double.NaN;
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), bRefPoint, mySide), out dx);
                    }
                }
            }

            Points = points;
            Links = new ISaLinkBase[] { link };
            Shapes = null;
            return retVal;
        }

        

        public override List<string> GetMyPointIds()
        {
            return new string[] { StartPointId.ToString(), PointId.ToString() }.ToList();           
        }

        public override List<string> GetMyLinkIds()
        {
            return new List<string> { LinkId.ToString() };
        }

        /// <summary>
        /// For example, seed 20 gives StartPointId "20", and 21 is passed to the base
        /// implementation.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            StartPointId = seed.ToString();
            base.SetMyPointIds(seed + 1);
        }

        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }


        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            var intid = -1;
            if (int.TryParse(LinkId, out intid) && intid >= StartAt)
            {
                intid += Offset;
                LinkId = intid.ToString();
            }
        }
        /// <summary>
        /// The base class renumbers its own ids, which include the end point id. Only the start id
        /// is handled here, with the same StartAt rule.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);
            var intid = -1;
            if (int.TryParse(StartPointId, out intid) && intid >= StartAt)
            {
                intid += Offset;
                StartPointId = intid.ToString();
            }            
        }

        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retVal = string.Empty;
            if (Id == LinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + LinkId + "]");
                if (LinkCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return retVal;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// The end point (PointId) label comes from the base class. The start label is built here
        /// as "(id)" plus any non-blank codes, and any other id gets an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retVal = string.Empty;
            if (Id == PointId)
            {
                retVal = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == StartPointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + StartPointId + ")");
                if (StartPointCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(StartPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return retVal;
        }

        #endregion // Gsa Geometry Methods

        #region Evaluate Conditions

        /// <summary>
        /// In Design mode the result is forced to 1, so a step passes and only the limits can stop
        /// the loop. Otherwise, a non-negative result from the conditional evaluator counts as
        /// true.
        /// </summary>
        protected virtual bool EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // if design Mode, then force the condition to return a single true result.
            var ret = (Mode == SaMode.Design ? 1 : SaRtUtils.EvalConditional().Invoke(TestCasesSrc, AlternateGetRefPointMethod, int.Parse(RefPoint)));
            return ret >= 0;
        }
        #endregion // Evaluate Conditions


        /// <summary>
        /// The id int.MaxValue is converted to "n" before lookup, so it resolves to the current
        /// curve point just as "n" does.
        /// </summary>
        protected ISaPointBase AlternateGetPointMethod(string RefPointId)
        {
            bool ActualRefPointExists = false;
            if (RefPointId == int.MaxValue.ToString())
            {
                RefPointId = "n";
            }
            return AlternateGetRefPointMethod(RefPointId, out ActualRefPointExists);
        }

        /// <summary>
        /// Requires GetGeometry to have stored MyRefPoint and GetRefPointMethod first. The
        /// existence flag defaults to the stored one and is overwritten only for other ids.
        /// </summary>
        protected ISaPointBase AlternateGetRefPointMethod(string RefPointId, out bool ActualRefPointExists)
        {
            ISaPointBase ret = null;
            ActualRefPointExists = MyRefPointActuallyExists;
            if (RefPointId == RefPoint || RefPointId.ToLower() == "n")
            {
                // The curve's own reference id, or "n" before any step is accepted, returns the
                // stored reference point itself.
                if ((n == 0) || (RefPointId == RefPoint))
                {
                    ret = MyRefPoint;
                }
                else
                {
                    // For "n" after a step has been accepted, a clone of the reference point is
                    // moved by EndPtVector. This gives the most recent accepted position without
                    // changing MyRefPoint.
                    ret = ObjectCloner.CloneObject(MyRefPoint, ObjectCloner.CloneOptionEnum.PublicFieldsAndProperties) as ISaPointBase;
                    ret.SetGeom(MyRefPoint.GetGeom());
                    ret.FromPoint(ret.ToPoint() + EndPtVector);
                }
            }
            else
            {
                ret = GetRefPointMethod.Invoke(RefPointId, out ActualRefPointExists);
            }

            return ret;
        }


        #region IHasRPNStack Members

        /// <summary>
        /// The stack is created on first access, so Stack never returns null.
        /// </summary>
        public RpnStack GetRpnStack()
        {
            if (_stack == null) { _stack = new RpnStack(); }

            return _stack;
        }

        public void SetRpnStack(RpnStack stack)
        {
            _stack = stack;
        }

        #endregion
    }
}
