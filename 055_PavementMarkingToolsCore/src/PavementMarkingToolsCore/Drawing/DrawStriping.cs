using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PavementMarkingToolsCore.Drawing;

/// <summary>
/// Draws the enabled stripes along a base polyline: stripe 00 always, stripes 01 to 05 when their setting is on.
/// Stripe 00 lies InitialStripeSpacing from the base (none when noInitialStripeSpacing), each next stripe one
/// spacing further to the left of the base's direction (stripe 01 by its own spacing, the others by spacing 00
/// when all distances are equal). Offsets are to the right of the base's direction when positive.
/// </summary>
public class DrawStriping
{
    private static readonly string[] Sides = { Program.SideStripe00, Program.SideStripe01, Program.SideStripe02, Program.SideStripe03, Program.SideStripe04, Program.SideStripe05 };

    private readonly Polyline baseLine;
    private readonly int firstStripe;
    private readonly Transaction tr;
    private readonly BlockTableRecord btr;
    private readonly bool noInitialStripeSpacing;

    public DrawStriping(Polyline baseLine, int firstStripe, Point3d startPoint, Transaction tr, DocumentLock docLock, BlockTable bt, BlockTableRecord btr, bool noInitialStripeSpacing)
    {
        this.baseLine = baseLine;
        this.firstStripe = firstStripe;
        this.tr = tr;
        this.btr = btr;
        this.noInitialStripeSpacing = noInitialStripeSpacing;
    }

    /// <summary>The alignment the stripes follow, written in their XData.</summary>
    public string AlignmentName { get; set; } = "";

    /// <summary>The numbers (0 to 5) of the stripes drawn, from firstStripe on.</summary>
    public static List<int> EnabledStripes(int firstStripe)
    {
        var settings = Properties.Settings.Default;
        bool[] on = { true, settings.userStripe01, settings.userStripe02, settings.userStripe03, settings.userStripe04, settings.userStripe05 };
        var result = new List<int>();
        for (int i = firstStripe; i < on.Length; i++) if (on[i]) result.Add(i);
        return result;
    }

    /// <summary>The sideways offset of each enabled stripe, in the order of EnabledStripes.</summary>
    public List<double> Offsets()
    {
        var settings = Properties.Settings.Default;
        double[] spacing = { settings.userStripeSpacing00, settings.userStripeSpacing01, settings.userStripeSpacing02, settings.userStripeSpacing03, settings.userStripeSpacing04, settings.userStripeSpacing05 };
        double offset = StripeUtility.InitialStripeSpacing(noInitialStripeSpacing);
        var result = new List<double>();
        foreach (int stripe in EnabledStripes(firstStripe))
        {
            if (result.Count > 0) offset -= stripe == 1 || !settings.userMakeAllDistancesEqual ? spacing[stripe] : spacing[0];
            result.Add(offset);
        }
        return result;
    }

    /// <summary>
    /// Gives each polyline of plines the geometry of one enabled stripe, between startPoint and endPoint on the base
    /// (the whole base when both are the same point); a stripe whose pay item is chosen gets its layer and XData.
    /// </summary>
    public void AddToDrawing(ref List<Polyline> plines, Point3d startPoint, Point3d endPoint)
    {
        Polyline path = startPoint.IsEqualTo(endPoint) ? baseLine : Between(baseLine, startPoint, endPoint);
        List<int> stripes = EnabledStripes(firstStripe);
        List<double> offsets = Offsets();
        for (int i = 0; i < plines.Count && i < stripes.Count; i++)
        {
            var offset = (Polyline)path.GetOffsetCurves(offsets[i])[0];
            Polyline stripe = plines[i];
            while (stripe.NumberOfVertices > 0) stripe.RemoveVertexAt(0);
            for (int v = 0; v < offset.NumberOfVertices; v++)
                stripe.AddVertexAt(v, offset.GetPoint2dAt(v), offset.GetBulgeAt(v), 0, 0);
            stripe.Elevation = offset.Elevation;
            PavementMarking marking = Marking(stripes[i]);
            if (marking == null || tr == null) continue;
            StripingUtilityDWG.AddLayerToStripe(marking, ref stripe, tr);
            StripingUtilityDWG.AddSymbologyToPolyLine(ref stripe);
            var rb = new ResultBuffer();
            StripingUtilityDWG.SetStripeXData(marking, ref rb, AlignmentName, Sides[stripes[i]], stripe.Length.ToString("F4"));
            stripe.XData = rb;
        }
    }

    private static PavementMarking Marking(int stripe) => stripe switch
    {
        0 => Program.Stripe00,
        1 => Program.Stripe01,
        2 => Program.Stripe02,
        3 => Program.Stripe03,
        4 => Program.Stripe04,
        _ => Program.Stripe05
    };

    /// <summary>
    /// Draw Stripes by the striping method: Entity Points (a curve, then the start and end points on it), Alignment (an
    /// alignment, then the points), Freeform Line or Freeform Stripe (points picked until Enter), Freeform Arc (the FFARC
    /// jig). Returns the stripes drawn.
    /// </summary>
    public static List<Polyline> DrawByMethod()
    {
        if (StripingMethod.IsFreeformArc)
        {
            FreeformArc.RunFreeformArcJig();
            return new List<Polyline>();
        }
        Curve curve = null;
        if (StripingMethod.IsFreeformLine || StripingMethod.IsFreeformStripe)
        {
            curve = PickPolyline();
            return curve == null ? new List<Polyline>() : Draw(curve, curve.StartPoint, curve.StartPoint);
        }
        if (StripingMethod.IsAlignment)
        {
            Alignment alignment = null;
            string message = string.Empty;
            Common.AlignmentUtility.PromptUserForAlignmentALT(ref curve, ref alignment, ref message);
            curve = alignment;
        }
        else if (StripingMethod.IsEntityPoints)
            CurveUtility.PromptUserForCurve(ref curve);
        else
            Active.InfoMessage("Striping method " + Properties.Settings.Default.userStripingMethod + " is not available.");
        if (curve == null) return new List<Polyline>();
        Point3d start = StripingUtilityDWG.GetPoint(null, "Select start point");
        Point3d end = StripingUtilityDWG.GetPoint(null, "Select end point");
        return Draw(curve, start, end);
    }

    /// <summary>A polyline through the points picked until Enter; null with fewer than two.</summary>
    private static Polyline PickPolyline()
    {
        var polyline = new Polyline();
        while (true)
        {
            var options = new Autodesk.AutoCAD.EditorInput.PromptPointOptions("\nNext point (Enter to end): ") { AllowNone = true };
            var result = Active.Editor.GetPoint(options);
            if (result.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK) break;
            polyline.AddVertexAt(polyline.NumberOfVertices, new Point2d(result.Value.X, result.Value.Y), 0, 0, 0);
        }
        return polyline.NumberOfVertices < 2 ? null : polyline;
    }

    /// <summary>Draws the enabled stripes along the curve between the two points, in model space; returns them.</summary>
    public static List<Polyline> Draw(Curve curve, Point3d startPoint, Point3d endPoint)
    {
        var plines = new List<Polyline>();
        using DocumentLock docLock = Active.Document.LockDocument();
        using Transaction tr = Active.Database.TransactionManager.StartTransaction();
        var bt = (BlockTable)tr.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
        var btr = (BlockTableRecord)tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
        Polyline path = ToPolyline(curve);
        foreach (int _ in EnabledStripes(0)) plines.Add(new Polyline());
        var striping = new DrawStriping(path, 0, startPoint, tr, docLock, bt, btr, false) { AlignmentName = (curve as Alignment)?.Name ?? "" };
        striping.AddToDrawing(ref plines, startPoint, endPoint);
        foreach (Polyline stripe in plines)
        {
            btr.AppendEntity(stripe);
            tr.AddNewlyCreatedDBObject(stripe, true);
        }
        tr.Commit();
        return plines;
    }

    /// <summary>The plan polyline of a curve: a polyline itself, a line, an arc, or an alignment's path.</summary>
    public static Polyline ToPolyline(Curve curve)
    {
        switch (curve)
        {
            case Alignment alignment:
                return ToPolyline(alignment.BaseCurve);
            case Polyline polyline:
                return polyline;
            case Arc arc:
                var fromArc = new Polyline();
                double sweep = arc.EndAngle - arc.StartAngle;
                if (sweep < 0) sweep += 2 * Math.PI;
                fromArc.AddVertexAt(0, new Point2d(arc.StartPoint.X, arc.StartPoint.Y), Math.Tan(sweep / 4), 0, 0);
                fromArc.AddVertexAt(1, new Point2d(arc.EndPoint.X, arc.EndPoint.Y), 0, 0, 0);
                fromArc.Elevation = arc.StartPoint.Z;
                return fromArc;
            default:
                var fromCurve = new Polyline();
                fromCurve.AddVertexAt(0, new Point2d(curve.StartPoint.X, curve.StartPoint.Y), 0, 0, 0);
                fromCurve.AddVertexAt(1, new Point2d(curve.EndPoint.X, curve.EndPoint.Y), 0, 0, 0);
                fromCurve.Elevation = curve.StartPoint.Z;
                return fromCurve;
        }
    }

    /// <summary>The part of the polyline between the points nearest to startPoint and endPoint, in the polyline's direction.</summary>
    public static Polyline Between(Polyline polyline, Point3d startPoint, Point3d endPoint)
    {
        double from = polyline.GetParameterAtPoint(polyline.GetClosestPointTo(startPoint, false));
        double to = polyline.GetParameterAtPoint(polyline.GetClosestPointTo(endPoint, false));
        if (to < from) (from, to) = (to, from);
        var result = new Polyline { Elevation = polyline.Elevation };
        double at = from;
        while (at < to)
        {
            int segment = Math.Min((int)Math.Floor(at), polyline.NumberOfVertices - 2);
            double next = Math.Min(segment + 1, to);
            // the included angle of a piece of an arc is proportional to its share of the parameter
            double bulge = Math.Tan(Math.Atan(polyline.GetBulgeAt(segment)) * (next - at));
            Point3d p = polyline.GetPointAtParameter(at);
            result.AddVertexAt(result.NumberOfVertices, new Point2d(p.X, p.Y), bulge, 0, 0);
            at = next;
        }
        Point3d last = polyline.GetPointAtParameter(to);
        result.AddVertexAt(result.NumberOfVertices, new Point2d(last.X, last.Y), 0, 0, 0);
        return result;
    }
}
