/*
 * Base for two-way branches. From one reference point it builds a virtual true-path point and a
 * virtual false-path point and, in Normal mode, Conditional links to them. Subclasses supply
 * EvaluateCondition and may turn on CheckConditionInLayoutMode; when the condition is checked, the
 * losing branch is marked missing, or in an SaS host its calculation flag is cleared. GetGeometry
 * records the outcome in TruePathId, and GetPointLabelText reads that field to star the active
 * branch, so labels reflect the most recent GetGeometry call. Point ids come in pairs, true first
 * and then false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [GeometrySubcategory("Conditions")]
    public abstract class ConditionalBase : LogicalGeometryBase, IRequiresSetDefaultValuesInEditor, IHasConditionalBranches
    {

        /// <summary>
        /// A value of -1 means both branches are live because the condition was not applied, and 0
        /// means neither is live because the begin point is missing. Any other value is the id of
        /// the branch that won.
        /// </summary>
        protected int TruePathId = -1;



        public ConditionalBase() :
            base()
        {
            LayoutHorizontalSeparation = "1.0";
            LayoutVerticalSeparation = "1.0";
            DefaultPath = false.ToString();
            // GetGeometry parses both ids with int.Parse, so they must hold integers by the time
            // geometry is built.
            FalseConditionPointId = "-1"; TrueConditionPointId = "-1";
        }

        public void SetDefaultValues()
        {
            // Replaces the constructor's "1.0" separations with the application's configured
            // conditional separations.
            LayoutHorizontalSeparation = Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
            LayoutVerticalSeparation = Properties.Settings.Default.DefaultConditionalVerticalSeparation.ToString();
        }

        [Param("False Condition Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string FalseConditionPointId { get; set; }
        [Param("True Condition Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string TrueConditionPointId { get; set; }

        [Param("LayoutVerticalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutVerticalSeparation { get; set; }

        [Param("LayoutHorizontalSeparation", ParamAttribute.ParamTypeEnum.LayoutDistance, false, Category = "Layout Geometry")]
        public string LayoutHorizontalSeparation { get; set; }

        [Param("Default Path", ParamAttribute.ParamTypeEnum.ConditionalDefaultPath, false, Category = "Logical Properties")]
        public string DefaultPath { get; set; }





        /// <summary>
        /// Called only when the begin point exists. In Normal mode it is called only if
        /// CheckConditionInLayoutMode returns true, and in an SaS host the begin point must also
        /// pass its calculation check.
        /// </summary>
        protected abstract bool EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils);
        /// <summary>
        /// Returning false keeps both branches live in Normal mode, where they simply mirror the
        /// begin point's existence.
        /// </summary>
        protected virtual bool CheckConditionInLayoutMode()
        {
            return false;
        }

        #region ILogicalGeometry Members

        public override int NumPoints()
        {
            // Matches the pair returned by GetMyPointIds and by GetGeometry.
            return 2;
        }

        public override List<string> GetMyPointIds()
        {
            // The order is true then false; IsEqualTo relies on this when it uses the first id as
            // the point for parameter lookups.
            return new List<string>() { TrueConditionPointId, FalseConditionPointId };
        }

        public override void SetMyPointIds(int seed)
        {
            // Example: seed 10 gives true id 10 and false id 11.
            TrueConditionPointId = seed.ToString();
            FalseConditionPointId = (seed + 1).ToString();
        }
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // Only ids at or above StartAt are shifted, and non-numeric ids are left unchanged.
            // Example: Offset 5 and StartAt 11 turn ids 10 and 11 into 10 and 16.
            int PtId = -1;

            if (int.TryParse(TrueConditionPointId, out PtId))
            {
                if (PtId >= StartAt)
                {
                    PtId += Offset;
                    TrueConditionPointId = PtId.ToString();
                }
            }
            if (int.TryParse(FalseConditionPointId, out PtId))
            {
                if (PtId >= StartAt)
                {
                    PtId += Offset;
                    FalseConditionPointId = PtId.ToString();
                }
            }
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {

            double side = SaRtUtils.GetSide()();
            ISaPointBase BeginPt;
            bool BeginPtExists;


            // Both points are virtual and typed as true or false path. Below, only their positions
            // and existence flags differ.
            SaPointBase TruePath = new SaPointBase();
            SaPointBase FalsePath = new SaPointBase();

            TruePath.Id = int.Parse(this.TrueConditionPointId);
            TruePath.GeometryId = GeometryId;
            TruePath.SetGeom(this);
            TruePath.IsVirtual = true;
            TruePath.PointType = PointTypeEnum.Flow_TruePath;

            FalsePath.Id = int.Parse(this.FalseConditionPointId);
            FalsePath.GeometryId = GeometryId;
            FalsePath.SetGeom(this);
            FalsePath.IsVirtual = true;
            FalsePath.PointType = PointTypeEnum.Flow_FalsePath;

            // BeginPtExists comes back through the out parameter together with the reference
            // point.
            BeginPt = SaRtUtils.GetRefPoint()(RefPoint, out BeginPtExists);

            bool hostIsSaS = SaRtUtils.GetHostIsSaS()();

            if (Mode == SaMode.Normal)
            {
                double horizontalSeparation = 0.0;
                double verticalSeparation = 0.0;

                // A true value means no links are built. It is cleared only when the separations
                // are read, and later branches may set it again.
                bool noExistEval = true;


                // Outside an SaS host a missing begin point leaves both separations at 0, so both
                // branches sit on top of it.
                if ((!hostIsSaS) && (!BeginPtExists))
                {
                    // If BeginPt doesn't exist then no conditional geometry!
                    horizontalSeparation = 0.0;
                    verticalSeparation = 0.0;
                }
                else
                {
                    // Get the horizontal layout separation.
                    if (!GetParentSubassembly().CollapseConditionals)
                    {
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation,
                            GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint),
                            side), out horizontalSeparation);
                        // Get the vertical layout separation.
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutVerticalSeparation,
                            GetParentSubassembly(), SaRtUtils.GetPoint(),
                            int.Parse(this.RefPoint), side), out verticalSeparation);

                        // The horizontal separation is mirrored by side; the vertical separation
                        // is not.
                        horizontalSeparation *= SaRtUtils.GetSide()();
                        noExistEval = false;
                    }
                }

                // The true branch sits half the vertical separation above and the false branch
                // half below. Example: begin (0, 0), horizontal 1, vertical 1 and side -1 give
                // true (-1, 0.5) and false (-1, -0.5). When the parent has CollapseConditionals
                // set, both vectors are zero and noExistEval stays true, so no links are drawn.
                var tmp = new System.Windows.Vector(horizontalSeparation, verticalSeparation / 2);
                var tmp2 = new System.Windows.Vector(horizontalSeparation, -1 * verticalSeparation / 2);
                TruePath.FromPoint(BeginPt.ToPoint() + tmp);
                FalsePath.FromPoint(BeginPt.ToPoint() + tmp2);

                if (CheckConditionInLayoutMode())
                {
                    // In an SaS host only the calculation existence flags change; Exists is not
                    // set in this branch.
                    if (hostIsSaS)
                    {
                        if (BeginPtExists && BeginPt.ActualExistsForCalcInSaS())
                        {
                            if (EvaluateCondition(Mode, SaRtUtils))
                            {
                                FalsePath.SetActualExistsForCalcInSaS(false);
                                TruePath.SetActualExistsForCalcInSaS(true);
                                TruePathId = TruePath.Id;
                            }
                            else
                            {
                                TruePath.SetActualExistsForCalcInSaS(false);
                                FalsePath.SetActualExistsForCalcInSaS(true);
                                TruePathId = FalsePath.Id;
                            }

                        }
                        else
                        {
                            // A begin point that is missing or fails its SaS check disables both
                            // branches, and TruePathId becomes 0.
                            FalsePath.SetActualExistsForCalcInSaS(false);
                            TruePath.SetActualExistsForCalcInSaS(false);
                            TruePathId = 0;
                        }
                    }
                    else
                    {
                        if (BeginPtExists)
                        {
                            if (EvaluateCondition(Mode, SaRtUtils))
                            {
                                FalsePath.Exists = false;
                                TruePathId = TruePath.Id;
                            }
                            else
                            {
                                TruePath.Exists = false;
                                TruePathId = FalsePath.Id;
                            }
                        }
                        else
                        {
                            // Outside an SaS host both branches are pulled back onto the begin
                            // point, and noExistEval is set so no links are drawn.
                            FalsePath.Exists = false;
                            TruePath.Exists = false;
                            TruePath.FromPoint(BeginPt.ToPoint());
                            FalsePath.FromPoint(BeginPt.ToPoint());
                            noExistEval = true;
                            TruePathId = 0;
                        }
                    }

                }
                else
                {
                    if (hostIsSaS)
                    {
                        // Both branches copy the begin point's existence and calculation flag.
                        // Links are suppressed only when both of the begin point's flags are
                        // false.
                        TruePath.Exists = BeginPtExists;
                        TruePath.SetActualExistsForCalcInSaS(BeginPt.ActualExistsForCalcInSaS());
                        FalsePath.Exists = BeginPtExists;
                        FalsePath.SetActualExistsForCalcInSaS(BeginPt.ActualExistsForCalcInSaS());
                        if (!BeginPtExists && !BeginPt.ActualExistsForCalcInSaS())
                        {
                            noExistEval = true;
                        }
                    }
                    else
                    {
                        TruePath.Exists = BeginPtExists;
                        FalsePath.Exists = BeginPtExists;
                        if (!BeginPtExists) noExistEval = true;
                    }
                    // -1 stars both labels when the begin point exists; 0 is used when it does
                    // not.
                    TruePathId = BeginPtExists ? -1 : 0;
                }

                if (noExistEval)
                {
                    Links = null;
                }
                else
                {
                    // Each link runs from the begin point to one branch point, with Id -1.
                    SaLinkBase TruePathLink = new SaLinkBase();
                    TruePathLink.P0 = BeginPt;
                    TruePathLink.P1 = TruePath;
                    TruePathLink.LinkType = LinkTypeEnum.Conditional;
                    TruePathLink.Id = -1;
                    TruePathLink.GeometryId = GeometryId;

                    SaLinkBase FalsePathLink = new SaLinkBase();
                    FalsePathLink.P0 = BeginPt;
                    FalsePathLink.P1 = FalsePath;
                    FalsePathLink.LinkType = LinkTypeEnum.Conditional;
                    FalsePathLink.Id = -1;
                    FalsePathLink.GeometryId = GeometryId;
                    Links = new[] { TruePathLink, FalsePathLink };
                }

            }
            else
            {
                // Outside Normal mode both branch points sit exactly on the begin point, so only
                // existence tells them apart. The condition is evaluated whenever the begin point
                // exists, whatever CheckConditionInLayoutMode returns.
                TruePath.FromPoint(BeginPt.ToPoint());
                FalsePath.FromPoint(BeginPt.ToPoint());

                if (BeginPtExists)
                {
                    if (EvaluateCondition(Mode, SaRtUtils))
                    {
                        FalsePath.Exists = false;
                        TruePathId = TruePath.Id;
                    }
                    else
                    {
                        TruePath.Exists = false;
                        TruePathId = FalsePath.Id;
                    }
                }
                else
                {
                    FalsePath.Exists = false;
                    TruePath.Exists = false;
                    TruePathId = 0;
                }



                Links = null;
            }

            // The order matches GetMyPointIds: true path first.
            Points = new ISaPointBase[] { TruePath, FalsePath };

            Shapes = null;
            return true;

        }

        protected virtual string GetConditionName()
        {
            return string.Empty;
        }
        public override bool UseGetLabelText() { return true; }

        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            // Example: with TruePathId -1, ids 10 and 11 and condition name "IsDebugEnabled?", the
            // true label is "*(10) IsDebugEnabled?" and the false label is "*(11)". Only the true
            // label carries the condition name, and an Id matching neither branch returns an empty
            // string.
            string retStr = string.Empty;
            if (Id == TrueConditionPointId)
            {
                StringBuilder Text = new StringBuilder();
                if (TruePathId == -1 || TruePathId.ToString() == TrueConditionPointId)
                {
                    Text = Text.Append("*");
                }
                Text = Text.Append("(" + TrueConditionPointId + ")");

                string condName = GetConditionName();
                if (condName.Trim() != string.Empty)
                {
                    Text = Text.Append(" " + condName);
                }
                retStr = Text.ToString();
                Text.Length = 0;
                Text = null;
            }
            else if (Id == FalseConditionPointId)
            {
                StringBuilder Text = new StringBuilder();
                if (TruePathId == -1 || TruePathId.ToString() == FalseConditionPointId)
                {
                    Text = Text.Append("*");
                }
                Text = Text.Append("(" + FalseConditionPointId + ")");
                retStr = Text.ToString();
                Text.Length = 0;
                Text = null;
            }
            return retStr;
        }


        #endregion


    }
}
