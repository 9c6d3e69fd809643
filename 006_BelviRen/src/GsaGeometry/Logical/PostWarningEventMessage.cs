/*
 * Acts as a flow node that, outside Construction mode and only when its reference point resolves,
 * evaluates the Message parameter text and hands it to the runtime's PostWarning delegate.
 * Geometry then comes from SingleVirtualPointFlowBase, and each virtual point it returns is tagged
 * Flow_PostWarningMessage. The remaining overrides give the type code and a fixed label.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Math;
using SybeTraAppUtils.Xml;
using SybeTraAppUtils;
using SybeTraAppUtils.Extensions;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

#endregion

namespace BelviRen.GsaGeometry.Logical
{
	//--------------------------------------------------------------------------------
	//--------------------------------------------------------------------------------
	//--------------------------------------------------------------------------------
	/// <summary>
	/// PostWarningEventMessage Geometry Class
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.PostWarningEventMessage)]
	[GeometrySubcategory("Messaging")]
	[MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
	public class PostWarningEventMessage : SingleVirtualPointFlowBase
	{

		//--------------------------------------------------------------------------------

		public PostWarningEventMessage()
		{
			// Empty rather than null, so evaluation always receives a string even before a warning
			// text is entered.
			Message = string.Empty;
		}

		//-----------------------------------------------------------------------------------------------------------

		[Param("Warning Message", ParamAttribute.ParamTypeEnum.MessageText, Category = "Misc")]
		public string Message { get; set; }

		//--------------------------------------------------------------------------------

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
										 out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			// Construction mode never posts. Every other mode posts on each call, before the base
			// geometry is produced.
			if (Mode != SaMode.Construction)
			{
				bool RefPointExists = false;
				// Only the existence flag matters here. The resolved point itself is not kept.
				SaRtUtils.GetRefPoint()(RefPoint, out RefPointExists);

				if (RefPointExists)
				{
					// int.Parse throws on a non-integer RefPoint. The evaluated text, not the raw
					// Message, is what gets posted.
					SaRtUtils.PostWarning()(SaRtUtils.GetParamValue()(Message, GetParentSubassembly(), SaRtUtils.GetPoint(),
						int.Parse(RefPoint), SaRtUtils.GetSide()()));
				}
			}
            
            // Runs in every mode, so the point is produced even when no warning was posted.
            bool returnVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null && Points.Count() > 0)
            {
                foreach (ISaPointBase point in Points)
                {
                    // Non-virtual points from the base are left with their own type.
                    if (point.IsVirtual)
                        point.PointType = PointTypeEnum.Flow_PostWarningMessage;
                }
            }

            return returnVal;
        }

        //--------------------------------------------------------------------------------

        public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		//--------------------------------------------------------------------------------

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.PostWarningEventMessage;
		}

		public override string GetNonGeometryLabelText()
        {
			// Used as the label because UseGetLabelText returns true.
			return "WarningMsg!";
        }

        public override bool UseGetLabelText()
        {
			return true;
        }
        //--------------------------------------------------------------------------------
        //--------------------------------------------------------------------------------
    }
}
