using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace PavementMarkingToolsCore.Drawing;

/// <summary>
/// The diverge jig's two-stage point picking (start, then end, snapped to the first curve), previewing separation
/// stripes instead of chevrons.
/// </summary>
internal sealed class SeparationDynamicPlacementJig : DivergeDynamicPlacementJig
{
    public SeparationDynamicPlacementJig(Curve firstCurve, Curve secondCurve) : base(firstCurve, secondCurve)
    {
    }

    protected override List<Polyline> CreatePreview(Polyline centerLine, Curve firstCurve, Curve secondCurve) =>
        SeparationStripes.CreatePreview(centerLine, firstCurve, secondCurve);
}
