/*
 * Inserts a named block into the drawing at the reference point's location during runtime, scaled
 * on three axes and rotated about Z, then adds the base class's flow point. Each block parameter
 * is stored as an expression and resolved with GetParamValue only at runtime, when the reference
 * point is flagged relative-plus. A value that does not parse keeps its default, which is 1.0 for
 * scales and 0 for rotations. Outside runtime no block is inserted, but the base geometry and the
 * retyping of virtual points still happen in every mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.ObjectSystemUtils.Attributes;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Properties;
using SybeTraAppUtils.Conversion;
using System.Windows.Media.Media3D;

namespace BelviRen.GsaGeometry
{
    [MinimumFeatureSet(FeatureSetEnum.HideComponent)]
    [GeometryTypeCode(GeometryTypeCodeEnum.InsertBlock)]
    [Serializable]
    public class InsertBlock : SingleVirtualPointFlowBase
    {
        #region Postback local, custom, parameters

        /// <summary>
        /// A blank expression fails FindErrors, and a blank result at runtime skips the insert
        /// without raising an error.
        /// </summary>
        [Param("Block Name", ParamAttribute.ParamTypeEnum.GenericString, Category = "Misc")]
        public string BlockName { get; set; }

        /// <summary>
        /// The scale expressions resolve to the factors passed to the insert; a default of 1.0
        /// leaves that axis unscaled.
        /// </summary>
        [Param("ScaleX", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string ScaleX { get; set; }

        [Param("ScaleY", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string ScaleY { get; set; }

        [Param("ScaleZ", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string ScaleZ { get; set; }

        /// <summary>
        /// Rotations are entered in degrees; the Z rotation is converted to radians before use.
        /// </summary>
        [Param("RotX", ParamAttribute.ParamTypeEnum.Angle, Category = "Geometry")]
        public string RotX { get; set; }

        [Param("RotY", ParamAttribute.ParamTypeEnum.Angle, Category = "Geometry")]
        public string RotY { get; set; }

        [Param("RotZ", ParamAttribute.ParamTypeEnum.Angle, Category = "Geometry")]
        public string RotZ { get; set; }

        #endregion Postback local, custom, parameters


        /// <summary>
        /// Defaults give an unscaled, unrotated block; only BlockName starts empty, and FindErrors
        /// reports it until it is set.
        /// </summary>
        public InsertBlock()
            : base()
        {
            BlockName = string.Empty;
            ScaleX = "1.0";
            ScaleY = "1.0";
            ScaleZ = "1.0";
            RotX = "0.0";
            RotY = "0.0";
            RotZ = "0.0";
        }


        #region Error Finding

        /// <summary>
        /// To be overridden by child classes for custom or additional error checking
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
            // Local errors come first and base errors are appended after them, matching the other
            // flow elements.
            List<string> Errors = new List<string>();
            IEnumerable<string> BaseErrors = base.FindErrors();

            if (BlockName.Trim() == string.Empty)
            {
                Errors.Add(Resources.BlockNameNotSpecified);
            }

            if (BaseErrors != null && BaseErrors.Count() > 0)
            {
                Errors.AddRange(BaseErrors);
}

            return Errors;
        } // FindErrors //
        #endregion Error Finding

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.InsertBlock;
        }

        #region Geometry

        public override bool GetGeometry
            (
                SaMode Mode,
                SubassemblyRuntimeUtilities SaRtUtils,
                out IEnumerable<ISaPointBase> Points,
                out IEnumerable<ISaLinkBase> Links,
                out IEnumerable<ISaShapeBase> Shapes
            )
        {
            bool RefPointRelativePlus = false;

            ISaPointBase RefPnt = SaRtUtils.GetRefPoint()(RefPoint, out RefPointRelativePlus);

            // Only modify geometry at runtime
            if (Mode == SaMode.Runtime)
            {
                // Nothing is inserted unless the reference point is flagged relative-plus, even at
                // runtime.
                if (RefPointRelativePlus)
                {
                    // RefPoint must hold an integer here, because int.Parse throws on anything
                    // else, while GetRefPoint above receives the raw string.
                    string BlockName = SaRtUtils.GetParamValue()
                        (this.BlockName, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()())
                        .Trim();

                    if (BlockName != string.Empty)
                    {
                        // One scratch variable is shared by every parse; each target is assigned
                        // only inside its own success branch, so a failed parse cannot leak an
                        // earlier value.
                        double TempVal;

                        double ScaleX = 1.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.ScaleX, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            ScaleX = TempVal;
                        }

                        double ScaleY = 1.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.ScaleY, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            ScaleY = TempVal;
                        }

                        double ScaleZ = 1.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.ScaleZ, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            ScaleZ = TempVal;
                        }


                        double RotXDegrees = 0.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.RotX, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            RotXDegrees = TempVal;
                        }


                        double RotYDegrees = 0.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.RotY, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            RotYDegrees = TempVal;
                        }

                        // Holds degrees until the line below converts them; for example "90"
                        // becomes 90 × π/180 ≈ 1.5708 rad.
                        double RotZRad = 0.0;
                        if (ConversionUtils.TryParseDouble
                            (
                            SaRtUtils.GetParamValue()(this.RotZ, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()()),
                                out TempVal
                            )
                           )
                        {
                            RotZRad = TempVal;
                        }
                        // deg to rads
                        RotZRad = RotZRad * (Math.PI / 180); 


                        // A negative scale resolved from a parameter makes the Size3D constructor
                        // throw ArgumentException before the insert is reached. The block is
                        // placed at the current station and the reference point's coordinates.
                        SaRtUtils.InsertBlock()(
                            BlockName,
                            SaRtUtils.GetCurrentStation()(),
                            RefPnt.ToPoint(),
                            new Size3D(ScaleX, ScaleY, ScaleZ),
                            RotZRad);
                    }
                } // if (RefPointRelativePlus) //
            }

            // Runs in every mode and whether or not a block was inserted, so the element always
            // adds the base class's points.
            bool Succeeded = base.GetGeometry
                (
                    Mode,
                    SaRtUtils,
                    out Points,
                    out Links,
                    out Shapes
                );

            // Virtual points from the base class are retyped as variable-modifying flow points so
            // they display as flow elements.
            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase CurrentPoint in Points)
                {
                    if (CurrentPoint.IsVirtual)
                    {
                        CurrentPoint.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }

            return Succeeded;
        }
        #endregion Geometry

        /// <summary>
        /// Shows the unresolved BlockName expression, so a reference appears as typed, not as its
        /// runtime value.
        /// </summary>
        public override string GetNonGeometryLabelText()
        {
            return string.Format(
                "Insert3dBlock: {0}",
                BlockName);
        }
    }
}
