/*
 * Builds a polyline midway between two curves by sampling points along the first curve between two
 * picked points, casting a line across the curve in the current UCS plane from each sample to the
 * second curve, and keeping the midpoint of each gap. CreateDynamicCenterLineCurve samples inline
 * for a live preview and turns any failure into null. GetCenterLineCurve gets its samples from
 * ParameterizeCurve, runs inside a transaction and document lock, and prepends vertices, so its
 * vertex order is the reverse of the sample order. Neither method adds the polyline to the
 * drawing.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace PavementMarkingToolsCore.Drawing;

public static class CenterLineBetween2Plines
{
	public static Polyline CreateDynamicCenterLineCurve(Curve curve1, Curve curve2, Point3d startPoint, Point3d endPoint)
	{
		if (curve1 is null || curve2 is null)
			return null;

		try
		{
			// Distances along curve1 fix the sampled stretch; an end picked before the start
			// reverses direction instead of failing. Any exception from these curve queries is
			// caught below and yields null.
			double start = curve1.GetDistAtPoint(startPoint);
			double end = curve1.GetDistAtPoint(endPoint);
			double distance = Math.Abs(end - start);
			// A zero-length stretch would make every sample the same point, so it is rejected.
			if (distance <= Tolerance.Global.EqualPoint)
				return null;

			double direction = end >= start ? 1.0 : -1.0;
			CoordinateSystem3d coords = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d;
			Vector3d normal = coords.Zaxis;
			Polyline path = new Polyline();
			path.SetDatabaseDefaults();
			path.Normal = normal;
			const int sampleCount = 100;

			// Sample along the first curve and find the mid-distance intersection with the second curve.
			for (int index = 0; index < sampleCount; index++)
			{
				// Runs from 0 to 1 inclusive over 100 samples, so the first sample is at start and
				// the last at end; for example, index 50 gives 50/99 ≈ 0.505.
				double parameter = index / (sampleCount - 1.0);
				double curveDistance = start + direction * distance * parameter;
				Point3d pointOn1 = curve1.GetPointAtDist(curveDistance);
				// This is the tangent, not the normal; it is rotated a quarter turn about the UCS
				// Z axis below to get the cross direction, and degenerate tangents are skipped.
				Vector3d normalAt = curve1.GetFirstDerivative(curve1.GetParameterAtPoint(pointOn1));
				if (normalAt.Length <= Tolerance.Global.EqualVector)
					continue;

				Vector3d direction2d = normalAt.GetNormal().TransformBy(Matrix3d.Rotation(Math.PI / 2.0, normal, Point3d.Origin));
				// The guide line reaches 100 units to each side, and Intersect.ExtendThis lets the
				// intersection test extend it, so a farther second curve can still be hit.
				Vector3d scaled = direction2d.MultiplyBy(100.0);
				using Line guideRay = new Line(pointOn1 + scaled, pointOn1 - scaled);
				Point3dCollection rayIntersections = new Point3dCollection();
				// Only the first reported intersection is used; samples with no hit are dropped
				// rather than ending the loop.
				guideRay.IntersectWith(curve2, Intersect.ExtendThis, rayIntersections, IntPtr.Zero, IntPtr.Zero);
				if (rayIntersections.Count == 0)
					continue;

				using Line midpointLine = new Line(pointOn1, rayIntersections[0]);
				// A Line's parameter runs from 0 to its length, so half the length gives the
				// midpoint of the gap.
				Point3d midpoint = midpointLine.GetPointAtParameter(midpointLine.Length / 2.0);
				// Z is dropped and vertices are appended in sample order.
				path.AddVertexAt(path.NumberOfVertices, new Point2d(midpoint.X, midpoint.Y), 0.0, 0.0, 0.0);
			}

			// Fewer than two hits cannot form a path, and the unused polyline is disposed because
			// it is never handed out.
			if (path.NumberOfVertices < 2)
			{
				path.Dispose();
				return null;
			}

			return path;
		}
		catch
		{
			return null;
		}
	}

	public static Polyline GetCenterLineCurve(Curve curve1, Curve curve2, Point3d startpoint, Point3d endpoint)
	{
		// Both the transaction and the lock are released in the finally block, the transaction
		// first.
		Transaction trans = Active.Database.TransactionManager.StartTransaction();
		DocumentLock documentLock = Active.Document.LockDocument();
		try
		{
			BlockTable bt = (BlockTable)trans.GetObject(Active.Database.BlockTableId, OpenMode.ForWrite);
			BlockTableRecord ms = (BlockTableRecord)trans.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

			// Gives up to 100 points from startpoint toward endpoint; see ParameterizeCurve.
			Point3dCollection pointCollection = ParameterizeCurve(curve1, 100, startpoint, endpoint);

			#region vectors

			CoordinateSystem3d coords = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d;
			Vector3d normal = coords.Zaxis;
			double angle = Math.PI / 2;

			#endregion vectors

			Point3dCollection midPoints = new Point3dCollection();
			foreach (Point3d pt in pointCollection)
			{
				#region point/lines/intersections

				Vector3d first = curve1.GetFirstDerivative(curve1.GetParameterAtPoint(pt));
				Vector3d ray = (first.GetNormal() * 100);
				Vector3d ray1 = (first.GetNormal() * 100);
				// Rotating copies by +90° and −90° puts the two ends of the cross line on opposite
				// sides of the sample point.
				ray = ray.TransformBy(Matrix3d.Rotation(angle, normal, Point3d.Origin));
				ray1 = ray1.TransformBy(Matrix3d.Rotation(-angle, normal, Point3d.Origin));
				Line line1 = new Line(pt + ray, pt + ray1);
				Point3dCollection ptCollection1 = new Point3dCollection();
				line1.IntersectWith(curve2, Intersect.ExtendThis, ptCollection1, System.IntPtr.Zero, System.IntPtr.Zero);
				if (ptCollection1.Count < 1)
					continue;
				line1 = new Line(pt, ptCollection1[0]);
				midPoints.Add(line1.GetPointAtParameter(0.5 * line1.Length));

				#endregion point/lines/intersections
			}
			Polyline polyline = new Polyline();
			if (midPoints.Count > 1)
			{
				polyline.SetDatabaseDefaults();
				// Inserting at index 0 reverses the order, so the first midpoint ends up as the
				// last vertex.
				foreach (Point3d point in midPoints) polyline.AddVertexAt(0, new Point2d(point.X, point.Y), 0, 0, 0);
			}
			else polyline = null;
			trans.Commit();
			return polyline;
		}
		finally
		{
			trans?.Dispose();
			documentLock?.Dispose();
		}
	}

	/// <summary>
	/// Returns up to count evenly spaced points between the two picks. Example: start 10, end 109,
	/// count 100 gives a step of 1, adds points at 10 through 108 (99 points), stops when begin
	/// reaches 109, then appends endpoint to make 100. If the span is not shorter than the whole
	/// curve, it samples from the curve start and ends at curve.EndPoint.
	/// </summary>
	private static Point3dCollection ParameterizeCurve(Curve curve, int count, Point3d startpoint, Point3d endpoint)
	{
		Point3dCollection collection = new Point3dCollection();

		double distance = 0;
		double max = curve.GetDistAtPoint(curve.EndPoint);
		double start = curve.GetDistAtPoint(startpoint);
		double end = curve.GetDistAtPoint(endpoint);
		double totaldist = Math.Abs(end - start);
		double begin = 0;
		// An end picked before the start walks back along the curve, as the dynamic mode does.
		double direction = 1;
		if (totaldist < max)
		{
			max = totaldist;
			begin = start;
			if (end < start) direction = -1;
		}
		else
		{
			endpoint = curve.EndPoint;
		}

		// count points need count − 1 intervals.
		distance = max / (count - 1);
		double stop = begin + direction * max;
		for (int i = 0; i < count; i++)
		{
			// Stops once begin reaches or passes stop in the walking direction, which is why
			// endpoint is appended below.
			if (direction * (stop - begin) > 0)
				collection.Add(curve.GetPointAtDist(begin));
			else break;
			begin += direction * distance;
		}
		if (collection.Count < count)
			collection.Add(endpoint);

		return collection;
	}
}
