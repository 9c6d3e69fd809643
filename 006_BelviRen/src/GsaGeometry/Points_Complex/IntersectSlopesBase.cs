/*
 * Abstract base that adds two slope parameters, each defaulting to -0.25, to the
 * two-reference-point base; FilletCurve reads them as the grades of its two lines.
 */
using System;
using System.ComponentModel;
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
	public abstract class IntersectSlopesBase : IntersectBase {

		#region Constructor
		public IntersectSlopesBase() {
			Slope1 = "-0.25";
			Slope2 = "-0.25";
		}
		#endregion

		#region Serializable Properties

		[BelviRen.Param("Slope1", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
		public virtual string Slope1 { get; set; }

		[BelviRen.Param("Slope2", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
		public virtual string Slope2 { get; set; }

		#endregion

		/// <summary>
		/// Returns the same answer as IntersectBase, so link adding stays off for every derived
		/// geometry.
		/// </summary>
		public override bool AllowAddLink() {
			return false;
		}
	}
}
