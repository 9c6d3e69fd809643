/*
 * Builds green bike lane geometry in an AutoCAD/Civil 3D drawing, stamps the GreenBikeLane
 * window's state onto the entities it creates, and reads that state back. CreateBand computes a
 * closed four-vertex band. PlaceWhiteRect appends that band, sends it to the back, and hatches it
 * solid through AddSolidHatch; both entities then get their records from AddBikePayItem. Three
 * writers build the same records from the window's controls. The "PayItem" Xrecord holds the pay
 * item description. The "GreenBikeLane" Xrecord holds thirteen strings in a fixed order, which
 * MatchCommand reads back by index through GetXrecordValues and the GetTypedValue helpers into the
 * user settings and the window. Drawing methods work inside a transaction the caller supplies, and
 * most methods log exceptions instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PavementMarkingToolsCore
{
    /// <summary>
    /// Static helpers with no fields. Shared state lives in Properties.Settings.Default,
    /// Program.iStripe and the GreenBikeLane window that callers pass in.
    /// </summary>
    internal class GreenBikeLaneHelpers
    {
        #region Methods

        /// <summary>
        /// Coalesces the saved mode to an empty string, so callers can compare it without a null
        /// check.
        /// </summary>
        internal static string GetSelectedMode()
        {
            return (Properties.Settings.Default.userBikeLaneMode ?? string.Empty);
        }

        /// <summary>
        /// Same null-to-empty rule as GetSelectedMode, applied to the saved bike lane type.
        /// </summary>
        internal static string GetSelectedType()
        {
            return (Properties.Settings.Default.userBikeLaneType ?? string.Empty);
        }

        /// <summary>
        /// Moves one entity to the bottom of the draw order of the block table record it lives in.
        /// The entity must already be appended, because its ObjectId is what goes into the
        /// collection. A null entity does nothing, and failures are logged, leaving the draw order
        /// as it was.
        /// </summary>
        internal static void SendToBack(Autodesk.AutoCAD.DatabaseServices.Entity entity, Autodesk.AutoCAD.DatabaseServices.BlockTableRecord btr, Autodesk.AutoCAD.DatabaseServices.Transaction tr)
        {

            try
            {
                if (entity == null) return;
                Autodesk.AutoCAD.DatabaseServices.DrawOrderTable drawOrderTable = tr.GetObject(btr.DrawOrderTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.DrawOrderTable;
                Autodesk.AutoCAD.DatabaseServices.DrawOrderTable drawOrderTable1 = drawOrderTable;
                Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection col = new Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection();
                col.Add(entity.ObjectId);
                drawOrderTable1.MoveToBottom(col);
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }


        }

        /// <summary>
        /// Wraps the given entities in a new selectable group under a name that is unique in the
        /// drawing's group dictionary, inside the caller's transaction.
        /// </summary>
        internal static void CreateGroup(string groupName, IEnumerable<Autodesk.AutoCAD.DatabaseServices.ObjectId> entityIds, Autodesk.AutoCAD.DatabaseServices.Transaction tr)
        {

            try
            {
                // Null and invalid ids are dropped first, so only live objects become group
                // members.
                Autodesk.AutoCAD.DatabaseServices.ObjectId[] ids = entityIds?.Where(id => !id.IsNull && id.IsValid).ToArray();
                // When nothing is left after filtering, no group is created at all, rather than an
                // empty named group.
                if (ids == null || ids.Length == 0) return;
                Autodesk.AutoCAD.DatabaseServices.DBDictionary groupDictionary = tr.GetObject(Active.Database.GroupDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.DBDictionary;// Fetch the existing group dictionary
                string groupBaseName = groupName;
                int counter = 1;
                // Suffixes are tried in order until a name is free. For example, if "Lane" and
                // "Lane_1" both exist, the loop tries "Lane_1" and then settles on "Lane_2".
                while (groupDictionary.Contains(groupName))
                {
                    groupName = $"{groupBaseName}_{counter++}";  // If the group already exists, append "_1", "_2", etc. until we find a unique name
                }
                using (Autodesk.AutoCAD.DatabaseServices.Group group = new Autodesk.AutoCAD.DatabaseServices.Group(groupName, selectable: true))
                {
                    // The group is made database-resident, through the dictionary entry and the
                    // transaction, before its member ids are inserted.
                    groupDictionary.SetAt(groupName, group);
                    tr.AddNewlyCreatedDBObject(group, true);
                    group.InsertAt(0, new Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection(ids));
                }

            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Returns the sideways offset applied to both band edges for the saved justification. With
        /// widthFeet 6, "Left" gives -3, "Right" gives 3, and any other value, including empty,
        /// gives 0. The comparison ignores case.
        /// </summary>
        internal static double GetJustificationShift(double widthFeet)
        {

            try
            {

                string just = Properties.Settings.Default.userBikeLaneJustification ?? string.Empty;
                if (string.Equals(just, "Left", StringComparison.OrdinalIgnoreCase)) return -widthFeet / 2.0;
                if (string.Equals(just, "Right", StringComparison.OrdinalIgnoreCase)) return widthFeet / 2.0;
                return 0;
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
                return 0;
            }
        }

        /// <summary>
        /// Highlights an alignment for visual feedback. A null alignment is ignored, and errors are
        /// logged.
        /// </summary>
        internal static void HighLightAlignment(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            try
            {
                if (alignment == null) return;

                alignment.Highlight();

            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Unlike its neighbours, this method has no try/catch, so a failure in Highlight reaches
        /// the caller.
        /// </summary>
        internal static void HighLightEntity(Autodesk.AutoCAD.DatabaseServices.Entity entity)
        {

            if (entity == null) return;
            entity.Highlight();
        }

        /// <summary>
        /// Removes highlighting, for example from the entity that MatchCommand highlighted. A null
        /// entity is ignored, and errors are logged.
        /// </summary>
        internal static void UnHighLightEntity(Autodesk.AutoCAD.DatabaseServices.Entity entity)
        {

            try
            {
                if (entity == null) return;
                if (entity != null)
                {
                    entity.Unhighlight();
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);

            }
        }

        /// <summary>
        /// Reads every control on the owner window and applies the selected marking's layer to the
        /// entity. It writes the "PayItem" and "GreenBikeLane" Xrecords and finally sets the
        /// colour. The entity needs a database ObjectId, because the records are attached by id.
        /// </summary>
        internal static void ApplyBikeLaneSymbology(Autodesk.AutoCAD.DatabaseServices.Entity ent, GreenBikeLane owner)
        {
            try
            {
                string bikelaneComboBox = owner.BikeLaneComboBox.Text;
                bool checkboxGrouping = owner.CheckBoxGrouping.IsChecked ?? false;
                bool edgeOfPavement = owner.EdgeOfPavementCheckBox.IsChecked ?? false;
                bool lengthCheckBox = owner.LengthCheckBox.IsChecked ?? false;
                string lengthBox = owner.LengthTextBox.Text;
                string typeCombo = owner.TypeComboBox.Text;
                string widthComboBox = owner.WidthComboBox.Text;
                string justComboBox = owner.JustificationComboBox.Text;
                string startStationBox = owner.StartStationTextBox.Text;
                string endStationBox = owner.EndStationTextBox.Text;
                // A blank offset is stored as "0", which matches the default that MatchCommand
                // uses at index 10.
                string offsetBox = string.IsNullOrWhiteSpace(owner.OffsetTextBox.Text) ? "0" : owner.OffsetTextBox.Text;
                string modeCombo = owner.ModeComboBox.Text;
                string alignment = owner.AlignmentCombo.Text ?? string.Empty;

                // Overwrites the shared Program.iStripe with the marking found by name in the
                // settings history, so other code that reads it sees this selection afterwards.
                Program.iStripe = PavementMarking.GetPavementMarkingFromName(Program.settings.BikeLanePayItemHistory, owner.BikeLaneComboBox.Text);

                Properties.Settings.Default.userBikeLaneComboBox = owner.BikeLaneComboBox.Text;
                string layer = Program.iStripe?.PavementPayItem?.attributes?.Layer;
                // The layer and the "PayItem" record are both applied only when the looked-up
                // marking has a layer. Without one, the entity keeps its layer and gets only the
                // UI-state record.
                if (!string.IsNullOrWhiteSpace(layer))
                {
                    ent.Layer = layer;
                    // Apply bike lane pay item from the selected pavement marking
                    if ((owner.BikeLaneComboBox.SelectedItem is PavementMarking pm) && pm.PavementPayItem != null)
                    {
                        var pi = pm.PavementPayItem;

                        Common.XDataUtility.AddXrecord(
                            ent.ObjectId,
                            "PayItem",
                            new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                                new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, pi.Description)));
                    }
                }

                // ✅ Xrecord UI state
                Common.XDataUtility.AddXrecord(
                    ent.ObjectId,
                    "GreenBikeLane",
                    new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, bikelaneComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, checkboxGrouping.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, edgeOfPavement.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthCheckBox.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, typeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, widthComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, justComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, startStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, endStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, offsetBox),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, modeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, alignment)));

                // The colour is set last, so if writing either Xrecord throws, the catch skips it
                // and the entity keeps its previous colour.
                ent.ColorIndex = 3;
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Writes the same two records as ApplyBikeLaneSymbology but leaves the layer, colour and
        /// Program.iStripe untouched. The "PayItem" record depends only on the combo's selected
        /// item carrying a pay item. PlaceWhiteRect and AddSolidHatch call it for the outline and
        /// for the hatch.
        /// </summary>
        internal static void AddBikePayItem(Autodesk.AutoCAD.DatabaseServices.Entity ent, GreenBikeLane owner)
        {
            try
            {
                string bikelaneComboBox = owner.BikeLaneComboBox.Text;
                bool checkboxGrouping = owner.CheckBoxGrouping.IsChecked ?? false;
                bool edgeOfPavement = owner.EdgeOfPavementCheckBox.IsChecked ?? false;
                bool lengthCheckBox = owner.LengthCheckBox.IsChecked ?? false;
                string lengthBox = owner.LengthTextBox.Text;
                string typeCombo = owner.TypeComboBox.Text;
                string widthComboBox = owner.WidthComboBox.Text;
                string justComboBox = owner.JustificationComboBox.Text;
                string startStationBox = owner.StartStationTextBox.Text;
                string endStationBox = owner.EndStationTextBox.Text;
                string offsetBox = string.IsNullOrWhiteSpace(owner.OffsetTextBox.Text) ? "0" : owner.OffsetTextBox.Text;
                string modeCombo = owner.ModeComboBox.Text;
                string alignment = owner.AlignmentCombo.Text ?? string.Empty;

                // Apply bike lane pay item from the selected pavement marking
                if ((owner.BikeLaneComboBox.SelectedItem is PavementMarking pm) && pm.PavementPayItem != null)
                {
                    var pi = pm.PavementPayItem;

                    // The record holds a single string, the pay item description, which
                    // MatchCommand reads back at index 0.
                    Common.XDataUtility.AddXrecord(
                        ent.ObjectId,
                        "PayItem",
                        new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                            new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, pi.Description)));
                }

                // ✅ Xrecord UI state
                Common.XDataUtility.AddXrecord(
                    ent.ObjectId,
                    "GreenBikeLane",
                    new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, bikelaneComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, checkboxGrouping.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, edgeOfPavement.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthCheckBox.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, typeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, widthComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, justComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, startStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, endStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, offsetBox),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, modeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, alignment)));
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Takes the pay item from the marking passed in rather than from the combo selection,
        /// while the UI state still comes from the window.
        /// </summary>
        internal static void TryAddPayItemXRecord(Autodesk.AutoCAD.DatabaseServices.Entity ent, PavementMarking pavementMarking, GreenBikeLane owner)
        {
            try
            {
                string bikelaneComboBox = owner.BikeLaneComboBox.Text;
                bool checkboxGrouping = owner.CheckBoxGrouping.IsChecked ?? false;
                bool edgeOfPavement = owner.EdgeOfPavementCheckBox.IsChecked ?? false;
                bool lengthCheckBox = owner.LengthCheckBox.IsChecked ?? false;
                string lengthBox = owner.LengthTextBox.Text;
                string typeCombo = owner.TypeComboBox.Text;
                string widthComboBox = owner.WidthComboBox.Text;
                string justComboBox = owner.JustificationComboBox.Text;
                string startStationBox = owner.StartStationTextBox.Text;
                string endStationBox = owner.EndStationTextBox.Text;
                string offsetBox = string.IsNullOrWhiteSpace(owner.OffsetTextBox.Text) ? "0" : owner.OffsetTextBox.Text;
                string modeCombo = owner.ModeComboBox.Text;
                string alignment = owner.AlignmentCombo.Text ?? string.Empty;

                string? desc = pavementMarking?.PavementPayItem?.Description;
                // A blank description or an entity with no ObjectId, meaning one not yet in a
                // database, skips both records together, so neither is written without the other.
                if (string.IsNullOrWhiteSpace(desc) || ent.ObjectId.IsNull) return;

                // Pay item XRecord
                Common.XDataUtility.AddXrecord(
                    ent.ObjectId,
                    "PayItem",
                    new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, desc)));

                // UI state XRecord
                Common.XDataUtility.AddXrecord(
                    ent.ObjectId,
                    "GreenBikeLane",
                    new Autodesk.AutoCAD.DatabaseServices.ResultBuffer(
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, bikelaneComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, checkboxGrouping.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, edgeOfPavement.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthCheckBox.ToString()),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, lengthBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, typeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, widthComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, justComboBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, startStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, endStationBox ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, offsetBox),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, modeCombo ?? string.Empty),
                        new Autodesk.AutoCAD.DatabaseServices.TypedValue((int)Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataAsciiString, alignment)));
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Forces the band onto layer "0" in colour 7, appends it, sends it to the back, adds a
        /// matching solid hatch, and stamps the outline's records. Appending and registering with
        /// the transaction must come first, because SendToBack and the Xrecords need a database
        /// ObjectId.
        /// </summary>
        internal static void PlaceWhiteRect(Autodesk.AutoCAD.DatabaseServices.Polyline pline, Autodesk.AutoCAD.DatabaseServices.BlockTableRecord btr, Autodesk.AutoCAD.DatabaseServices.Transaction tr, GreenBikeLane owner)
        {
            try
            {
                pline.Layer = "0";
                pline.ColorIndex = 7; // white
                btr.AppendEntity(pline);
                tr.AddNewlyCreatedDBObject(pline, true);
                SendToBack(pline, btr, tr);
                // The hatch is created after the outline was moved to the bottom, and its own
                // SendToBack then places it beneath the outline, so the outline draws over the
                // fill.
                AddSolidHatch(pline, 7, btr, tr, owner);
                AddBikePayItem(pline, owner);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);

            }


        }

        /// <summary>
        /// Adds a solid hatch bounded by one polyline, on the boundary's layer, in the given colour
        /// index. The boundary must already be in the database, because the loop is built from its
        /// ObjectId.
        /// </summary>
        internal static void AddSolidHatch(Autodesk.AutoCAD.DatabaseServices.Polyline boundary, short colorIndex, Autodesk.AutoCAD.DatabaseServices.BlockTableRecord btr, Autodesk.AutoCAD.DatabaseServices.Transaction tr, GreenBikeLane owner)
        {
            try
            {
                using (Autodesk.AutoCAD.DatabaseServices.Hatch h = new Autodesk.AutoCAD.DatabaseServices.Hatch())
                {
                    h.SetHatchPattern(Autodesk.AutoCAD.DatabaseServices.HatchPatternType.PreDefined, "SOLID");
                    h.Layer = boundary.Layer;
                    h.ColorIndex = colorIndex;
                    // The hatch is appended and registered before the loop is added, since the
                    // loop refers to another database object by id.
                    btr.AppendEntity(h);
                    tr.AddNewlyCreatedDBObject(h, true);
                    SendToBack(h, btr, tr);
                    Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection col = new Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection();
                    col.Add(boundary.ObjectId);
                    Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection ids = col;
                    h.AppendLoop(Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes.Default, ids);
                    // Evaluation computes the fill from the loop just appended, so it must follow
                    // AppendLoop.
                    h.EvaluateHatch(true);
                    AddBikePayItem(h, owner);
                }
            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }


        }

        /// <summary>
        /// Returns a closed rectangle spanning from a to b, offset sideways by near to far along
        /// uPerp, with both offsets moved by justShift. Example: a=(0,0), b=(100,0), uPerp=(0,1),
        /// near=2, far=8 and justShift=-3 give corners (0,-1), (0,5), (100,5) and (100,-1). The
        /// result is not in any database, and on failure it is null, so callers must check before
        /// appending.
        /// </summary>
        internal static Autodesk.AutoCAD.DatabaseServices.Polyline CreateBand(Autodesk.AutoCAD.Geometry.Point3d a, Autodesk.AutoCAD.Geometry.Point3d b, Autodesk.AutoCAD.Geometry.Vector3d uPerp, double near, double far, double justShift)
        {

            try
            {

                // With a unit-length uPerp, near and far are plain distances in drawing units.
                var p1 = a + uPerp * (near + justShift);
                var p2 = a + uPerp * (far + justShift);
                var p3 = b + uPerp * (far + justShift);
                var p4 = b + uPerp * (near + justShift);
                Autodesk.AutoCAD.DatabaseServices.Polyline pline = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                // The corner order a-near, a-far, b-far, b-near traces the perimeter without
                // crossing. Z values are dropped because the lightweight polyline stores 2D
                // vertices.
                pline.AddVertexAt(0, new Autodesk.AutoCAD.Geometry.Point2d(p1.X, p1.Y), 0, 0, 0);
                pline.AddVertexAt(1, new Autodesk.AutoCAD.Geometry.Point2d(p2.X, p2.Y), 0, 0, 0);
                pline.AddVertexAt(2, new Autodesk.AutoCAD.Geometry.Point2d(p3.X, p3.Y), 0, 0, 0);
                pline.AddVertexAt(3, new Autodesk.AutoCAD.Geometry.Point2d(p4.X, p4.Y), 0, 0, 0);
                pline.Closed = true;
                return pline;
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
                return null;
            }

        }

        /// <summary>
        /// Reads a named Xrecord from an entity's extension dictionary in its own open-close
        /// transaction, read-only. It returns null when there is no extension dictionary, when no
        /// record has that name, or when anything fails; failures log only the message. An id that
        /// is not an Entity fails the cast and so also returns null.
        /// </summary>
        public static Autodesk.AutoCAD.DatabaseServices.TypedValue[] GetXrecordValues(Autodesk.AutoCAD.DatabaseServices.ObjectId entId, string xrecordName)
        {
            try
            {
                using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    Autodesk.AutoCAD.DatabaseServices.Entity ent = (Autodesk.AutoCAD.DatabaseServices.Entity)tr.GetObject(entId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                    Autodesk.AutoCAD.DatabaseServices.ObjectId extDictId = ent.ExtensionDictionary;
                    if (extDictId.IsNull || !extDictId.IsValid) return null;
                    Autodesk.AutoCAD.DatabaseServices.DBDictionary extDict = (Autodesk.AutoCAD.DatabaseServices.DBDictionary)tr.GetObject(extDictId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                    if (!extDict.Contains(xrecordName)) return null;
                    Autodesk.AutoCAD.DatabaseServices.Xrecord xrec = (Autodesk.AutoCAD.DatabaseServices.Xrecord)tr.GetObject(extDict.GetAt(xrecordName), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                    Autodesk.AutoCAD.DatabaseServices.ResultBuffer? resultBuffer = xrec?.Data;
                    // Values come back in stored order, so array index i is the i-th value the
                    // writers above put in the ResultBuffer.
                    return resultBuffer?.AsArray();
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("GreenBikeLaneHelpers.GetXrecordValues(): " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the default for a null array, an index outside 0 to Length-1, or a null value.
        /// With the 13-value UI record, index 12 is read and index 13 falls back to the default.
        /// </summary>
        public static string GetTypedValueString(Autodesk.AutoCAD.DatabaseServices.TypedValue[] values, int index, string defaultValue = "")
        {
            if (values == null || index < 0 || index >= values.Length) return defaultValue;
            return values[index].Value?.ToString() ?? defaultValue;
        }

        /// <summary>
        /// The writers store bool.ToString() output, "True" or "False", which bool.TryParse reads
        /// back. Anything unparsable, or a missing entry, gives the default.
        /// </summary>
        private static bool GetTypedValueBool(Autodesk.AutoCAD.DatabaseServices.TypedValue[] values, int index, bool defaultValue = false)
        {
            string s = GetTypedValueString(values, index, defaultValue.ToString());
            return bool.TryParse(s, out var b) ? b : defaultValue;
        }

        /// <summary>
        /// A stored double is returned directly. Other values are parsed from their string form
        /// with the current culture, and a failed parse or a missing entry gives the default.
        /// </summary>
        public static double GetTypedValueDouble(Autodesk.AutoCAD.DatabaseServices.TypedValue[] values, int index, double defaultValue = 0.0)
        {
            if (values == null || index < 0 || index >= values.Length || values[index].Value == null) return defaultValue;

            if (values[index].Value is double d) return d;
            return double.TryParse(values[index].Value.ToString(), out var dd) ? dd : defaultValue;
        }

        /// <summary>
        /// Matches the window to an existing bike lane entity. The user picks one, it is
        /// highlighted and kept on owner.selectedMatchEntity, and its stored records are pushed
        /// back into the settings and controls. An entity without the records yields all defaults.
        /// </summary>
        internal static void MatchCommand(GreenBikeLane owner)
        {

            try
            {
                Autodesk.AutoCAD.EditorInput.Editor editor = Active.Document.Editor;

                Autodesk.AutoCAD.EditorInput.PromptEntityOptions peo = new Autodesk.AutoCAD.EditorInput.PromptEntityOptions("\nSelect a Green Bike Lane:  ");
                peo.SetRejectMessage("\nObject must be a Green Bike Lane: ");
                // The true argument requires an exact class match, so only these two types, not
                // classes derived from them, pass the prompt filter.
                peo.AddAllowedClass(typeof(Autodesk.AutoCAD.DatabaseServices.Polyline), true);
                peo.AddAllowedClass(typeof(Autodesk.AutoCAD.DatabaseServices.Hatch), true);

                Autodesk.AutoCAD.EditorInput.PromptEntityResult per = editor.GetEntity(peo);
                // Cancelling or any other non-OK prompt result returns before anything is
                // highlighted or changed.
                if (per.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK) return;

                // Highlight selected entity
                using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    // The object is opened read-only, since this step only highlights the entity
                    // and keeps a reference to it.
                    Autodesk.AutoCAD.DatabaseServices.Entity ent = tr.GetObject(per.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity;
                    owner.selectedMatchEntity = ent;
                    GreenBikeLaneHelpers.HighLightEntity(ent);
                    tr.Commit();
                }

                // Read Xrecords fresh from DB after the transaction
                Autodesk.AutoCAD.DatabaseServices.TypedValue[] payItemVals = GreenBikeLaneHelpers.GetXrecordValues(per.ObjectId, "PayItem");
                // A missing record gives a null array, which makes every following read return its
                // default.
                Autodesk.AutoCAD.DatabaseServices.TypedValue[] glbVals = GreenBikeLaneHelpers.GetXrecordValues(per.ObjectId, "GreenBikeLane");

                // The combo text is restored from the "PayItem" description, not from the combo
                // text stored at index 0 of the UI record.
                string? bikelaneXrec = GetTypedValueString(payItemVals, 0, "");
                string? bikelaneComboBox = GetTypedValueString(glbVals, 0, "");
                bool checkboxGrouping = GetTypedValueBool(glbVals, 1, false);
                bool edgeOfPavement = GetTypedValueBool(glbVals, 2, false);
                bool lengthCheckBox = GetTypedValueBool(glbVals, 3, false);
                string? lengthBox = GetTypedValueString(glbVals, 4, "");
                string? typeCombo = GetTypedValueString(glbVals, 5, "");
                string? widthComboBox = GetTypedValueString(glbVals, 6, "");
                string? justComboBox = GetTypedValueString(glbVals, 7, "");
                string? startStationBox = GetTypedValueString(glbVals, 8, "");
                string? endStationBox = GetTypedValueString(glbVals, 9, "");
                // The default "0" matches the writers, which store a blank offset as "0".
                string? offsetBox = GetTypedValueString(glbVals, 10, "0");
                string? modeCombo = GetTypedValueString(glbVals, 11, "");
                string? alignment = GetTypedValueString(glbVals, 12, "");

                // Apply to UI
                owner.BikeLaneComboBox.Text = bikelaneXrec;
                // Apart from the two combos set directly, the restored values go to the user
                // settings rather than straight to the controls.
                Properties.Settings.Default.userBikeLaneGroupCheckBox = checkboxGrouping;
                Properties.Settings.Default.userEdgeOfPavementCheckBox = edgeOfPavement;
                Properties.Settings.Default.userLengthCheckBox = lengthCheckBox;
                Properties.Settings.Default.userLengthTextBox = lengthBox;
                Properties.Settings.Default.userBikeLaneType = typeCombo;
                Properties.Settings.Default.userBikeLaneWidth = widthComboBox;
                Properties.Settings.Default.userBikeLaneJustification = justComboBox;
                Properties.Settings.Default.userBikeLaneStartStation = startStationBox;
                Properties.Settings.Default.userBikeLaneEndStation = endStationBox;
                Properties.Settings.Default.userBikeLaneStationOffset = offsetBox;
                Properties.Settings.Default.userBikeLaneMode = modeCombo;
                owner.AlignmentCombo.Text = alignment;


            }
            catch (System.Exception ex)
            {

                LoggerUtility.LogEx(ex);
            }


        }

        #endregion Methods
    }
}
