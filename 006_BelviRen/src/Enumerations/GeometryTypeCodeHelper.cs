using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Logical;
using BelviRen.GsaGeometry.Logical.Intellassembly;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.GsaGeometry.Shapes;
using BelviRen.Utilities;
using MoreLinq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
namespace BelviRen.Enumerations
{
	public static class GeometryTypeCodeHelper
	{
		public static GeometryTypeCodeEnum GetCommandTypeCode<T>()
			where T : GsaGeometryBase
		{
			return GeometryTypeCodeHelper.GetGeometryTypeCode(typeof(T));
		}

		/// <summary>
		/// Fallback code by component kind, checked in the order point, link, logical, shape; a
		/// type matching none gets Undefined.
		/// </summary>
		public static GeometryTypeCodeEnum GetDefaultCommandTypeCode(this Type T)
		{
			GeometryTypeCodeEnum ret = GeometryTypeCodeEnum.Undefined;
			if (T.IsPointComponent())
			{
				return GeometryTypeCodeEnum.DeltaElevationDeltaOffset;
			}

			if (T.IsLinkComponent())
			{
				return GeometryTypeCodeEnum.Link;
			}

			if (T.IsLogicalComponent())
			{
				return GeometryTypeCodeEnum.RPNCalculator;
			}

			if (T.IsShapeComponent())
			{
				return GeometryTypeCodeEnum.Shape;
			}

			return ret;
		}

		/// <summary>
		/// Types are visited in name order, so when two types share a code the one later by name
		/// wins the map entry.
		/// </summary>
		private static void _RebuildGeometryTypeMap()
		{
			GeometryTypeCodeAttribute tca;

			// loop all types and find the GeometryTypeCodeAttribute
			foreach (Type t in _GetAllGeomTypes().OrderBy<Type, string>(t => t.Name.Split(".".ToCharArray()).LastOrDefault<string>()))
			{
				tca = t.GetCustomAttributes(typeof(GeometryTypeCodeAttribute), false).FirstOrDefault() as GeometryTypeCodeAttribute;
				if (tca.IsNotNull() && tca.GeomTypeCode != GeometryTypeCodeEnum.Undefined)
				{
					if (_GeometryTypeMap.ContainsKey(tca.GeomTypeCode))
					{
						_GeometryTypeMap[tca.GeomTypeCode] = t;
					}
					else
					{
						_GeometryTypeMap.Add(tca.GeomTypeCode, t);
					}
				}
				else
				{
					// Types with no attribute, or with Undefined, are recorded here and left out
					// of the map.
					_FailedGeometryComponents.Add(t);
				}
			}
		}

		/// <summary>
		/// Builds the geometry type map if it has not been built yet
		/// </summary>
		public static void BuildGeometryTypeMap()
		{
			// Builds only while the map is empty; types loaded after the first build are not
			// picked up.
			if (_GeometryTypeMap.Count == 0)
			{
				_RebuildGeometryTypeMap();
			}
		}

		/// <summary>
		/// get a TypeCode for a specified type
		/// </summary>
		/// <param name="T"></param>
		/// <returns></returns>
		public static GeometryTypeCodeEnum GetGeometryTypeCode(this Type T)
		{
			GeometryTypeCodeEnum ret = GeometryTypeCodeEnum.Undefined;
			BuildGeometryTypeMap();

			// KeyValuePair is a struct, so FirstOrDefault never yields null; with no match the key
			// is the enum default, which only reaches the fallback below if that default equals
			// Undefined.
			var f = _GeometryTypeMap.FirstOrDefault(kvp => kvp.Value == T);
			if (f.IsNotNull())
			{
				ret = f.Key;
			}

			if (ret != GeometryTypeCodeEnum.Undefined)
			{
				return ret;
			}

			// secondly, if we still cannot find a match for the specified type, we'll 
			// return the default type code for its kind of component
			return GetDefaultCommandTypeCode(T);
		}

		/// <summary>
		///  look up the TypeCode in the map and get the type associated with it
		/// </summary>
		/// <param name="TypeCode"></param>
		/// <returns></returns>
		public static Type GetGeometryType(GeometryTypeCodeEnum TypeCode)
		{
			// Does not build the map itself; before a build every code returns null.
			if (!_GeometryTypeMap.ContainsKey(TypeCode))
			{
				return null;
			}

			return _GeometryTypeMap[TypeCode];
		}

		/// <summary>
		/// check that the catalog can be opened be the active service level,
		/// used for Option with inCatalog and atEditTime
		/// </summary>
		/// <param name="Catalog"></param>
		/// <returns></returns>
		public static IEnumerable<string> ValidateCatalog(SubassemblyCatalog Catalog, int Option)
		{
			// Option is taken as a FeatureSetEnum code; the result lists each disallowed component
			// as "subassembly name:type code".
			return _ValidateCatalogInternal(Catalog, Option);
		}

		private static IEnumerable<string> _ValidateCatalogInternal(SubassemblyCatalog Catalog, int FeatureSetCode)
		{
			List<string> ret = new List<string>();
			FeatureSetEnum FeatureSet = FeatureSetEnum.Unlicensed;
			try
			{
				// Casting an int to an enum does not throw, so an out-of-range code passes through
				// unchanged rather than becoming Unlicensed.
				FeatureSet = (FeatureSetEnum)FeatureSetCode;
			}
			catch (Exception)
			{
				FeatureSet = FeatureSetEnum.Unlicensed;
			}

			List<Type> AllowableTypeList = _GetAllActivatedGeometryTypesInternal(FeatureSet);
			IEnumerable<GsaGeometryBase> disallowedComponents;
			foreach (Subassembly S in Catalog.Items)
			{
				disallowedComponents = S.GeometryList.Items.Where(g => !AllowableTypeList.Contains(g.GetType()));
				if (disallowedComponents != null && disallowedComponents.Count() > 0)
				{
					foreach (GsaGeometryBase g in disallowedComponents)
					{
						// Keeps only the last dot-separated segment of the type code's text.
						ret.Add(string.Format("{0}:{1}", S.Name, g.GeometryTypeCode.ToString().Split(".".ToCharArray()).Last()));
					}
				}
			}

			return ret;
		}

		/// <summary>
		/// Gets all activated geometry types for the specified FeatureSet
		/// </summary>
		/// <returns></returns>
		public static List<Type> GetAllTypes(FeatureSetEnum FeatureSet)
		{
			return _GetAllActivatedGeometryTypesInternal(FeatureSet);
		}

		private static IEnumerable<Type> _GetAllGeomTypes()
		{
			Assembly CurrentAssembly = Assembly.GetExecutingAssembly();

			// Only public, concrete subclasses of GsaGeometryBase in this assembly are considered.
			IEnumerable<Type> res = CurrentAssembly.GetExportedTypes().Where(t => t.IsSubclassOf(typeof(GsaGeometryBase)));
			return res.Where(t => !t.IsAbstract).ToArray();
		}


		/// <summary>
		/// Gets the allowed types for the specified FeatureSet. If you come looking for needed to permit a new type
		/// this is the *one* place you need to modify. No changes are needed in the UI code, Just
		/// add the type to the corresponding FS type block below...
		/// </summary>
		private static List<Type> _GetAllActivatedGeometryTypesInternal(FeatureSetEnum FeatureSet)
		{
			// The feature set may be raised here before any rule below is applied.
			FeatureSetUtilities.ApplyFeatureSetOverride(ref FeatureSet); // may hard block to a greater FS by owner's license production type, this handles that
			List<Type> RetVal = new List<Type>();

			// EV001 temporary pointless non-enum condition using many data types, must live for every version released with enterprise version,
			// or until the appropriate license dat set provides for a new locked type.
			#region EV001 gambit
			if (FeatureSet == FeatureSetEnum.StandardEdition && Properties.Settings.Default.ComponentSwitches.Contains("EV_Brivalin_001"))
			{
				RetVal.Add(typeof(ComplexLinkFromInvokedSubassemblyLinks));
				RetVal.Add(typeof(ComplexLinkFromMarkedPoints));
			}
			#endregion

			try
			{
				BuildGeometryTypeMap();
				foreach (Type a in _GeometryTypeMap.Values.Where(t => !RetVal.Contains(t)))
				{
					MinimumFeatureSetAttribute minFSA = a.GetCustomAttributes(typeof(MinimumFeatureSetAttribute), false).Cast<MinimumFeatureSetAttribute>().FirstOrDefault();
					// Types without MinimumFeatureSetAttribute are never allowed; comparison
					// relies on the enum's numeric order of editions.
					if (minFSA.IsNotNull() && FeatureSet >= minFSA.MinimumFeatureSet)
					{
						RetVal.Add(a);
					}
				}
			}
			catch (System.Exception)
			{
			}
			return RetVal;
		}

		private static Dictionary<GeometryTypeCodeEnum, Type> _GeometryTypeMap = new Dictionary<GeometryTypeCodeEnum, Type>();
		private static List<Type> _FailedGeometryComponents = new List<Type>();

		public static GsaGeometryBase CreateInstanceOfType(GeometryTypeCodeEnum TypeCode)
		{
			return CreateInstanceOfType(TypeCode, false);
		}

		public static GsaGeometryBase CreateInstanceOfType(GeometryTypeCodeEnum TypeCode, bool SetDefaultValues)
		{
			GsaGeometryBase ret = null;
			// An unmapped code makes GetGeometryType return null, which Activator.CreateInstance
			// rejects with an exception.
			ret = (GsaGeometryBase)Activator.CreateInstance(GetGeometryType(TypeCode));
			if (SetDefaultValues)
			{
				IRequiresSetDefaultValuesInEditor defaults = ret as IRequiresSetDefaultValuesInEditor;
				if (defaults != null)
				{
					defaults.SetDefaultValues();
				}
			}
			return ret;
		}

		public static List<Type> GetAllPointTypes(FeatureSetEnum FeatureSet)
		{
			return GetAllTypes(FeatureSet).Where<Type>(t => t.IsPointComponent()).ToList(); ;
		}

		public static List<Type> GetAllFlowTypes(FeatureSetEnum FeatureSet)
		{
			return GetAllTypes(FeatureSet).Where<Type>(t => t.IsLogicalComponent()).ToList();
		}

		public static List<Type> GetAllLinkTypes(FeatureSetEnum FeatureSet)
		{
			return GetAllTypes(FeatureSet).Where<Type>(t => t.IsLinkComponent()).ToList();
		}

		public static List<Type> GetAllShapeTypes(FeatureSetEnum FeatureSet)
		{
			return GetAllTypes(FeatureSet).Where<Type>(t => t.IsShapeComponent()).ToList();
		}

		public static List<Type> GetAllOriginTypes(FeatureSetEnum FeatureSet)
		{
			// IntellassemblyOrigin is offered only in Ultimate Edition, with no feature set
			// override applied here.
			if (FeatureSet != FeatureSetEnum.UltimateEdition)
			{
				return new List<Type>(new Type[] { typeof(Origin) });
			}
			else
			{
				return new List<Type>(new Type[] { typeof(Origin), typeof(IntellassemblyOrigin) });
			}
		}

		public static bool IsOrigin(this Type GeometryType)
		{
			return (GeometryType.IsSubclassOf(typeof(Origin)) || GeometryType == typeof(Origin));
		}

		public static bool IsPointComponent(this Type GeometryType)
		{
			return (GeometryType.IsSubclassOf(typeof(PointGeometryBase)) || GeometryType == typeof(PointGeometryBase));
		}

		public static bool IsLinkComponent(this Type GeometryType)
		{
			// Complex links with a reference point count as links even when not derived from
			// LinkBase.
			bool ret = (GeometryType.IsSubclassOf(typeof(LinkBase))
				|| GeometryType.IsSubclassOf(typeof(ComplexLinkWithRefPointBase))
				|| GeometryType == typeof(LinkBase)
				|| GeometryType == typeof(ComplexLinkWithRefPointBase));
			return ret;
		}

		public static bool IsShapeComponent(this Type GeometryType)
		{
			// Implementing IShapeComponent is enough, without deriving from ShapeGeometryBase.
			bool ret = GeometryType.ImplementsInterface<IShapeComponent>() || (GeometryType.IsSubclassOf(typeof(ShapeGeometryBase)) || GeometryType == typeof(ShapeGeometryBase));
			return ret;
		}

		public static bool IsLogicalComponent(this Type GeometryType)
		{
			return (GeometryType.IsSubclassOf(typeof(LogicalGeometryBase)) || GeometryType == typeof(LogicalGeometryBase));
		}

	}
}
