using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using PELTELIN.CADD.Common.Xml.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20
{
    /// <summary>
    /// The commands that the palettes' toolbars, menus and favorites queue. They act on the user's selection with the
    /// pay items selected in the Entity Manager palette (or in the Favorite Pay Items palette for the *FromFavorites
    /// commands) and the alignment chosen in the Entity Manager palette.
    /// </summary>
    public class PayItemCommands
    {
        #region Assign, Replace, Remove
        [CommandMethod("AssignPayItems")]
        public static void AssignPayItems() => AssignPayItems(EntityManager20.entityManagerPalette.dataGridViewItems, false);

        [CommandMethod("AssignPayItemsFromFavorites")]
        public static void AssignPayItemsFromFavorites() => AssignPayItems(EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems, false);

        [CommandMethod("ReplacePayItems")]
        public static void ReplacePayItems() => AssignPayItems(EntityManager20.entityManagerPalette.dataGridViewItems, true);

        [CommandMethod("ReplacePayItemsFromFavorites")]
        public static void ReplacePayItemsFromFavorites() => AssignPayItems(EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems, true);

        /// <summary>
        /// Tags the selected objects with the grid's selected pay items and puts them on the first item's layer.
        /// Replacing first removes the pay items the objects already carry.
        /// </summary>
        private static void AssignPayItems(DataGridView grid, bool replace)
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            List<ItemXmlData> items = SelectedItems(grid);
            if (items.Count == 0)
            {
                ed.WriteMessage("\nNo pay item(s) selected.");
                return;
            }

            List<ObjectId> objectIds = SelectionManager.SelectEntities(replace ? "\nSelect object(s) to replace pay item(s): " : "\nSelect object(s) to assign pay item(s): ").ToList();
            if (objectIds.Count == 0)
            {
                ed.WriteMessage("\nNo entities selected.");
                return;
            }

            if (replace)
            {
                RemovePayItems(objectIds);
            }
            Tag(objectIds, items, SelectedAlignment());
            ed.WriteMessage($"\n{items.Count} pay item(s) {(replace ? "replaced" : "assigned")} on {objectIds.Count} object(s).");
        }

        [CommandMethod("RemovePayItems")]
        public static void RemovePayItems()
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            List<ObjectId> objectIds = SelectionManager.SelectEntities("\nSelect object(s) to remove pay item(s) from: ").ToList();
            if (objectIds.Count == 0)
            {
                ed.WriteMessage("\nNo entities selected.");
                return;
            }
            RemovePayItems(objectIds);
        }

        /// <summary>Removes the Entity Manager data (2.0 or classic, with the QTO groups) and the property set.</summary>
        private static void RemovePayItems(List<ObjectId> objectIds)
        {
            foreach (ObjectId objectId in objectIds)
            {
                switch (XDataManager.GetPlacingApplication(objectId))
                {
                    case XDataManager.PlacingApplication.EntityManager20:
                        XDataManager.RemoveEntityManager20XDataFromObject(objectId);
                        break;
                    case XDataManager.PlacingApplication.PELTELINEntityManager:
                        XDataManager.RemovePELTELINEntityManagerXDataFromObject(objectId);
                        break;
                }
            }
            PropertySetManager.RemovePropertySetFromObjects(objectIds);
        }
        #endregion

        #region Edit, Match
        /// <summary>
        /// Prompts for one object, lists its pay items, and lets the user change the alignment and the ad-hoc values they
        /// carry; the data is then written again.
        /// </summary>
        [CommandMethod("EditItemAttributes")]
        public static void EditItemAttributes()
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            ObjectId objectId = SelectionManager.SelectEntities("\nSelect object to edit: ", true).FirstOrDefault();
            if (objectId.IsNull)
            {
                ed.WriteMessage("\nNo entities selected.");
                return;
            }
            List<ItemXmlData> items = GetPayItems(objectId, out string alignment);
            if (items.Count == 0)
            {
                ed.WriteMessage("\nObject has no pay items.");
                return;
            }
            foreach (ItemXmlData item in items)
            {
                ed.WriteMessage($"\n{item.PayItemId}  {item.ItemName}  {item.PayItemDescription}");
            }

            PromptResult newAlignment = ed.GetString(new PromptStringOptions($"\nAlignment name <{alignment}>: ") { AllowSpaces = true, DefaultValue = alignment, UseDefaultValue = true });
            if (newAlignment.Status != PromptStatus.OK) return;
            foreach (AdhocXmlData adhoc in items.SelectMany(item => item.Adhocs))
            {
                // An ad-hoc entry reads "LABEL",x,y,"value": only the value is asked for.
                int valueStart = adhoc.Adhoc.LastIndexOf(",\"", StringComparison.Ordinal);
                if (valueStart < 0) continue;
                string value = adhoc.Adhoc.Substring(valueStart + 2).TrimEnd('"');
                PromptResult newValue = ed.GetString(new PromptStringOptions($"\n{adhoc.Adhoc.Substring(0, adhoc.Adhoc.IndexOf(','))} <{value}>: ") { AllowSpaces = true, DefaultValue = value, UseDefaultValue = true });
                if (newValue.Status != PromptStatus.OK) return;
                adhoc.Adhoc = adhoc.Adhoc.Substring(0, valueStart + 2) + newValue.StringResult + "\"";
            }

            var objectIds = new List<ObjectId> { objectId };
            RemovePayItems(objectIds);
            Tag(objectIds, items, newAlignment.StringResult);
        }

        /// <summary>Copies the source object's layer, pay items and alignment to the target objects (replacing theirs).</summary>
        [CommandMethod("MatchProperties")]
        public static void MatchProperties()
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            ObjectId sourceId = SelectionManager.SelectEntities("\nSelect source object: ", true).FirstOrDefault();
            if (sourceId.IsNull)
            {
                ed.WriteMessage("\nNo entities selected.");
                return;
            }
            List<ItemXmlData> items = GetPayItems(sourceId, out string alignment);
            if (items.Count == 0)
            {
                ed.WriteMessage("\nSource object has no pay items.");
                return;
            }
            List<ObjectId> targetIds = SelectionManager.SelectEntities("\nSelect destination object(s): ").Where(id => id != sourceId).ToList();
            if (targetIds.Count == 0)
            {
                ed.WriteMessage("\nNo entities selected.");
                return;
            }
            Layers.ChangeObjectLayer(sourceId, targetIds);
            RemovePayItems(targetIds);
            XDataManager.AddXDataToObjects(targetIds, items, alignment);
            PropertySetManager.AddPropertySetToObjects(targetIds, items, alignment);
        }
        #endregion

        #region Fill Region
        [CommandMethod("FillClosedRegionWithHatch")]
        public static void FillClosedRegionWithHatch() => FillClosedRegionWithHatch(EntityManager20.entityManagerPalette.dataGridViewItems);

        [CommandMethod("FillClosedRegionWithHatchFromFavorites")]
        public static void FillClosedRegionWithHatchFromFavorites() => FillClosedRegionWithHatch(EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems);

        /// <summary>
        /// Fills each selected closed curve with a solid hatch on the first item's layer and tags the hatch with the
        /// selected pay items.
        /// </summary>
        private static void FillClosedRegionWithHatch(DataGridView grid)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            List<ItemXmlData> items = SelectedItems(grid);
            if (items.Count == 0)
            {
                ed.WriteMessage("\nNo pay item(s) selected.");
                return;
            }
            List<ObjectId> boundaryIds = SelectionManager.SelectEntities("\nSelect closed boundary object(s): ").ToList();
            var hatchIds = new List<ObjectId>();
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                foreach (ObjectId boundaryId in boundaryIds)
                {
                    if (!(tr.GetObject(boundaryId, OpenMode.ForRead) is Curve curve) || !curve.Closed)
                    {
                        ed.WriteMessage("\nNot a closed boundary: skipped.");
                        continue;
                    }
                    var hatch = new Hatch();
                    space.AppendEntity(hatch);
                    tr.AddNewlyCreatedDBObject(hatch, true);
                    hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
                    hatch.AppendLoop(HatchLoopTypes.Outermost, new ObjectIdCollection(new[] { boundaryId }));
                    hatch.EvaluateHatch(true);
                    if (Layers.IsLayerInActiveDocument(items[0].Layer)) hatch.Layer = items[0].Layer;
                    hatchIds.Add(hatch.ObjectId);
                }
                tr.Commit();
            }
            if (hatchIds.Count == 0)
            {
                ed.WriteMessage("\nNo closed boundaries selected.");
                return;
            }
            Tag(hatchIds, items, SelectedAlignment());
        }
        #endregion

        #region Highlight
        [CommandMethod("HighlightObjectsWithPayItems")]
        public static void HighlightObjectsWithPayItems() =>
            Highlight(id => XDataManager.GetPlacingApplication(id) != XDataManager.PlacingApplication.None);

        [CommandMethod("HighlightObjectsWithOldPayItems")]
        public static void HighlightObjectsWithOldPayItems() =>
            Highlight(id => XDataManager.GetPlacingApplication(id) == XDataManager.PlacingApplication.PELTELINEntityManager);

        [CommandMethod("HighlightObjectsWithNewPayItems")]
        public static void HighlightObjectsWithNewPayItems() =>
            Highlight(id => XDataManager.GetPlacingApplication(id) == XDataManager.PlacingApplication.EntityManager20);

        [CommandMethod("HighlightObjectsWithoutPayItems")]
        public static void HighlightObjectsWithoutPayItems() =>
            Highlight(id => XDataManager.GetPlacingApplication(id) == XDataManager.PlacingApplication.None);

        [CommandMethod("HighlightObjectsWithSelectedPayItems")]
        public static void HighlightObjectsWithSelectedPayItems() => HighlightObjectsWithSelectedPayItems(EntityManager20.entityManagerPalette.dataGridViewItems);

        [CommandMethod("HighlightObjectsWithSelectedPayItemsFromFavorites")]
        public static void HighlightObjectsWithSelectedPayItemsFromFavorites() => HighlightObjectsWithSelectedPayItems(EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems);

        private static void HighlightObjectsWithSelectedPayItems(DataGridView grid)
        {
            List<string> payItemIds = SelectedItems(grid).Select(item => item.PayItemId).ToList();
            Highlight(id => GetPayItems(id, out string _).Any(item => payItemIds.Contains(item.PayItemId)));
        }

        [CommandMethod("ClearHighlights")]
        public static void ClearHighlights()
        {
            ForEachEntity(entity => entity.Unhighlight());
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("\nHighlights cleared.");
        }

        /// <summary>Highlights the drawing's objects of the selectable kinds that pass the test; the others are left as they are.</summary>
        private static void Highlight(Func<ObjectId, bool> test)
        {
            int count = 0;
            ForEachEntity(entity =>
            {
                if (test(entity.ObjectId))
                {
                    entity.Highlight();
                    count++;
                }
            });
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage($"\nHighlighted {count} entities.");
        }

        private static void ForEachEntity(Action<Entity> action)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            PromptSelectionResult all = doc.Editor.SelectAll(new SelectionFilter(SelectionManager.SelectionFilter_Default));
            if (all.Status != PromptStatus.OK) return;
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in all.Value.GetObjectIds())
                {
                    action((Entity)tr.GetObject(id, OpenMode.ForRead));
                }
                tr.Commit();
            }
        }
        #endregion

        #region Insert Block
        /// <summary>
        /// Inserts the block of the item the palette published (EntityManagerPalette.ItemData) on the current layer; the
        /// palette tags the new reference when the command ends.
        /// </summary>
        [CommandMethod("InsertBlock")]
        public static void InsertBlock()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            string blockName = User_Controls.EntityManagerPalette.ItemData.Block;
            PromptPointResult point = ed.GetPoint($"\nSpecify insertion point for {blockName}: ");
            if (point.Status != PromptStatus.OK) return;
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var blocks = (BlockTable)tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead);
                if (!blocks.Has(blockName))
                {
                    ed.WriteMessage($"\nBlock \"{blockName}\" Not Found in Active Drawing.");
                    return;
                }
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                var reference = new BlockReference(point.Value, blocks[blockName]);
                space.AppendEntity(reference);
                tr.AddNewlyCreatedDBObject(reference, true);
                tr.Commit();
            }
        }
        #endregion

        #region Helpers
        /// <summary>The grid's selected items in row order, category header rows left out.</summary>
        private static List<ItemXmlData> SelectedItems(DataGridView grid) =>
            grid.SelectedRows.Cast<DataGridViewRow>().OrderBy(row => row.Index).Select(row => (ItemXmlData)row.DataBoundItem)
                .Where(item => item != null && item.Placeable).ToList();

        /// <summary>The alignment chosen in the Entity Manager palette; "None" is stored as "".</summary>
        private static string SelectedAlignment()
        {
            string alignment = EntityManager20.entityManagerPalette.toolStripComboBoxAlignments.Text;
            return alignment == "None" ? "" : alignment;
        }

        private static void Tag(List<ObjectId> objectIds, List<ItemXmlData> items, string alignment)
        {
            if (Layers.IsLayerInActiveDocument(items[0].Layer))
            {
                Layers.SetObjectLayer(objectIds, items[0].Layer);
            }
            XDataManager.AddXDataToObjects(objectIds, items, alignment);
            PropertySetManager.AddPropertySetToObjects(objectIds, items, alignment);
        }

        /// <summary>The object's pay items (Entity Manager 2.0 data, else classic) and the alignment stored with them.</summary>
        private static List<ItemXmlData> GetPayItems(ObjectId objectId, out string alignment)
        {
            alignment = "";
            switch (XDataManager.GetPlacingApplication(objectId))
            {
                case XDataManager.PlacingApplication.EntityManager20:
                    using (Transaction tr = objectId.Database.TransactionManager.StartTransaction())
                    {
                        ResultBuffer xdata = tr.GetObject(objectId, OpenMode.ForRead).GetXDataForApplication("EntityManager20");
                        foreach (TypedValue value in xdata)
                        {
                            if (value.Value is string text && text.StartsWith("AlignmentName=")) alignment = text.Substring("AlignmentName=".Length);
                        }
                        tr.Commit();
                    }
                    return XDataManager.GetEntityManager20XData(objectId);
                case XDataManager.PlacingApplication.PELTELINEntityManager:
                    return XDataManager.GetEntityManagerXData(objectId);
                default:
                    return new List<ItemXmlData>();
            }
        }
        #endregion
    }
}
