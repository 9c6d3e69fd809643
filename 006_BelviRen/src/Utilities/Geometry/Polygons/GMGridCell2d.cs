/*
 * Maps 2D coordinates to square grid cells of side gridWidth, builds comma-joined string keys for
 * those cells, and lists the keys of a cell's surrounding cells. A coordinate goes through
 * ClosestLowerMultiple to get a cell's lower-left corner, then through ClosestHigherFactor to
 * build the key. SplitKey parses such a key back into a point.
 */
using SybeTraAppUtils.BaseMathProcessing;
using BelviRen.Utilities.BaseGeometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.Geometry.Polygons
{
	/// <summary>
	/// A Grid size is considered to be a square 
	/// with a given length.
	/// 
	/// Grid cell is identified based on its lower-left corner's coordinates.
	/// </summary>
	public class GMGridCell2d
	{
		public GMPoint2d llPt { get; set; }
		/// <summary>
		/// Holds the ids passed to AddObject; nothing checks for duplicates, so the same id can be
		/// stored more than once.
		/// </summary>
		public List<int> objIds { get; set; }

		public GMGridCell2d(double llX, double llY)
		{
			llPt = new GMPoint2d(llX, llY);
			objIds = new List<int>();
		}

		public void AddObject(int objId)
		{
			this.objIds.Add(objId);
		}

		private static string GetKey(double gwmX, double gwmY)
		{
			return gwmX.ToString() + "," + gwmY.ToString();
		}

		public static GMPoint2d SplitKey(string key)
		{
			var arr = key.Split(',');
			// A key without exactly one comma gives the origin point instead of an error, but a
			// non-numeric part still makes double.Parse throw.
			if (arr.Count() != 2)
			{
				return new GMPoint2d(0, 0);
			}
			else
			{
				return new GMPoint2d(double.Parse(arr[0]), double.Parse(arr[1]));
			}
		}

		public static double CellKeyCoordinate(double dval, double gridWidth)
		{
			// Runs the same per-axis steps as ComputeLowerLeftPoint followed by ComputeKey, for
			// one coordinate.
			return dval.ClosestLowerMultiple(gridWidth)
				.ClosestHigherFactor(gridWidth);
		}

		public static GMPoint2d ComputeLowerLeftPoint(double x, double y, double gridWidth)
		{
			double gwmX = x.ClosestLowerMultiple(gridWidth);
			double gwmY = y.ClosestLowerMultiple(gridWidth);
			return new GMPoint2d(gwmX, gwmY);
		}

		public static string ComputeKey(double llx, double lly, double gridWidth)
		{
			return GMGridCell2d.GetKey(llx.ClosestHigherFactor(gridWidth),
						lly.ClosestHigherFactor(gridWidth));
		}

		public string ComputeKey(double gridWidth)
		{
			return GMGridCell2d.ComputeKey(llPt.X, llPt.Y, gridWidth);
		}

		public IEnumerable<string> GetAllNeighborCellKeys(double gridWidth, bool excludeSelf = true)
		{
			var gwmX = llPt.X.ClosestHigherFactor(gridWidth);
			var gwmY = llPt.Y.ClosestHigherFactor(gridWidth);

			var tuples = Enumerable.Range(-1, 3)
					.SelectMany(i => Enumerable.Range(-1, 3).Select(j => new Tuple<int, int>(i, j)))
					.ToArray();

			// Offsets of -1, 0 and 1 on each axis give nine keys, or eight when excludeSelf drops
			// the (0,0) pair that is the cell itself.
			return tuples.Where(t => !excludeSelf || (t.Item1 != 0 || t.Item2 != 0))
					.Select(t => GetKey(gwmX + t.Item1, gwmY + t.Item2))
					.ToList();
		}

	}
}
