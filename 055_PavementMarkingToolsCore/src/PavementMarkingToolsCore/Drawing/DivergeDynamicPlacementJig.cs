/*
 * Two-stage drag jig in which the user picks a narrow-end point and then a wide-end point, each
 * snapped to the closest point on the first curve. During the second stage, every change of the
 * snapped point rebuilds a center line between the two curves and the chevron stripe polylines
 * derived from it. WorldDraw draws these along with a guide line and circle. Sampler only records
 * a candidate point; AcceptCurrentPoint commits it and advances the stage, and DisposePreview
 * frees the preview entities the jig owns.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using System.Collections.Generic;
using System.Drawing;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace PavementMarkingToolsCore.Drawing;

internal class DivergeDynamicPlacementJig : DrawJig
{
    /// <summary>
    /// Stages advance only forward, and only through AcceptCurrentPoint.
    /// </summary>
    private enum InputStage
    {
        StartPoint,
        EndPoint,
        Complete,
    }

    private readonly Curve _firstCurve;
    private readonly Curve _secondCurve;
    /// <summary>
    /// Owned by the jig and disposed in ClearPreview.
    /// </summary>
    private readonly List<Polyline> _previewChevrons = new();

    private InputStage _stage = InputStage.StartPoint;
    private Polyline _centerLine;
    /// <summary>
    /// Snapped candidate on the first curve; _cursorPoint holds the raw cursor position.
    /// </summary>
    private Point3d _temporaryPoint;
    private Point3d _cursorPoint;
    private Point3d _startPoint;
    private Point3d _endPoint;
    private double _guideRadius;
    /// <summary>
    /// False until the first sample and again after each accept, so the next sample always counts
    /// as a change.
    /// </summary>
    private bool _hasTemporaryPoint;

    public DivergeDynamicPlacementJig(Curve firstCurve, Curve secondCurve)
    {
        _firstCurve = firstCurve;
        _secondCurve = secondCurve;
    }

    public Point3d StartPoint => _startPoint;

    public Point3d EndPoint => _endPoint;

    public bool IsComplete => _stage == InputStage.Complete;

    protected override SamplerStatus Sampler(JigPrompts prompts)
    {
        JigPromptPointOptions options = new JigPromptPointOptions
        {
            Cursor = CursorType.Invisible,
            UserInputControls = UserInputControls.Accept3dCoordinates
                                | UserInputControls.NoNegativeResponseAccepted
                                | UserInputControls.NullResponseAccepted
                                | UserInputControls.GovernedByOrthoMode,
        };

        switch (_stage)
        {
            case InputStage.StartPoint:
                options.Message = "\nSpecify the narrow-end point on the first entity: ";
                break;
            case InputStage.EndPoint:
                options.Message = "\nSpecify the wide-end point on the first entity: ";
                break;
            default:
                // The Complete stage asks for no more input, so dragging stops.
                return SamplerStatus.Cancel;
        }

		PromptPointResult result = prompts.AcquirePoint(options);
		// A null response such as Enter also ends the drag here.
		if (result.Status != PromptStatus.OK)
			return SamplerStatus.Cancel;

		// Snapping without extension keeps picks on the curve itself.
		Point3d maskedPoint = _firstCurve.GetClosestPointTo(result.Value, extend: false);
		bool maskedChanged = !_hasTemporaryPoint ||
							 !maskedPoint.IsEqualTo(_temporaryPoint, Tolerance.Global);
		bool cursorChanged = !_hasTemporaryPoint ||
							 !result.Value.IsEqualTo(_cursorPoint, Tolerance.Global);

		// Returning NoChange avoids a redraw when neither point moved.
		if (!maskedChanged && !cursorChanged)
			return SamplerStatus.NoChange;

		_cursorPoint = result.Value;
		_temporaryPoint = maskedPoint;
		// Recomputed on each sample so the guide scales with the current zoom.
		_guideRadius = GetGuideRadius();
		_hasTemporaryPoint = true;
		// Chevrons are rebuilt only in the second stage and only when the snapped point moved;
		// cursor-only moves just redraw the guide.
		if (_stage == InputStage.EndPoint && maskedChanged)
			RebuildPreview();
		return SamplerStatus.OK;
    }

    protected override bool WorldDraw(WorldDraw worldDraw)
    {
        if (worldDraw.RegenAbort)
            return true;

        DrawPointSelectionGuide(worldDraw);

        foreach (Polyline stripe in _previewChevrons)
            worldDraw.Geometry.Draw(stripe);

        return true;
    }

    /// <summary>
    /// Returns false, leaving the stage unchanged, when there is no candidate or when the wide end
    /// equals the narrow end.
    /// </summary>
    public bool AcceptCurrentPoint()
    {
        if (!_hasTemporaryPoint)
            return false;

        switch (_stage)
        {
            case InputStage.StartPoint:
                _startPoint = _temporaryPoint;
                _stage = InputStage.EndPoint;
                break;
            case InputStage.EndPoint:
                if (_startPoint.IsEqualTo(_temporaryPoint, Tolerance.Global))
                    return false;

                _endPoint = _temporaryPoint;
                _stage = InputStage.Complete;
                break;
            default:
                return false;
        }

        _hasTemporaryPoint = false;
        return true;
    }

    public void DisposePreview()
    {
        ClearPreview();
    }

    private void RebuildPreview()
    {
		// The old preview is disposed first; a failed center line then leaves the preview empty.
		ClearPreview();
		if (_startPoint.IsEqualTo(_temporaryPoint, Tolerance.Global))
			return;

		_centerLine = CenterLineBetween2Plines.CreateDynamicCenterLineCurve(
			_firstCurve,
			_secondCurve,
			_startPoint,
			_temporaryPoint);

		if (_centerLine is null)
			return;

		_previewChevrons.AddRange(CreatePreview(
			_centerLine,
			_firstCurve,
			_secondCurve));
    }

    /// <summary>
    /// Virtual, so an override can supply different stripe geometry.
    /// </summary>
    protected virtual List<Polyline> CreatePreview(Polyline centerLine, Curve firstCurve, Curve secondCurve) =>
        DivergeStripes.CreatePreview(centerLine, firstCurve, secondCurve);

    private void ClearPreview()
    {
        foreach (Polyline chevron in _previewChevrons)
            chevron.Dispose();

        _previewChevrons.Clear();
        _centerLine?.Dispose();
        _centerLine = null;
    }

    private void DrawPointSelectionGuide(WorldDraw worldDraw)
    {
        if (!_hasTemporaryPoint)
            return;

        Autodesk.AutoCAD.Colors.Color color =
            Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.DeepSkyBlue);

        using Line cursorToCurve = new Line(_cursorPoint, _temporaryPoint);
        cursorToCurve.Color = color;
        worldDraw.Geometry.Draw(cursorToCurve);

        using Circle cursorGuideCircle = new Circle(
            _temporaryPoint,
            Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis,
            _guideRadius);
        cursorGuideCircle.Color = color;
        worldDraw.Geometry.Draw(cursorGuideCircle);
    }

    private static double GetGuideRadius()
    {
        using ViewTableRecord currentView = Active.Editor.GetCurrentView();
        double viewHeight = currentView.Height / 100.0;
        Tolerance tolerance = Tolerance.Global;
        // The radius is 1% of the view height, but never less than 10 times the point tolerance;
        // for example, a view height of 500 gives a radius of 5.
        return Math.Max(viewHeight, tolerance.EqualPoint * 10.0);
    }
}
