/*
 * Defines a variant of Dike_CaltransTypeA that keeps that class's geometry and changes only the
 * default dimension values, the point code and the reported type code.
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
	[GeometryTypeCode(GeometryTypeCodeEnum.Dike_CaltransTypeF)]
	[GeometrySubcategory("CalTrans")]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	public class Dike_CaltransTypeF : Dike_CaltransTypeA {

		#region Constructor
		/// <summary>
		/// The base constructor runs first, so these assignments replace its defaults.
		/// </summary>
		public Dike_CaltransTypeF() {
			FrontFace_dx = "2\"";
			FrontFace_dy = "4\"";
			BackFace_dx = "2\"";
			BackFace_dy = "4\"";
			TopWidth = "4\"";
			PointCodes = "DikeTypeF";
		}
		#endregion

		#region "Non-Geometry Implementation"
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.Dike_CaltransTypeF;
		}
		#endregion
	}
}
