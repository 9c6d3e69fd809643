/*
 * Geometry with one reference point id, declared as a point-id parameter.
 */
namespace BelviRen.GsaGeometry
{
	public interface IGeomWithRefPt : IGeomWithRefPoints
	{
		[Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false)]
		string RefPoint { get; set; }
	}
}
