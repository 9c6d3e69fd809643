/*
 * Base for flow steps that copy many values between an XRecord and a subassembly's parameters or
 * internal variables in one step. Each value is matched by key. Subclasses choose four things: the
 * direction (IsGet), the target collection (TargetParamCollectionIsInternalVars), the candidate
 * parameters, and the label source. GetGeometry builds the base geometry and resolves a regex
 * filter. When the mode permits, it selects catalog keys that both pass the filter and name a
 * non-target parameter. It then reads those keys from the XRecord into the targets, or writes the
 * targets' current values to it. The filter used is cached so the label can show it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Xml.Serialization;

using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Math;
using SybeTraAppUtils.MiscCode;

using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.CustomSerializers;
using BelviRen.DataStorage;
using BelviRen.Enumerations;
using BelviRen.Generic;
using BelviRen.Helpers;
using BelviRen.Parameters;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using BelviRen.SaGeometryBase.GeometricEntities;

using GsaCorridor;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
	[Serializable()]
	[GeometrySubcategory("XRecord")]
	public abstract class MultiXRecordBase : SingleVirtualPointFlowBase
	{
		#region Protected Abstract Methods

		protected abstract IEnumerable<ParameterBase> GetParamList();
		protected abstract bool TargetParamCollectionIsInternalVars();
		protected abstract bool IsGet();
		protected abstract string GetValueSourceForLabel();

		#endregion Protected Abstract Methods

		#region Private Storage

		/// <summary>
		/// Set on every GetGeometry call and read by GetNonGeometryLabelText. The label shows an
		/// empty filter until geometry has been built once.
		/// </summary>
		private string CachedFilterMatchPattern = string.Empty;

		#endregion Private Storage

		#region Constructor

		public MultiXRecordBase()
			: base()
		{
			// Both of these are resolved through GetParamValue before use. The default filter ".+"
			// accepts any key with at least one character.
			XRecordPath = @"..(CORRIDOR)/(CURRENT_ASSEMBLY)";
			XRecordKeyFilter = ".+";
			ApplyInLayoutMode = "No";
		}

		#endregion Constructor

		#region Public Storage

		[Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
		public string ApplyInLayoutMode { get; set; }

		[Param("XRecord Path", ParamAttribute.ParamTypeEnum.XRecordPath)]
		public string XRecordPath { get; set; }

		[Param("XRecord Key Filter Match Pattern", ParamAttribute.ParamTypeEnum.GenericString)]
		public string XRecordKeyFilter { get; set; }

		#endregion Public Storage

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		private IEnumerable<string> GetXRecordKeys()
		{
			return GetParentSubassembly().GetCatalog().XRecKeys;
		}

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
			out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			double Side = SaRtUtils.GetSide()();
			// The base geometry is built first, so Points holds its result for the retyping at the
			// end, whether or not any data is transferred.
			bool Result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

			bool IsSide = false;
			SaRtUtils.GetRefPoint()(RefPoint, out IsSide);

			string FilterMatchPattern = SaRtUtils.GetParamValue()(XRecordKeyFilter, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side);
			// A filter that resolves to blank falls back to ".+" rather than matching everything,
			// including empty keys.
			if (FilterMatchPattern.Trim() == string.Empty)
			{
				FilterMatchPattern = ".+";
			}
			CachedFilterMatchPattern = FilterMatchPattern;

			// Transfers run in every non-layout mode. In layout mode they run only if the host is
			// not SaS and ApplyInLayoutMode starts with "y" or "Y".
			if (Mode != SaMode.Layout || (!(SaRtUtils.GetHostIsSaS()()) && ApplyInLayoutMode.ToLower().StartsWith("y")))
			{
				IEnumerable<ParameterBase> ParamList = GetParamList();

				if (IsSide)
				{
					string XRecPath = SaRtUtils.GetParamValue()(XRecordPath, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());

					// Keys are tested against the regex before trimming. IsMatch is unanchored:
					// for example, "D.*" accepts the key " Depth ", which becomes "Depth". An
					// invalid pattern throws when the loop below enumerates this query.
					IEnumerable<string> XRecKeys = GetXRecordKeys()
						.Where(k => (new Regex(FilterMatchPattern)).IsMatch(k))
						.Select(key => key.Trim())
						.Where(key => key != string.Empty);

					Dictionary<string, string> GetSetValues = new Dictionary<string, string>();
					List<string> ListForGet = new List<string>();

					foreach (string key in XRecKeys)
					{
						// A key qualifies only if it equals the trimmed name of a parameter that
						// is not a TargetParameter subclass.
						IEnumerable<ParameterBase> MatchingParams
							= ParamList
								.Where(p => (!(p.GetType().IsSubclassOf(typeof(TargetParameter)))))
								.Where(p => p.Name.Trim() == key);

						if (MatchingParams != null && MatchingParams.Count() > 0)
						{
							if (IsGet())
							{
								if (MatchingParams != null && MatchingParams.Count() > 0)
								{
									ListForGet.Add(key);
								}
							}
							else
							{
								// For a set, the value to write is fetched by prefixing the key
								// with "\\UV" for internal variables or "\\XP" otherwise, then
								// resolving that string through GetParamValue.
								StringBuilder ParamName = new StringBuilder();
								if (TargetParamCollectionIsInternalVars())
								{
									ParamName.Append(@"\\UV");
								}
								else
								{
									ParamName.Append(@"\\XP");
								}
								ParamName.Append(key.Trim());
								string ParamValue = SaRtUtils.GetParamValue()(ParamName.ToString(), GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side);

								GetSetValues.Add(key, ParamValue);
								ParamName.Length = 0;
								ParamName = null;
							}
						}
					}
					if (IsGet())
					{
						if (ListForGet.Count > 0)
						{
							// The XRecord read returns its own key/value dictionary, which
							// replaces the empty one. Its entries go to variables or parameters
							// according to TargetParamCollectionIsInternalVars.
							GetSetValues = SaRtUtils.GetXRecord()(XRecPath, ListForGet, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()());
							if (GetSetValues != null && GetSetValues.Count > 0)
							{
								if (TargetParamCollectionIsInternalVars())
								{
									foreach (KeyValuePair<string, string> kvp in GetSetValues)
									{
										SaRtUtils.SetVariableValue()(kvp.Key, kvp.Value, GetParentSubassembly());
									}
								}
								else
								{
									foreach (KeyValuePair<string, string> kvp in GetSetValues)
									{
										SaRtUtils.SetParamValue()(kvp.Key, kvp.Value, GetParentSubassembly());
									}
								}
							}
						}
					}
					else
					{
						// A write happens only when at least one key produced a value, so an empty
						// filter result leaves the XRecord untouched.
						if (GetSetValues.Count() > 0)
						{
							SaRtUtils.SetXRecord()(XRecPath, GetSetValues, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()());
						}
					}
				}
			}

			if (Points != null && Points.Count() > 0)
			{
				foreach (ISaPointBase Point in Points)
				{
					if (Point.IsVirtual)
					{
						// Virtual points are retyped as XRecord or assembly-parameter modifiers
						// according to the target collection.
						Point.PointType = TargetParamCollectionIsInternalVars() ? PointTypeEnum.Flow_ModifyXRecord : PointTypeEnum.Flow_ModifyAssemblyParameter;
					}
				}
			}
			return Result;
		}

		public override IEnumerable<string> FindErrors()
		{
			List<string> Result = new List<string>();
			IEnumerable<string> Errors = base.FindErrors();

			// Both checks trim first, and this step's errors come before the base class's.
			if (XRecordPath.Trim() == string.Empty)
			{
				Result.Add(Resources.XRecordPathIsNotSpecified);
			}
			if (XRecordKeyFilter.Trim() == string.Empty)
			{
				Result.Add(Resources.XRecordKeyFilterMatchPatternIsNotSpecified);
			}

			if (Errors != null && Errors.Count() > 0)
			{
				Result.AddRange(Errors);
			}
			return Result;
		}

		public override bool UseGetLabelText()
		{
			return true;
		}

		public override string GetNonGeometryLabelText()
		{
			// Example: a get with filter ".+" gives the label
			// GetXRecord(multi:Filter=".+")=>source, where source is whatever
			// GetValueSourceForLabel returns.
			string Result = IsGet() ?
				string.Format("GetXRecord(multi:Filter=\"{0}\")=>{1}", CachedFilterMatchPattern, GetValueSourceForLabel())
				: string.Format("SetXRecord(multi:Filter=\"{0}\")<={1}", CachedFilterMatchPattern, GetValueSourceForLabel());
			return Result;
		}
	}
}
