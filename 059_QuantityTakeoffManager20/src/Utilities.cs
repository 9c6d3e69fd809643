/*
 * Reads Civil 3D alignments and surfaces from the active drawing and checks whether a pay item id
 * is purely numeric. Each drawing reader takes the ids from the active Civil document and opens
 * every one for read inside a single transaction on the active AutoCAD document's database. It
 * then commits that transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

#nullable disable

namespace QuantityTakeoffManager20;

internal class Utilities
{
    private static readonly string AeccAppProgId = "AeccXUiLand.AeccApplication.13.8";

    /// <summary>
    /// Returns every alignment in the active document, sorted by Name with default string ordering;
    /// a drawing with no alignments yields an empty list.
    /// </summary>
    internal static List<Alignment> GetAlignments()
    {
        List<Alignment> alignments = [];

        var civilDoc = CivilApplication.ActiveDocument;
        var acadDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
        var alignmentIds = civilDoc.GetAlignmentIds();
        using (Autodesk.AutoCAD.DatabaseServices.Transaction trans = acadDoc.Database.TransactionManager.StartTransaction())
        {
            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId alignmentId in alignmentIds)
            {
                // The cast assumes each id returned by GetAlignmentIds opens as an Alignment; any
                // other type would throw here.
                var alignment = (Alignment)trans.GetObject(alignmentId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                alignments.Add(alignment);
            }
            trans.Commit();
        }
        alignments = [.. alignments.OrderBy(x => x.Name)];
        return alignments;
    }

    /// <summary>
    /// Works like GetAlignments but for surfaces, also sorted by Name.
    /// </summary>
    internal static List<Surface> GetSurfaces()
    {
        List<Surface> surfaces = [];

        var civilDoc = CivilApplication.ActiveDocument;
        var acadDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
        var surfaceIds = civilDoc.GetSurfaceIds();
        using (Autodesk.AutoCAD.DatabaseServices.Transaction trans = acadDoc.Database.TransactionManager.StartTransaction())
        {
            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId surfaceId in surfaceIds)
            {
                var surface = (Surface)trans.GetObject(surfaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                surfaces.Add(surface);
            }
            trans.Commit();
        }
        surfaces = [.. surfaces.OrderBy(x => x.Name)];
        return surfaces;
    }

    /// <summary>
    /// Scans alignments in id order and returns the first whose Name matches exactly and
    /// case-sensitively, or null when none matches.
    /// </summary>
    internal static Alignment GetAlignmentByName(string alignmentName)
    {
        Alignment theAlignment = null;
        var civilDoc = CivilApplication.ActiveDocument;
        var acadDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
        var alignmentIds = civilDoc.GetAlignmentIds();
        using (Autodesk.AutoCAD.DatabaseServices.Transaction trans = acadDoc.Database.TransactionManager.StartTransaction())
        {
            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId alignmentId in alignmentIds)
            {
                var alignment = (Alignment)trans.GetObject(alignmentId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                if (alignment.Name == alignmentName)
                {
                    theAlignment = alignment;
                    break;
                }
            }
            trans.Commit();
        }
        return theAlignment;
    }


    /// <summary>
    /// Spaces are stripped first, so "12 34" becomes "1234" and returns true, while "12A" returns
    /// false; an empty or all-space id also returns true because the loop never runs.
    /// </summary>
    internal static bool IsNumericPayItemId(string payItemId)
    {
        var isNumericPayItem = true;
        var alphanumPayItemId = payItemId.Replace(" ", "");
        foreach (var chr in alphanumPayItemId)
        {
            // Once a non-digit sets the flag false it stays false, though the loop still visits
            // the remaining characters.
            isNumericPayItem = isNumericPayItem && Char.IsDigit(chr);
        }
        return isNumericPayItem;
    }
}
