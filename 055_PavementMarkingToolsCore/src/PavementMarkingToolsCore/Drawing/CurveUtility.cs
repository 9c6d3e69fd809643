/*
 * Helpers that give display names for curve types, format points as text, let the user pick a
 * curve interactively, and turn a hexadecimal handle string into an ObjectId and an opened curve.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using PavementMarkingToolsCore.Util;

namespace PavementMarkingToolsCore.Drawing;

public static class CurveUtility
{
	/// <summary>
	/// Known curve types get fixed labels, other types fall back to their runtime type name, and
	/// null gives an empty string.
	/// </summary>
	public static string GetSelectedEntityDisplayName(Curve curve)
	{
		if (curve is null)
		{
			return string.Empty;
		}

		return curve switch
		{
			Autodesk.AutoCAD.DatabaseServices.Line => "Line",
			Autodesk.AutoCAD.DatabaseServices.Polyline => "Polyline",
			Polyline2d => "2D Polyline",
			Polyline3d => "3D Polyline",
			Autodesk.AutoCAD.DatabaseServices.Arc => "Arc",
			Autodesk.AutoCAD.DatabaseServices.Circle => "Circle",
			Autodesk.AutoCAD.DatabaseServices.Ellipse => "Ellipse",
			Spline => "Spline",
			_ => curve.GetType().Name,
		};
	}

	//used to convert the point data into user-friendly text (Chainage if alignment, else XYZ)
	public static string FormatPointString(Point3d selectedPoint, Alignment selAlignment)
	{
		// A station is the distance along the alignment plus its starting station; for example,
		// 1234.5 formats as "12+34.5". Without an alignment, XYZ is shown with at most two
		// decimals.
		if (selAlignment != null)
			return string.Format("{0}", (selAlignment.GetDistAtPoint(selectedPoint) + selAlignment.StartingStation).ToString("00+##.##"));
		else
			return string.Format("({0}, {1}, {2})", selectedPoint.X.ToString("0.##"), selectedPoint.Y.ToString("0.##"), selectedPoint.Z.ToString("0.##"));
	}

	public static string FormatCurvePoint(Point3d curveEntityPoint)
	{
		return $"({curveEntityPoint.X.ToString("0.##")}, {curveEntityPoint.Y.ToString("0.##")}, {curveEntityPoint.Z.ToString("0.##")})";
	}


	/// <summary>
	/// point stays at the origin and false is returned when the pick throws; the exception is
	/// logged.
	/// </summary>
	public static bool ReadPointFromCurve(Curve curveEntity, out Point3d point)
	{
		point = new Point3d(0, 0, 0);

		try
		{
			PointMonitorEventHandlers Eventhandlers = new PointMonitorEventHandlers();
			point = Eventhandlers.GetPointOnCurve(curveEntity);
			return true;
		}
		catch (System.Exception ex)
		{
			LoggerUtility.LogEx(ex);
		}
		return false;
	}

	/// <summary>
	/// On no selection, curve keeps its incoming value; it becomes null when the pick is not a
	/// curve or is an alignment. Exceptions are reported to the user and logged.
	/// </summary>
	public static void PromptUserForCurve(ref Curve curve)
	{
		try
		{
			Document doc = Active.Document;
			using (doc.LockDocument())
			{
				using (Transaction tr = Active.Document.TransactionManager.StartTransaction())
				{
					string message = "Select an object";
					SelectedEntity selection = PromptForEntityEndingEventHandler.GetEntity(doc, tr, message);
					if (selection == null)
					{
						Active.InfoMessage("No entity selected, or selected entity could not be processed.");
						tr.Dispose();
						return;
					}
					curve = selection.SelectedObject as Curve;
					if (curve == null)
					{
						Active.InfoMessage("Selected entity could not be converted to curve.");
						tr.Dispose();
						return;
					}
					// Alignments are curves too, so they are detected by a case-insensitive
					// type-name match and rejected here.
					if (curve.GetType().ToString().ToLower().Contains(".alignment"))
					{
						Active.InfoMessage("Selected entity is an alignment, use the alignment controls to select an alignment.");
						curve = null;
						return;
					}
					// The highlight is applied before the commit so it is kept.
					curve.Highlight();
					tr.Commit();
				}
			}
		}
		catch (System.Exception ex)
		{
			Active.InfoMessage("Could not select a reference entity.  - " + ex.Message);
			LoggerUtility.LogEx(ex);
		}

	}

	/// <summary>
	/// The handle is parsed as hexadecimal, so "1A3" becomes handle 419; a string that is not hex
	/// makes long.Parse throw.
	/// </summary>
	public static ObjectId GetObjectId(Database db, string handle)
	{
		Handle hand = new Handle(long.Parse(handle, System.Globalization.NumberStyles.AllowHexSpecifier));
		ObjectId id = ObjectId.Null;
		db.TryGetObjectId(hand, out id);
		return id;
	}

	public static Curve GetCurve(string id)
	{
		// id is a hex handle string, resolved to an ObjectId through GetObjectId.
		ObjectId refID = GetObjectId(Active.Database, id);
		using (Transaction myT = Active.Document.TransactionManager.StartTransaction())
		{
			// Opened for read outside the transaction, which ends on return, so it stays readable;
			// the caller closes it (Dispose).
			Curve alignment = (Curve)refID.Open(OpenMode.ForRead);
			return alignment;
		}
	}
}
