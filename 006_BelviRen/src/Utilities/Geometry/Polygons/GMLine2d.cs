/*
 * Models a 2D segment between two points that can carry attached data, and joins an ordered run of
 * segments into point chains. A new chain starts wherever one line's end point does not match the
 * next line's start point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.BaseGeometry.Builders;
using SybeTraAppUtils.BaseMathProcessing;

namespace BelviRen.Utilities.Geometry.Polygons
{
	[Serializable]
	public class GMLine2d
	{
		public GMPoint2d P1 { get; set; }
		public GMPoint2d P2 { get; set; }

		public object AuxData { get; set; }

		public IEnumerable<GMPoint2d> Points
		{
			get
			{
				return new GMPoint2d[] { P1, P2 };
			}
		}

		public GMLine2d(GMPoint2d p1, GMPoint2d p2, object auxData = null)
		{
			P1 = p1;
			P2 = p2;
			AuxData = auxData;
		}

		public double Length()
		{
			return GMVector2d.FromPoints(P1, P2).Length;
		}

		public bool EqualLine(GMLine2d other)
		{
			// Direction does not matter here, so A-B counts as equal to B-A.
			if (this.P1.EqualPoint(other.P1) && this.P2.EqualPoint(other.P2))
			{
				// Same direction.
				return true;
			}
			if (this.P2.EqualPoint(other.P1) && this.P1.EqualPoint(other.P2))
			{
				// Opposite directions.
				return true;
			}
			return false;
		}

		public GMLine2d GetFlippedLine()
		{
			// The flipped copy shares the same AuxData object as this line.
			return new GMLine2d(P2, P1, this.AuxData);
		}

		public static IEnumerable<IEnumerable<GMPoint2d>> GetConnectedLinePoints(IEnumerable<GMLine2d> lines)
		{
			var segs = new List<List<GMPoint2d>>();

			if (!lines.IsNullOrEmpty())
			{
				var count = lines.Count();
				// The first line seeds the current chain, and each later line is checked only
				// against the line just before it.
				var voutrLine = lines.ElementAt(0);

				// Initial segment.
				var vlstCurSeg = new List<GMPoint2d>() { voutrLine.P1 };

				GMLine2d votrLine = null;
				for (var i = 1; i < count; i++)
				{
					votrLine = lines.ElementAt(i);
					// For lines A-B, B-C, D-E this builds the chains [A,B,C] and [D,E].
					if (voutrLine.P2.EqualPoint(votrLine.P1))
					{
						// ok, connected fully.
						vlstCurSeg.Add(votrLine.P1);
					}
					else
					{
						// Remaining to add, start new segment
						vlstCurSeg.Add(voutrLine.P2);
						segs.Add(vlstCurSeg);
						vlstCurSeg = new List<GMPoint2d>() { votrLine.P1 };
					}
					// Set voutrLine to current line.
					voutrLine = votrLine;
				}
				// Closes the open chain with the last line's end point, so a single line A-B gives
				// [A,B].
				vlstCurSeg.Add(voutrLine.P2);

				// Final segment addition
				segs.Add(vlstCurSeg);
			}
			return segs;
		}
	}
}
