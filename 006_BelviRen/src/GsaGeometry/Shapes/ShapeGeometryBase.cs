/*
 * Abstract base for shape geometry types. It adds only a virtual default codes list, which stays
 * empty unless a subclass overrides it.
 */
namespace BelviRen.GsaGeometry.Shapes {
	using System;

	using BelviRen.Enumerations;
	using BelviRen.SaGeometryBase;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;

	[Serializable]
	public abstract class ShapeGeometryBase : GsaGeometryBase, IShapeComponent {
		public virtual string GetDefaultCodesList() {
			return string.Empty;
		}

		protected ShapeGeometryBase()
			: base() {
		}
	}
}
