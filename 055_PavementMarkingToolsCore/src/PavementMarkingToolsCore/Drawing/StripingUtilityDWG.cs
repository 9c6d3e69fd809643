using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Common;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PavementMarkingToolsCore.Drawing;

/// <summary>
/// Drawing helpers shared by the striping, separation and diverge tools. A stripe's XData is the pay item
/// block's list (Common.Block.SetXData) with four entries added at the end of the PELTELINEntityManager
/// section: [2] PayItem=, [3] Description=, [4] Layer=, ... [12] AlignmentName=, [13] adhoc=,
/// [14] UnitOfMeasure=, [15] Side=, [16] TotalLength=, [17] SkipLength=, [18] StripeLength=.
/// </summary>
public static class StripingUtilityDWG
{
    public const string ApplicationName = "PELTELINEntityManager";

    /// <summary>Puts the stripe on its pay item's layer, made in the drawing when it is missing.</summary>
    public static void AddLayerToStripe(PavementMarking pm, ref Polyline stripe, Transaction tr)
    {
        string layer = pm?.PavementPayItem?.attributes?.Layer;
        if (string.IsNullOrEmpty(layer)) return;
        var layers = (LayerTable)tr.GetObject(Active.Database.LayerTableId, OpenMode.ForRead);
        if (!layers.Has(layer))
        {
            layers.UpgradeOpen();
            var record = new LayerTableRecord { Name = layer };
            layers.Add(record);
            tr.AddNewlyCreatedDBObject(record, true);
        }
        stripe.Layer = layer;
    }

    /// <summary>Colour and line type follow the layer.</summary>
    public static void AddSymbologyToPolyLine(ref Polyline stripe)
    {
        stripe.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256);
        stripe.Linetype = "ByLayer";
    }

    public static void SetStripeXData(PavementMarking pm, ref ResultBuffer rb, string alignmentName, string side, string totalLength)
    {
        var block = Block.BuildPIBlock(pm.PavementPayItem, alignmentName);
        var blockData = new ResultBuffer();
        block.SetXData(ref blockData);
        TypedValue[] values = blockData.AsArray();
        int next = 1;
        while (next < values.Length && values[next].TypeCode != (short)DxfCode.ExtendedDataRegAppName) next++;
        foreach (TypedValue value in values.Take(next)) rb.Add(value);
        rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "Side=" + side));
        rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "TotalLength=" + totalLength));
        rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "SkipLength=" + pm.SkipLength));
        rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "StripeLength=" + pm.StripeLength));
        foreach (TypedValue value in values.Skip(next)) rb.Add(value);
    }

    /// <summary>The stripe's PELTELINEntityManager XData, from the application name on; null when it has none.</summary>
    public static TypedValue[] GetStripeXData(ObjectId id)
    {
        using Transaction tr = id.Database.TransactionManager.StartOpenCloseTransaction();
        DBObject obj = tr.GetObject(id, OpenMode.ForRead);
        using ResultBuffer rb = obj.GetXDataForApplication(ApplicationName);
        return rb?.AsArray();
    }

    public static Point3d ReadPointFromCurve(Curve curve)
    {
        CurveUtility.ReadPointFromCurve(curve, out Point3d point);
        return point;
    }

    public static Point3d GetPoint(Transaction tr, string message)
    {
        PromptPointResult result = Active.Editor.GetPoint("\n" + message + ": ");
        return result.Value;
    }

    public static void PromptUserForAlignment(ref Curve curve, ref Alignment alignment, ref string curveId, ref bool is3dPoly)
    {
        AlignmentUtility.PromptUserForAlignmentALT(ref curve, ref alignment, ref curveId);
        is3dPoly = curve is Polyline3d;
    }
}
