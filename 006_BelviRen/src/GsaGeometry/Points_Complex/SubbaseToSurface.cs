/*
 * Structural layer whose upper edge is reshaped to follow a target surface, kept at least a
 * minimum depth below the line running from the origin toward the third point. After the base
 * layer is built, the elevations of the first two points are clamped against the surface. Surface
 * vertices that lie below the line, plus computed crossing points, become hidden midpoints on the
 * lower link. When the surface is missing or lies wholly above, the Build If flags decide whether
 * the whole layer is hidden.
 */
namespace BelviRen.GsaGeometry.Points_Complex {
	using System;
	using System.ComponentModel;
	using System.Linq;
	using System.Collections.Generic;
	using System.Windows;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.GsaGeometry.Shapes;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Conversion;
	using SybeTraAppUtils.Collections;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;


	[Serializable]
	[GeometryTypeCode( GeometryTypeCodeEnum.SubbaseToSurface )]
	[MinimumFeatureSet( FeatureSetEnum.ProfessionalEdition )]
	[GeometrySubcategory( "Surface" )]
	public class SubbaseToSurface : GsaGeometry.Points_Complex.StructuralLayer {
		public SubbaseToSurface() {
			// Matches the 0.0001 floor that GetGeometry applies to any smaller resolved depth.
			MinimumDepth = "0.0001";
			TargetSurface = string.Empty;
			BuildIfNoSurface = "Yes";
			BuildIfSurfaceIsAbove = "Yes";
			MaxDepthTrimmedVariableName = string.Empty;
		}

		[Param( "Minimum Depth to Surface", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry" )]
		public string MinimumDepth { get; set; }

		[Param( "Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters" )]
		public string TargetSurface { get; set; }

		[Param( "Build If No Surface", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties" )]
		public string BuildIfNoSurface { get; set; }

		[Param( "Build If Surface Is Above", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties" )]
		public string BuildIfSurfaceIsAbove { get; set; }

		[Param( "Max Depth Trimmed Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets" )]
		public string MaxDepthTrimmedVariableName { get; set; }

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.SubbaseToSurface;
		}

		public override IEnumerable<string> GetHiddenPropertyNames() {
			// Copies the base list, treating a null base result as empty, and adds OmitLowerLink.
			var Results = new List<string>( base.GetHiddenPropertyNames() ?? new string[ 0 ] );
			Results.Add( "OmitLowerLink" );
			return Results;
		}

		protected override bool ForceDepthDown() {
			return true;
		}

		public override bool GetGeometry( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes ) {

			bool rVal = base.GetGeometry( Mode, SaRtUtils, out Points, out Links, out Shapes );

			// Surface fitting is skipped in ConstructionFps and when there is no origin; in those
			// cases the base geometry is returned unchanged.
			if ( OriginExists && (Mode != SaMode.ConstructionFps) ) {

				// Relies on the base layer's first three points.
				var pUL = Points.ElementAt( 0 );
				var pUM = Points.ElementAt( 1 );
				var pUR = Points.ElementAt( 2 );

				// Unit vector from the third point toward the origin; its Y/X ratio later gives
				// the slope of the depth line.
				var dirSub = (Origin.ToPoint() - pUR.ToPoint());
				dirSub.Normalize();


				var minDepth = 0.0001;
				double AdjMinDepth = double.NaN;
				// The resolved MinimumDepth is taken as an absolute value and only raises the
				// floor. For example, -0.3 becomes 0.3, while 0.00005 leaves 0.0001.
				if ( SaRtUtils.GetParamValue()( MinimumDepth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse( RefPoint ), side ).TryParseDouble( out AdjMinDepth ) ) {
					AdjMinDepth = Math.Abs( AdjMinDepth );
					if ( AdjMinDepth > minDepth ) {
						minDepth = AdjMinDepth;
					}
				}

				var uLAbove = false;
				var uRAbove = false;
				var subDirVert = false;
				var noPoints = false;

				var el = SaRtUtils.GetElevationOnSurface()( TargetSurface, pUL.Offset );
				// A NaN elevation means the surface has no point at that offset. It counts as
				// above and also flags noPoints.
				if ( double.IsNaN( el ) || el > Origin.Elevation - minDepth ) {
					uLAbove = true;
					if ( double.IsNaN( el ) ) {
						noPoints = true;
					}
				}
				el = SaRtUtils.GetElevationOnSurface()( TargetSurface, pUM.Offset );
				if ( double.IsNaN( el ) || el > pUR.Elevation - minDepth ) {
					uRAbove = true;
					if ( double.IsNaN( el ) ) {
						noPoints = true;
					}
				}

				// A zero X direction would make the slope at the stretch calculation divide by
				// zero, so the build is aborted.
				subDirVert = (dirSub.X == 0 ? true : false);

				// Since || binds tighter than ?:, this equals (both above) || vertical ||
				// noPoints.
				var abortBuild = ((uLAbove && uRAbove) || subDirVert ? true : noPoints);

				if ( !abortBuild ) {

					var surfPtLst = SaRtUtils.GetSurfacePoints()( this.TargetSurface, GetParentSubassembly(), pUL.Offset, pUM.Offset );

					if ( surfPtLst.Count() > 1 ) {
						// Reorders the surface points so the walk runs from the first point's
						// offset toward the second's.
						if ( pUL.Offset > pUM.Offset && surfPtLst.First().X < surfPtLst.Last().X || pUL.Offset < pUM.Offset && surfPtLst.First().X > surfPtLst.Last().X ) {
							surfPtLst = surfPtLst.Reverse();
						}
					}

					var firstCutback = 0;
					var lastCutback = surfPtLst.Count() - 1;

					var vertPtLst = new List<Point>();

					var rember = false;
					for ( var idx = firstCutback; idx <= lastCutback; idx++ ) {
						var p = surfPtLst.ElementAt( idx );
						if ( idx == firstCutback ) {
							// The first surface point sets the first point's elevation, capped at
							// minDepth below the origin. When it is capped, the walk starts in the
							// above state.
							if ( p.Y <= Origin.Elevation - minDepth ) {
								pUL.Elevation = p.Y;
							} else {
								pUL.Elevation = Origin.Elevation - minDepth;
								rember = true;
							}
						} else {

							var diffOffset = p.X - pUL.Offset;
							// Example: with dirSub (0.8, -0.6), a point 5 past the first offset
							// gives -3.75. With origin elevation 100 and minDepth 0.1,
							// targetElevAdj is 96.15.
							var stretchElev = diffOffset * dirSub.Y / dirSub.X;
							var targetElev = Origin.Elevation + stretchElev;
							var targetElevAdj = targetElev - minDepth;

							var above = (p.Y >= targetElevAdj);

							// A crossing point is added only when the above state flips between
							// the previous surface point and this one.
							var addInter = (rember == false && above == true || rember == true && above == false ? true : false);

							if ( addInter ) {

								var seg = surfPtLst.ElementAt( idx - 1 ) - p;
								var rseg = new Rect( p, p + seg );
								seg.Normalize();
								var deltY = (targetElevAdj - p.Y);
								// Steps along the segment toward the previous point until it
								// reaches targetElevAdj. A horizontal segment is skipped to avoid
								// dividing by zero, and results outside the segment's bounding box
								// are dropped.
								if ( seg.Y != 0 ) {
									var deltX = (deltY * seg.X / seg.Y);
									var delt = new Vector( deltX, deltY );
									var vp = (p + delt);
									if ( rseg.Contains( vp ) ) {
										vertPtLst.Add( vp );
									}
								}

							}

							if ( above == true ) {
								rember = true;
							} else {
								rember = false;
								// Surface points below the line become vertices, except the last
								// one, whose elevation goes to the second point instead.
								if ( idx < lastCutback ) {
									vertPtLst.Add( p );
								}
							}


							if ( idx == lastCutback ) {
								// The last surface point sets the second point's elevation, capped
								// at minDepth below the third point.
								if ( p.Y <= pUR.Elevation - minDepth ) {
									pUM.Elevation = p.Y;
								} else {
									pUM.Elevation = pUR.Elevation - minDepth;
								}

							}

						}
					}

					// Midpoints are added only when the link with the LowerLinkId id exists in
					// Links and at least one vertex was collected.
					int BaseLinkId = int.Parse( LowerLinkId );
					var link = Links.ToList().Find( l => l.Id == BaseLinkId ) as SaLinkBase;
					if ( ( link != null ) && !vertPtLst.IsNullOrEmpty() ) {

						IEnumerable<ISaPointBase> midpoints = vertPtLst.Select( p => _MakeMidPt( p ) ).ToArray();
						Points = Points.Union( midpoints ).ToArray();

						// Reverses the midpoints when their order opposes the link's P0-to-P1
						// direction.
						if ( (link.P0.Offset < link.P1.Offset && midpoints.First().Offset > midpoints.Last().Offset)
							||	(link.P0.Offset > link.P1.Offset && midpoints.First().Offset < midpoints.Last().Offset )
						) {
							midpoints = midpoints.Reverse();
						}

						link.AddMidpoints( midpoints );

					}

				} else {

					// Hiding happens only when the matching Build If flag begins with n, in any
					// case. An abort caused by a vertical direction leaves the base geometry as
					// built.
					if ( (uLAbove && uRAbove && BuildIfSurfaceIsAbove.ToLowerInvariant().StartsWith( "n" ))
						|| (noPoints && BuildIfNoSurface.ToLowerInvariant().StartsWith( "n" ))
						) {
						// Each point is moved onto the origin as well as marked non-existent, and
						// all links and shapes are hidden with them.
						pUL.Exists = false;
						pUL.FromPoint( this.Origin.ToPoint() );
						pUM.Exists = false;
						pUM.FromPoint( this.Origin.ToPoint() );
						pUR.Exists = false;
						pUR.FromPoint( this.Origin.ToPoint() );
						foreach ( var l in Links ) {
							l.Exists = false;
						}
						if ( Shapes.IsNullOrEmpty() == false ) {
							foreach ( var s in Shapes ) {
								s.Exists = false;
							}
						}
					}

				}

			}
			return rVal;
		}

		/// <summary>
		/// Builds a hidden, deferred point with id -2 tied to this geometry, placed at the given
		/// surface coordinate.
		/// </summary>
		private ISaPointBase _MakeMidPt( Point p ) {

			SaPointBase mp = new SaPointBase();

			mp = new SaPointBase();
			mp.Id = -2;
			mp.IsDeferred = true;
			mp.GeometryId = GeometryId;
			mp.SetGeom( this );
			mp.Codes = string.Empty;
			mp.IsHidden = true;
			mp.FromPoint( p );
			mp.Exists = true;

			return mp;
		}
	}
}
