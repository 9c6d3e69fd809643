/*
 * Prompts the user to pick objects in the active drawing and returns their ids, limited by object
 * type. The filters are public arrays of DXF start codes placed between the "<or" and "or>"
 * operators, so an object passes when its type name matches any one entry. SelectEntities applies
 * SelectionFilter_Default.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Publishing;
using System;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20
{
    public class SelectionManager
    {
        /// <summary>
        /// These arrays are public, static and mutable and are shared by every caller, so changing
        /// an entry changes every later selection that uses the array.
        /// </summary>
        public static TypedValue[] SelectionFilter_Default = new TypedValue[] {
        new TypedValue((int)DxfCode.Operator, "<or"),
        new TypedValue((int)DxfCode.Start, "LINE"),
        new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
        new TypedValue((int)DxfCode.Start, "POLYLINE"),
        new TypedValue((int)DxfCode.Start, "MLINE"),
        new TypedValue((int)DxfCode.Start, "ELLIPSE"),
        new TypedValue((int)DxfCode.Start, "SPLINE"),
        new TypedValue((int)DxfCode.Start, "CIRCLE"),
        new TypedValue((int)DxfCode.Start, "HATCH"),
        new TypedValue((int)DxfCode.Start, "ARC"),
        new TypedValue((int)DxfCode.Start, "AECC_FEATURE_LINE"),
        new TypedValue((int)DxfCode.Start, "AECC_AUTO_CORRIDOR_FEATURE_LINE"),
        new TypedValue((int)DxfCode.Start, "INSERT"),
        new TypedValue((int)DxfCode.Start, "AECC_STRUCTURE"),
        new TypedValue((int)DxfCode.Start, "SOLID"),
        new TypedValue((int)DxfCode.Start, "3DSOLID"),
        new TypedValue((int)DxfCode.Start, "AEC_MVBLOCK_REF"),
        new TypedValue((int)DxfCode.Operator, "or>")
        };

        public static TypedValue[] SelectionFilter_MTEXT_MLEADER = new TypedValue[] {
        new TypedValue((int)DxfCode.Operator, "<or"),
        new TypedValue((int)DxfCode.Start, "MTEXT"),
        new TypedValue((int)DxfCode.Start, "MULTILEADER"),
        new TypedValue((int)DxfCode.Operator, "or>")
        };

        /// <summary>
        /// Returns an empty array rather than null when nothing is selected, so callers can test
        /// Length without a null check.
        /// </summary>
        public static ObjectId[] SelectEntities(string selectionPrompt, bool singleOnly = false)
        {
            // Find the active document
            Document acDoc = Application.DocumentManager.MdiActiveDocument;

            // Find the current editor
            Editor acDocEd = acDoc.Editor;

            // Create a variable to store the list of object ids
            ObjectId[] objectIds = Array.Empty<ObjectId>();

            // Setup Prompt for a filtered selection of objects
            PromptSelectionOptions acPromptOptions = new PromptSelectionOptions();
            acPromptOptions.AllowDuplicates = false;
            acPromptOptions.RejectObjectsFromNonCurrentSpace = true;
            // Objects on locked layers, in a space other than the current one, and paper space
            // viewports are all left out of the returned set.
            acPromptOptions.RejectObjectsOnLockedLayers = true;
            acPromptOptions.RejectPaperspaceViewport = true;
            acPromptOptions.SinglePickInSpace = true;
            // When singleOnly is true, the prompt ends after the first selection instead of
            // repeating until the user presses Enter.
            acPromptOptions.SingleOnly = singleOnly;
            acPromptOptions.MessageForAdding = selectionPrompt;

            // Create the selection filter
            SelectionFilter acSelectionFilter = new SelectionFilter(SelectionFilter_Default);

            // Retrieve the selection set
            PromptSelectionResult acPromptResult = acDocEd.GetSelection(acPromptOptions, acSelectionFilter);

            // If an acceptable status is returned, return the selection set
            if (acPromptResult.Status == PromptStatus.OK)
            {
                // Any status other than OK, such as Cancel or Error, leaves the empty array in
                // place.
                objectIds = acPromptResult.Value.GetObjectIds();
            }

            return objectIds;
        }
    }
}
