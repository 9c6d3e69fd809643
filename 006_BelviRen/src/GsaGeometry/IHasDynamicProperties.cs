/*
 * Geometry with properties built at runtime lists them as parameters and sets them by name. It
 * also keeps a cache of grid entries and names their category.
 */
using System.Collections.Generic;
using BelviRen.Parameters;
using CdRtUiAttributes.PropertyGrid;

namespace BelviRen.GsaGeometry
{
	public interface IHasDynamicProperties
	{
		IEnumerable<ParameterBase> GetDynamicProperties();
		void SetProperty(string name, object value);

		[Ignore]
		DynamicProperty[] DynamicPropertiesCache { get; set; }

		string GetDynamicPropertiesCategoryName();
	}
}
