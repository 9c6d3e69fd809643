/*
 * Writes the current subassembly's name into one named variable when the reference point query
 * sets hasJunk. It then hands off to the base class for its points and marks the virtual ones as
 * variable-modifying. FindErrors and GetModifiedVariablesImplement both read VariableName, so the
 * name that is checked is also the one reported as modified and written to.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Points;
using BelviRen.Properties;
using BelviRen.Utilities.Geometry.Links;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Flow element that writes the name of the current subassembly into one variable.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetSubassemblyName)]
    [GeometrySubcategory("Misc")]
    public class GetSubassemblyName : SingleVirtualPointFlowBase		
    {
        [Param("Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string VariableName { get; set; }

        /// <summary>
        /// VariableName starts empty rather than null, because FindErrors and
        /// GetModifiedVariablesImplement call Trim on it directly.
        /// </summary>
        public GetSubassemblyName() 
            : base()
	    {
            VariableName = string.Empty;
	    }
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            if(!string.IsNullOrEmpty(VariableName.Trim()))
            {
                // The test trims the name, but the name is returned as stored, with any
                // surrounding spaces.
                return new string[] {VariableName};
            } 
            return new string[0];
        } 
        public override IEnumerable<string> FindErrors()
        {
            var oOut = new List<string>();
            var baseErrors = base.FindErrors();
            if (VariableName.Trim() == string.Empty)
            {
                oOut.Add(Resources.RequiredVariableNameNotSpecified);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                oOut.AddRange(baseErrors);
            }
            return oOut;
        }
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasJunk = false;
            // Only the hasJunk flag is used here; Mode is never checked, so the name is written in
            // layout mode too.
            SaRtUtils.GetRefPoint()(RefPoint, out hasJunk);
            if(hasJunk)
            {
                // When the runtime returns null, the parent subassembly's Name is used instead.
                var subaName = SaRtUtils.GetSubassemblyName()() ?? GetParentSubassembly().Name;
                SaRtUtils.SetVariableValue()(VariableName, subaName, GetParentSubassembly());
            }
            var retVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if(Points != null && Points.Count() > 0)
            {
                foreach(var p in Points)
                {
                    if(p.IsVirtual)
                    {
                        p.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return retVal;
        }
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetSubassemblyName;
        }
        public override bool UseGetLabelText()
        {
            return true;
        }
        public override string GetNonGeometryLabelText()
        {
            // The label shows the target, so a VariableName of "MyVar" gives "SaName => MyVar".
            return string.Format("SaName => {0}", VariableName);
        }
    }
}
