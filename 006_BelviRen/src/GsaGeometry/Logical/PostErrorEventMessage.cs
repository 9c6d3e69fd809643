/*
 * Acts as a flow node that, outside Construction mode and only when its reference point resolves,
 * evaluates the Message parameter text and passes the result to the runtime's PostError delegate.
 * It then lets SingleVirtualPointFlowBase build the geometry, and tags every virtual point in that
 * output as Flow_PostErrorMessage. The other overrides supply a fixed label and the type code.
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
	/// PostErrorEventMessage Geometry Class
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.PostErrorEventMessage)]
	[GeometrySubcategory("Messaging")]
	[MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
	public class PostErrorEventMessage : SingleVirtualPointFlowBase
	{

		//--------------------------------------------------------------------------------

		public PostErrorEventMessage()
		{
			// Starts empty rather than null, so the value given to GetParamValue is a string even
			// when no message has been entered.
			Message = string.Empty;
		}

		//-----------------------------------------------------------------------------------------------------------

		[Param("Error Message", ParamAttribute.ParamTypeEnum.MessageText, Category = "Misc")]
		public string Message { get; set; }

		//--------------------------------------------------------------------------------

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
										 out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			// Posting is skipped in Construction mode. In any other mode it happens on every call,
			// before the base geometry is built.
			if (Mode != SaMode.Construction)
			{
				bool RefPointExists = false;
				// The returned point is discarded. Only the existence flag is used, to decide
				// whether to post.
				SaRtUtils.GetRefPoint()(RefPoint, out RefPointExists);

				if (RefPointExists)
				{
					// int.Parse throws if RefPoint is not an integer string. The message text is
					// evaluated together with the parent subassembly, the current point, that id
					// and the side value before it is posted.
					SaRtUtils.PostError()(SaRtUtils.GetParamValue()(Message, GetParentSubassembly(), SaRtUtils.GetPoint(),
						int.Parse(RefPoint), SaRtUtils.GetSide()()));
				}
			}

            // The base builds the points whether or not anything was posted, so the node still
            // yields geometry in Construction mode.
            bool returnVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            if (Points != null && Points.Count() > 0)
			{
				foreach (ISaPointBase point in Points)
				{
					// Only virtual points are retagged. Any non-virtual point from the base keeps
					// its type.
					if (point.IsVirtual)
						point.PointType = PointTypeEnum.Flow_PostErrorMessage;
				}
			}
            
            return returnVal;
        }

		//--------------------------------------------------------------------------------

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

        public override string GetNonGeometryLabelText()
        {
			// Shown as the node label because UseGetLabelText below returns true.
			return "ErrorMsg!";
        }

        public override bool UseGetLabelText()
        {
			return true;
        }

        //--------------------------------------------------------------------------------

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.PostErrorEventMessage;
		}

		//--------------------------------------------------------------------------------
		//--------------------------------------------------------------------------------
		//--------------------------------------------------------------------------------
	}
}
