/*
 * Defines a smaller variant of Dike_CaltransTypeD that keeps its point-building and locking logic
 * and changes only the default dimensions, the point code and the reported type code.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Media3D;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Collections;
using SybeTraAppUtils.MemoryUtils;
using SybeTraAppUtils.IOUtils;
namespace BelviRen.GsaGeometry.Points_Complex {
	[Serializable]
	[GeometrySubcategory("CalTrans")]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.Dike_CaltransTypeE)]
	public class Dike_CaltransTypeE : Dike_CaltransTypeD {

		#region Constructor
		/// <summary>
		/// The base constructor runs first, so these assignments replace the Type D defaults.
		/// </summary>
		public Dike_CaltransTypeE() {
			Height = "4\"";
			FrontFaceWidth = "12\"";
			BaseWidth = "16\"";
			FrontFaceSlope = "0.25";
			Radius1 = "1\"";
			Radius2 = "1\"";
			NumSegs = "4";
			PointCodes = "DikeTypeE";
		}
		#endregion

		#region "Non-Geometry Implementation"
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.Dike_CaltransTypeE;
		}
		#endregion
	}
}
