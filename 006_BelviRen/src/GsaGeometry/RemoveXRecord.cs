/*
 * RemoveXRecordBase is an abstract flow geometry that removes a stored record when it runs outside
 * ConstructionFps. It resolves XRecordPath and XRecordKey as parameter expressions and asks the
 * runtime utilities to remove that key at the current station. It then marks its virtual points as
 * Flow_ModifyVariable. Subclasses provide only the label text, which is shown in place of geometry
 * labels. FindErrors reports a blank path ahead of any errors from the base class. RemoveXRecord
 * is an empty internal class.
 */
namespace BelviRen.GsaGeometry {
	using System;
	using System.Collections.Generic;
	using System.Linq;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Collections;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;
	using BelviRen.Properties;

	internal class RemoveXRecord {
		public RemoveXRecord() {
		}
	}



	[Serializable]
	[GeometrySubcategory( "XRecord" )]
	public abstract class RemoveXRecordBase
		: Logical.SingleVirtualPointFlowBase
		{

		protected abstract string GetMyLabelText();

		public RemoveXRecordBase()
			: base() {

			XRecordKey = string.Empty;
			XRecordPath = "..(CORRIDOR)/(CURRENT_ASSEMBLY)";


		}


		[Param( "XRecord Key", ParamAttribute.ParamTypeEnum.XRecordKey )]
		public string XRecordKey { get; set; }

		[Param( "XRecord Path", ParamAttribute.ParamTypeEnum.XRecordPath )]
		public string XRecordPath { get; set; }


		public override bool IsGetGeometryImplemented() { return true; }

		public override bool GetGeometry( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes ) {

			SaRtUtils.GetSide()();
			bool rVal = base.GetGeometry( Mode, SaRtUtils, out Points, out Links, out Shapes );

			var rRefExists = false;
			// Removal is attempted only when the reference point exists.
			SaRtUtils.GetRefPoint()( this.RefPoint, out rRefExists );

			if ( Mode != SaMode.ConstructionFps ) {
				// The raw key text must be non-blank before any resolution is attempted.
				if ( rRefExists == true && XRecordKey.Trim() != string.Empty ) {
					var path = SaRtUtils.GetParamValue()( XRecordPath, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse( RefPoint ), SaRtUtils.GetSide()() );

					var key = SaRtUtils.GetParamValue()( XRecordKey, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse( RefPoint ), SaRtUtils.GetSide()() ).Trim();
					if ( key == string.Empty ) {
						// If the key resolves to empty, the key array holds a single null entry.
						SaRtUtils.RemoveXRecord()( path, new string[ 1 ], GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()() );

					} else {
						SaRtUtils.RemoveXRecord()( path, new string[] { key }, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()() );
					}

				}

			}

			// Only virtual points are retyped; other points keep the type set by the base class.
			if ( Points.IsNullOrEmpty() == false && Points.Count() > 0 ) {
				foreach ( var p in Points ) {
					if ( p.IsVirtual ) {
						p.PointType = PointTypeEnum.Flow_ModifyVariable;
					}
				}
			}

			return rVal;
		}

		public override IEnumerable<string> FindErrors() {

			var Result = new List<string>();
			var rXRec = base.FindErrors();

			// The path is checked as raw text, so a path expression that resolves to empty is not
			// reported here.
			if ( XRecordPath.Trim() == string.Empty ) {
				Result.Add( Resources.XRecordPathIsNotSpecified );
			}

			if ( rXRec != null && rXRec.Count() > 0 ) {
				Result.AddRange( rXRec );
			}

			return Result;
		}


		public override bool UseGetLabelText() { return true; }
		public override string GetNonGeometryLabelText() {
			return GetMyLabelText();
		}

	}
}
