namespace BelviRen.GsaGeometry {
	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Collections;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;
	using BelviRen.Properties;
}
