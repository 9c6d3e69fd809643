/*
 * Abstract base for geometries that need a second reference point. It adds RefPoint2, defaulting
 * to "-1", relabels RefPoint in the editor, reports both ids and turns off manual link adding.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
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
	[GeometrySubcategory("Intersections")]
	public abstract class IntersectBase : PointGeometryBase {

		public IntersectBase() {
			RefPoint2 = "-1";
		}

		#region Serializable Properties

		[BelviRen.Param("Reference Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
		public string RefPoint2 { get; set; }

		#endregion

		/// <summary>
		/// Returns true only for RefPoint; every other name returns false without consulting the
		/// base class.
		/// </summary>
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName) {
			NewDisplayName = string.Empty;

			if (propertyName == "RefPoint") {
				NewDisplayName = "Reference Point 1 Id";
			}

			return NewDisplayName != string.Empty;
		}

		/// <summary>
		/// Union removes duplicates, so a RefPoint2 equal to an inherited reference id is listed
		/// once.
		/// </summary>
		public override IEnumerable<string> GetMyRefPointIds() {
			return base.GetMyRefPointIds().Union(new string[] { RefPoint2 });
		}
		public override bool AllowAddLink() {
			return false;
		}
	}
}
