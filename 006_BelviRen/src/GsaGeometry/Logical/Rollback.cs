/*
 * A rollback flow point: it creates one point on a target point and, outside layout, collapses the
 * geometry that fed the target. In layout mode, GetGeometry places the new point at the target
 * shifted by the layout offsets. It joins the reference point to it with a link tessellated along
 * a parabola, and adds an extension line back to the target when shifted. In other modes, the new
 * point takes the target's coordinates. TraceForward then visits earlier geometries that list the
 * target as a reference point, recursively marking their points as not existing and moving them
 * onto the target. PointId takes part in the usual renumbering through the point-id overrides.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Xml.Serialization;
using System.Windows;

using SybeTraAppUtils.MiscCode;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Math;

using BelviRen.Properties;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.CustomSerializers;
using BelviRen.DataStorage;
using BelviRen.Enumerations;
using BelviRen.Generic;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using BelviRen.SaGeometryBase.GeometricEntities;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
	[Serializable()]
	[GeometrySubcategory("Flow Control")]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.Rollback)]
	public class Rollback : LogicalGeometryBase, IGeomWithRefPt, IGeomWithRefPoints, IRequiresSetDefaultValuesInEditor
	{
		#region Constructor

		public Rollback()
			: base()
		{
			// TargetPointId starts as "-1" until a target is chosen. The layout offsets start at
			// zero, so no extension line is drawn by default.
			TargetPointId = "-1";
			LayoutDeltaElevation = "0";
			LayoutDeltaOffset = "0";
			NumSegs = "16";
		}

		public virtual void SetDefaultValues()
		{
			// Replaces the constructor's 16 segments with the user setting when the editor
			// requests defaults.
			NumSegs = Settings.Default.RollbackLinkTessNumDivisions.ToString();
		}

		#endregion Constructor

		#region Public Storage

		[Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
		public string NumSegs { get; set; }

		[Param("Target Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
		public string TargetPointId { get; set; }

		[Param("Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string PointId { get; set; }

		[Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
		public string LayoutDeltaOffset { get; set; }

		[Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaElevation, false, Category = "Layout Geometry")]
		public string LayoutDeltaElevation { get; set; }

		#endregion Public Storage

		#region My Point Ids

		public override IEnumerable<string> GetMyRefPointIds()
		{
			// Union adds the target to the base reference ids and drops a duplicate if the base
			// already lists it.
			return base.GetMyRefPointIds().Union(new string[] { TargetPointId });
		}

		#endregion My Point Ids

		#region My Geometry Type Code

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.Rollback;
		}

		#endregion My Geometry Type Code

		#region Layout Geometry Methods

		public override List<string> GetMyPointIds()
		{
			return new List<string> { PointId };
		}

		public override void SetMyPointIds(int seed)
		{
			PointId = seed.ToString(); ;
		}

		public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
		{
			return "(" + PointId.ToString() + ")";
		}

		public override Point[] GetLayoutGeometry(GetPointCoordsDelegate GetPointGeometryMethod)
		{
			// The raw offsets are added here with no side factor; GetGeometry multiplies the
			// offset by the side.
			Point TargetPointCoords = GetPointGeometryMethod(TargetPointId);

			double LayoutXOffset, LayoutElevationOffset;
			ConversionUtils.TryParseDouble(this.LayoutDeltaOffset, out LayoutXOffset);
			ConversionUtils.TryParseDouble(this.LayoutDeltaElevation, out LayoutElevationOffset);
			TargetPointCoords.X += LayoutXOffset;
			TargetPointCoords.Y += LayoutElevationOffset;

			return new Point[] { TargetPointCoords };
		}

		#endregion Layout Geometry Methods

		#region Change Point Id Range Method

		/// <summary>
		/// Only a numeric PointId at or above StartAt shifts. For example, with StartAt 10 and
		/// Offset 5, "12" becomes "17" and "8" stays. A non-numeric id is left unchanged.
		/// </summary>
		public override void OffsetPointIds(int Offset, int StartAt)
		{
			int MyPointId = -1;
			if (int.TryParse(this.PointId, out MyPointId))
			{
				if (MyPointId >= StartAt)
				{
					MyPointId += Offset;
					this.PointId = MyPointId.ToString();
				}
			}

			base.OffsetPointIds(Offset, StartAt);
		}

		#endregion Change Point Id Range Method

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
			out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			double Side = SaRtUtils.GetSide()();
			bool Result = true;
			bool IsSide = false;
			List<ISaPointBase> TempPoints = new List<ISaPointBase>();

			ISaPointBase RefPointPoint = SaRtUtils.GetRefPoint()(RefPoint, out IsSide);
			ISaPointBase TargetPoint = SaRtUtils.GetPoint()(TargetPointId);
			SaPointBase NewPoint = new SaPointBase();
			NewPoint.PointType = PointTypeEnum.Flow_RollbackTarget;
			NewPoint.GeometryId = this.GeometryId;
			NewPoint.Id = int.Parse(this.PointId);
			NewPoint.SetGeom(this);
			// The point exists only when the reference point is on the active side and the target
			// was found and exists. The default branch can still clear this flag.
			NewPoint.Exists = IsSide && TargetPoint != null && TargetPoint.Exists;
			TempPoints.Add(NewPoint);

			switch (Mode)
			{
				case SaMode.Layout:
					List<ISaLinkBase> TempLinks = new List<ISaLinkBase>();
					// X is the resolved delta offset times the side and Y is the delta elevation.
					// If the target is missing, the new point is placed at the origin plus this
					// shift.
					Vector ShiftVector = new Vector(
						ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.PointId), Side)) * SaRtUtils.GetSide()(),
						ConversionUtils.ParseDouble(SaRtUtils.GetParamValue()(this.LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.PointId), Side)));
					NewPoint.FromPoint((TargetPoint != null ? TargetPoint.ToPoint() : new Point()) + ShiftVector);
					// 1st Link
					SaLinkBase NewLink = new SaLinkBase();
					NewLink.P0 = RefPointPoint;
					NewLink.P1 = NewPoint;
					NewLink.Codes = GetParentSubassembly().PointExtensionLinkCode;
					NewLink.Id = -1;
					NewLink.GeometryId = this.GeometryId;
					NewLink.LinkType = LinkTypeEnum.Rollback;
					// The segment count is clamped to at least 1, so the step below never divides
					// by zero.
					double NumSegments = ConversionUtils.ParseDouble(this.NumSegs);
					if (NumSegments < 1)
					{
						NumSegments = 1;
					}
					// Step in offset between midpoints. For example, a reference offset of 0, a
					// new offset of 8 and 4 segments give a step of 2. The loop then adds
					// midpoints at 2, 4 and 6 and stops at 8, where the remaining distance falls
					// below one step.
					double MidSectionPerElevation = (NewPoint.Offset - RefPointPoint.Offset) / NumSegments;

					if (NewPoint.Offset != RefPointPoint.Offset)
					{
						List<ISaPointBase> TempMidPoints = new List<ISaPointBase>();
						for (double ToOffset = RefPointPoint.Offset + MidSectionPerElevation; Math.Abs(NewPoint.Offset - ToOffset) >= Math.Abs(MidSectionPerElevation); ToOffset += MidSectionPerElevation)
						{
							// Each midpoint is deferred, has id -1 and uses the null point code,
							// so it shapes the link without acting as a numbered point.
							Point PointOnParabola = GsaGeometryHelper.CalcPointOnParabola(RefPointPoint.ToPoint(), NewPoint.ToPoint(), ToOffset);
							ISaPointBase NewPointOnParabola = new SaPointBase();
							NewPointOnParabola.FromPoint(PointOnParabola);
							NewPointOnParabola.Id = -1;
							NewPointOnParabola.GeometryId = this.GeometryId;
							NewPointOnParabola.Codes = GetParentSubassembly().GetNullPointCode();
							NewPointOnParabola.SetGeom(this);
							NewPointOnParabola.IsDeferred = true;
							TempMidPoints.Add(NewPointOnParabola);
						}
						TempPoints.AddRange(TempMidPoints);
						NewLink.AddMidpoints(TempMidPoints);
						NewLink.Exists = true;
					}
					else
					{
						Points = null;
						// When the two offsets are equal there is no parabola to tessellate, so
						// the link is kept but marked as not existing.
						NewLink.Exists = false;
					}
					TempLinks.Add(NewLink);

					// 2nd Link
					if (ShiftVector.Length > 0 && TargetPoint != null)
					{
						NewLink = new SaLinkBase();
						NewLink.P0 = TargetPoint;
						NewLink.P1 = NewPoint;
						NewLink.Codes = this.GetParentSubassembly().FlowLinkCode;
						NewLink.Id = -1;
						NewLink.GeometryId = this.GeometryId;
						NewLink.LinkType = LinkTypeEnum.TargetPointExtensionLine;
						TempLinks.Add(NewLink);
					}
					Links = TempLinks;
					break;

				default:
					// Outside layout the new point sits exactly on the target; the layout offsets
					// are not applied.
					Point TmpPoint = TargetPoint != null ? TargetPoint.ToPoint() : new Point();
					NewPoint.FromPoint(TmpPoint);

					Links = null;

					if (IsSide && TargetPoint != null && TargetPoint.Exists)
					{
						// The rollback's own point is seeded as done so the walk never collapses
						// it. The walk starts with KillTarget false, so the target itself is kept.
						List<string> CompletedPointIds = new List<string>();
						CompletedPointIds.Add(this.PointId);
						TraceForward(CompletedPointIds, this.TargetPointId, SaRtUtils.GetPoint(), false, TmpPoint);
					}
					else
					{
						NewPoint.Exists = false;
					}
					break;
			}
			Points = TempPoints;
			Shapes = null;
			return Result;
		}

		/// <summary>
		/// Depth-first walk from a point id. CompletedPointIds stops revisits and cycles. When
		/// KillTarget is true, the point is marked as not existing and moved to CollapseTo.
		/// Recursion continues only through points whose owning geometry is not a MergeFlow, so a
		/// merge ends a chain.
		/// </summary>
		private void TraceForward(List<string> CompletedPointIds, string TargetPointId, GetPointDelegate GetPointMethod, bool KillTarget, Point CollapseTo)
		{
			if (CompletedPointIds.Contains(TargetPointId) == false)
			{
				ISaPointBase TargetPoint = GetPointMethod(TargetPointId);
				if (TargetPoint != null)
				{
					if (KillTarget)
					{
						TargetPoint.Exists = false;
						TargetPoint.FromPoint(CollapseTo);
					}
					CompletedPointIds.Add(TargetPointId);
					
					if (TargetPoint.GetGeom() != null && TargetPoint.GetGeom().GetType() != typeof(MergeFlow) && !(TargetPoint.GetGeom().GetType().IsSubclassOf(typeof(MergeFlow))))
					{
						IEnumerable<string> RefPoints = null; ;

						if (KillTarget)
						{
							// A killed point's own geometry ids are used only to check that the
							// geometry has points. The parent search below still keys on
							// TargetPointId.
							RefPoints = TargetPoint.GetGeom().GetMyPointIds();
						}
						else
						{
							RefPoints = new List<string>() { TargetPointId };
						}
						if (RefPoints != null && RefPoints.Count() > 0)
						{
							GsaGeometryBase[] ListGeoms = GetParentSubassembly().GeometryList.Items;
							// Parents are geometries that reference this point and have a lower
							// GeometryId than the rollback, so only steps earlier in the list are
							// collapsed.
							IEnumerable<GsaGeometryBase> ParentGeoms =
								ListGeoms
								.Where(g => (g is IGeomWithRefPoints) ? (((IGeomWithRefPoints)g).GetMyRefPointIds().Contains(TargetPointId)) : false)
								.Where(g => g.GeometryId < this.GeometryId);
							foreach (GsaGeometryBase ParentGeom in ParentGeoms.Where(g => g != null))
							{
								// Iff the parent ParentGeom is a MergeFlow and the ref points of the merge flow are better done
								// with the other point squashed, then let the merge flow do the squashing
								bool SquashMeNow = true;
								if (ParentGeom.GetType() == typeof(MergeFlow) || ParentGeom.GetType().IsSubclassOf(typeof(MergeFlow)))
								{
									MergeFlow MergeFlowGeom = ParentGeom as MergeFlow;
									var MergeRefPoints = MergeFlowGeom.GetMyRefPointIds()
										.Select(pid => GetPointMethod(pid))
										.Where(p => p.Exists);
									// A MergeFlow parent is collapsed only when none of its
									// reference points still exist. Otherwise the merge keeps its
									// points.
									SquashMeNow = MergeRefPoints.Count() == 0;
								}
								if (SquashMeNow)
								{
									// Each point the parent produces is visited with KillTarget
									// true, so the collapse spreads forward through every step
									// that fed the target.
									foreach (string RefPoint in ParentGeom.GetMyPointIds())
									{
										TraceForward(CompletedPointIds, RefPoint, GetPointMethod, true, CollapseTo);
									}
								}
							}
						}
					}
				}
			}
		}
	}
}
