/*
 * Defines a logical flow component that, when its reference point resolves at run time, asks the
 * Intellassembly runtime to skip a given number of targets. Otherwise it produces whatever
 * geometry its single-virtual-point base class produces. GetGeometry posts the skip instruction
 * before delegating to the base. It then retags each virtual point the base returns as a
 * warning-message flow point. FindErrors and ValidatePlatform each combine their own checks with
 * the base class's results, and the label text shows the configured count.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Windows;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;

#endregion

namespace BelviRen.GsaGeometry.Logical.Intellassembly
{
    [GeometrySubcategory("Intellassembly")]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.SkipIntellassemblyTargets)]
    [Serializable()]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.UltimateEdition)]
    public class SkipIntellassemblyTargets : SingleVirtualPointFlowBase
    {        
        /// <summary>
        /// Kept as text, not as an integer; FindErrors is where it is checked to parse as a whole
        /// number of at least 1.
        /// </summary>
        [Param("Number of Targets To Skip", ParamAttribute.ParamTypeEnum.IntegerLiteral, Category="Logical Properties")]
        public string NumTargetsToSkip { get; set; }

        /// <summary>
        /// Constructor.
        /// </summary>
        public SkipIntellassemblyTargets()
        {
            NumTargetsToSkip = "1";
        } // end method        

        public override bool GetGeometry(Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Layout mode never posts the instruction; only the other modes do, and only when the
            // inherited RefPoint resolves and the count is not blank.
            if (Mode != BelviRen.Enumerations.SaMode.Layout)
            {
                bool GeometryItemIsDefined = false;
                SaRtUtils.GetRefPoint()(RefPoint, out GeometryItemIsDefined);
                if ((GeometryItemIsDefined) && (NumTargetsToSkip.Trim() != string.Empty))
                {
                    // The count goes in as the string itself, not as a parsed int, and is the
                    // instruction's only argument.
                    SaRtUtils.SetIntellassemblySpecialInstruction()(new TordaVel.SpecialInstruction(TordaVel.SpecialInstruction.SpecialInstructionEnum.skipTargets, new IConvertible[] { NumTargetsToSkip }));
                } // end if
            } // end if
            // The base geometry is built after the check, whether or not the instruction was
            // posted.
            bool GetGeometry = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if ((Points != null) && (Points.Count() > 0))
            {
                foreach (BelviRen.SaGeometryBase.ISaPointBase pt_base in Points)
                {
                    // Only virtual points are retagged; any real points from the base keep their
                    // point type.
                    if (pt_base.IsVirtual)
                    {
                        pt_base.PointType = BelviRen.SaGeometryBase.PointTypeEnum.Flow_PostWarningMessage;
                    } // end if
                } // end foreach
            } // end if
            return GetGeometry;
        } // end method

        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();
            IEnumerable<string> errs = base.FindErrors();
            // A blank value also fails the TryParse below, so it yields both messages.
            if (NumTargetsToSkip.Trim() == string.Empty)
            {
                Errors.Add(Properties.Resources.NumTargetsToSkipNotSpecified);
            } // end if
            int temp = 0;
            bool TryParse = int.TryParse(NumTargetsToSkip, out temp);
            // Example: "0" parses but is below 1, and "abc" fails to parse, so both add the
            // positive-integer message, while "3" adds none. int.TryParse with default styles
            // accepts surrounding whitespace.
            if (!TryParse || (temp < 1))
            {
                Errors.Add(Properties.Resources.NumTargetsToSkipMustBePositiveInt);
            } // end if
            // This component's own errors come first in the result, and the base class's errors
            // follow them.
            if ((errs != null) && (errs.Count() > 0))
            {
                Errors.AddRange(errs);
            } // end if
            return Errors;
        } // end method

        /// <summary>
        /// Determines if this Geometry Component has a Get Geometry Implementation.
        /// </summary>
        /// <returns>True if this Geometry Component has implements a Get Geometry Method.</returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        } // end method

        protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return Enumerations.GeometryTypeCodeEnum.SkipIntellassemblyTargets;
        } // end method

        public override string GetNonGeometryLabelText()
        {
            // With the default count this reads "Skip [1] Intellassembly Targets".
            return string.Format("Skip [{0}] Intellassembly Targets", this.NumTargetsToSkip);
		} // end method

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override IEnumerable<string> ValidatePlatform(string PlatformDescriptor)
        {
            List<string> messages = new List<string>();
            IEnumerable<string> Base_MessageList = base.ValidatePlatform(PlatformDescriptor);
            if ((Base_MessageList != null) && (Base_MessageList.Count() > 0))
            {
                messages.AddRange(Base_MessageList);
            } // end if
            // Any descriptor ending in "2009" gets an extra unsupported message after the base
            // messages.
            if (PlatformDescriptor.EndsWith("2009"))
            {
                messages.Add("Component is unsupported by the AutoCAD Civil 3D 2009 compatible runtime files.");
            }
            return messages;
        } // end method
    } // end class
} // end namespace
