/*
 * Holds the inputs, settings-derived values and computed outputs for one placement of up to three
 * blocks (upstream, center, downstream) along a curve. Inputs are init-only and fixed once the
 * context is created. Settings-backed properties read the saved setting on each access, except
 * SpacingAmount, which copies it once. The offset, offset-curve, point and placed-ID properties
 * are settable for later drawing steps to fill. Validate throws InvalidOperationException unless
 * there is a curve, a drawable center block and a drawable block on each enabled side.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Common;
using PlaceBlockGroupCore.Properties;

namespace PlaceBlockGroupCore.Drawing;

/// <summary>
/// Shared read/write state for a single block placement run.
/// Holds the active curve, offsets, spacing, buffers, and the object IDs placed during the draw.
/// </summary>
internal sealed class DrawContext
{
    /// <summary>
    /// The palette's enable states; Validate refuses an enabled side whose block is not drawable.
    /// </summary>
    public bool UpstreamStateEnabled { get; init; }
    /// <summary>
    /// Paired with IsDownstreamDrawable in Validate, the same way as the upstream flag.
    /// </summary>
    public bool DownstreamStateEnabled { get; init; }

    // inputs
    public Curve? CurveEntity { get; init; }
    public Block? UpstreamBlock { get; init; }
    public Block? CenterBlock { get; init; }
    public Block? DownstreamBlock { get; init; }
    public Point3d BeginPoint { get; init; }
    public Point3d EndPoint { get; init; }
    public Point3d SideOfCurveSelectedPoint { get; init; }
    /// <summary>
    /// Validate checks these flags directly for the side blocks; only the center flag is passed to
    /// BlockUtility.IsBlockDrawable together with its block.
    /// </summary>
    public bool IsUpstreamDrawable { get; init; }
    public bool IsCenterDrawable { get; init; }
    public bool IsDownstreamDrawable { get; init; }

    // infered inputs
    public Point3d SelectedCurveStartingPoint => CurveEntity!.StartPoint;
    /// <summary>
    /// Both endpoint properties dereference CurveEntity without a check, so reading them with a
    /// null curve throws.
    /// </summary>
    public Point3d SelectedCurveEndingPoint => CurveEntity!.EndPoint;
    /// <summary>
    /// These read the setting on every access, so a change to the saved value is seen at once.
    /// </summary>
    public double BeginPointBufferDistance => Settings.Default.userBeginBuffer;
    public double EndPointBufferDistance => Settings.Default.userEndBuffer;
    public double Angle => Settings.Default.userAngle;
    public bool IsGroupingEnabled => Settings.Default.userEnableGrouping;
    public bool SelectSide => Settings.Default.userSelectSide;
    /// <summary>
    /// Copied from the saved spacing when the context is created; writing it changes only this run,
    /// not the setting.
    /// </summary>
    public double SpacingAmount { get; set; } = Settings.Default.userSpacing;

    // computed outputs
    public Point3d ActualStartingPoint { get; set; }
    public Point3d ActualEndingPoint { get; set; }
    /// <summary>
    /// Numeric outputs stay at zero, and points at the origin, until a drawing step assigns them.
    /// </summary>
    public double UpstreamOffset { get; set; }
    public double CenterOffset { get; set; }
    public double DownstreamOffset { get; set; }
    public double UpstreamSpacing { get; set; }
    public double DownstreamSpacing { get; set; }
    public Curve? UpstreamBlockOffsetCurve { get; set; }
    public Curve? CenterBlockOffsetCurve { get; set; }
    public Curve? DownstreamBlockOffsetCurve { get; set; }
    public Point3d ActualUpstreamOffsetStartPoint { get; set; }
    public Point3d ActualUpstreamOffsetEndPoint { get; set; }
    public Point3d UpstreamOffsetStartPoint { get; set; }
    public Point3d UpstreamOffsetEndPoint { get; set; }
    public Point3d ActualCenterOffsetStartPoint { get; set; }
    public Point3d ActualCenterOffsetEndPoint { get; set; }
    public Point3d CenterOffsetStartPoint { get; set; }
    public Point3d CenterOffsetEndPoint { get; set; }
    public Point3d ActualDownstreamOffsetStartPoint { get; set; }
    public Point3d ActualDownstreamOffsetEndPoint { get; set; }
    public Point3d DownstreamOffsetStartPoint { get; set; }
    public Point3d DownstreamOffsetEndPoint { get; set; }
    public Point3d PointOnUserSelectedCurve { get; set; }
    /// <summary>
    /// Null until a drawing step assigns the collection.
    /// </summary>
    public ObjectIdCollection? PlacedObjectIds { get; set; }

    // Validates required fields and state before drawing.
    public void Validate()
    {
        if (CurveEntity == null)
            throw new InvalidOperationException("Draw requires a curve entity.");

        // A null center block is passed through unchanged, because of the null-forgiving operator.
        if (!BlockUtility.IsBlockDrawable(CenterBlock!, IsCenterDrawable))
            throw new InvalidOperationException("Draw requires a valid center block.");

        // A disabled side passes whatever its drawable flag is; for example, false for both
        // UpstreamStateEnabled and IsUpstreamDrawable does not throw.
        if (UpstreamStateEnabled && !IsUpstreamDrawable)
            throw new InvalidOperationException("DrawContext marked upstream drawable, but upstream block is invalid.");

        if (DownstreamStateEnabled && !IsDownstreamDrawable)
            throw new InvalidOperationException("DrawContext marked downstream drawable, but downstream block is invalid.");
    }
}
