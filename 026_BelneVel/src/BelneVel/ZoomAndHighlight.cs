/*
 * Highlights, and zooms the view to, the model-space entities of the active drawing that belong to
 * a named sign assembly. A block reference belongs when its Panel or Post xrecord holds that
 * assembly name. A note label or connector line belongs when a handle stored in its Sign or
 * Connector xrecord leads to an object whose Panel or Post name matches. ZoomAndHighlightAssembly
 * gates both steps on the static Enabled flag and on user settings. ProcessZoom gathers matching
 * extents through the Add helpers, and ZoomExtents then fits the current view to them.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using System;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace BelneVel
{
    public class ZoomAndHighlight 
    {
        /// <summary>
        /// Static switch shared by all callers; when it is false, ZoomAndHighlightAssembly does
        /// nothing whatever the user settings say.
        /// </summary>
        public static bool Enabled = true;

        public static void ZoomAndHighlightAssembly(string assemblyName)
        {
            if (!Enabled) return;
            // When both settings are on, highlighting runs before zooming.
            if (BelneVel.Properties.Settings.Default.userHighlight) ProcessHighlight(assemblyName);
            if (BelneVel.Properties.Settings.Default.userZoomUsed) ProcessZoom(assemblyName);
        }

        /// <summary>
        /// Makes one pass over model space. Each entity is unhighlighted first, which clears marks
        /// from any earlier assembly, and only a matching entity is then highlighted again. An
        /// exception anywhere ends the pass and is logged.
        /// </summary>
        internal static void ProcessHighlight(string assemblyName)
        {
            try
            {
                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    BlockTable bt = (BlockTable)myT.GetObject(Active.Database.BlockTableId, OpenMode.ForRead, false);
                    BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead, false);

                    foreach (ObjectId id in btr)
                    {
                        Entity ent = (Entity)myT.GetObject(id, OpenMode.ForRead, false);
                        ent.Unhighlight();

                        if (id.ObjectClass.DxfName == "INSERT")
                        {
                            BlockReference br = (BlockReference)myT.GetObject(id, OpenMode.ForRead, false);
                            // Blocks with neither xrecord are skipped; a block that has a Panel
                            // xrecord takes the panel name even if it also has a Post xrecord.
                            if (!PeltelinSigns.ContainsXrecord(id, "Panel") && !PeltelinSigns.ContainsXrecord(id, "Post")) continue;

                            string name = String.Empty;
                            if (PeltelinSigns.ContainsXrecord(id, "Panel")) name = PeltelinSigns.GetPanelAssemblyNameXrecord(id);
                            else name = PeltelinSigns.GetPostAssemblyNameXrecord(id);
                            // The comparison ignores case and surrounding whitespace, so " Post A"
                            // matches "post a".
                            if (name.ToLower().Trim() != assemblyName.ToLower().Trim()) continue;

                            br.Highlight();
                        }
                        else if (id.ObjectClass.DxfName == "AECC_GENERAL_NOTE_LABEL")
                        {
                            NoteLabel note = (NoteLabel)myT.GetObject(id, OpenMode.ForRead, false);
                            ObjectId extId = note.ExtensionDictionary;
                            if (extId.IsNull) continue;

                            DBDictionary dict = (DBDictionary)myT.GetObject(extId, OpenMode.ForRead, false);
                            if (!dict.Contains("Sign")) continue;

                            Xrecord xrec = (Xrecord)myT.GetObject(dict.GetAt("Sign"), OpenMode.ForRead, false);

                            TypedValue[] arrayXrec = xrec.Data.AsArray();

                            // The first xrecord value holds the linked object's handle as hex
                            // text; for example "1A3" gives 419.
                            Handle hand = new Handle(Convert.ToInt64(arrayXrec[0].Value.ToString(), 16));

                            ObjectId connId = ObjectId.Null;
                            // When the handle is unknown, connId stays null, and the check below
                            // skips the label.
                            Active.Database.TryGetObjectId(hand, out connId);

                            if (connId.IsNull || !connId.IsValid || connId.IsErased || connId.IsEffectivelyErased) continue;

                            string populatedXrecordName = String.Empty;
                            if (PeltelinSigns.ContainsXrecord(connId, "Panel")) populatedXrecordName = PeltelinSigns.GetPanelAssemblyNameXrecord(connId);
                            else populatedXrecordName = PeltelinSigns.GetPostAssemblyNameXrecord(connId);
                            if (populatedXrecordName.ToLower().Trim() != assemblyName.ToLower().Trim()) continue;

                            note.Highlight();
                        }
                        else if (id.ObjectClass.DxfName == "LINE")
                        {
                            Line ln = (Line)myT.GetObject(id, OpenMode.ForRead, false);
                            ObjectId extId = ln.ExtensionDictionary;
                            if (extId.IsNull) continue;

                            DBDictionary dict = (DBDictionary)myT.GetObject(extId, OpenMode.ForRead, false);
                            if (!dict.Contains("Connector")) continue;

                            Xrecord xrec = (Xrecord)myT.GetObject(dict.GetAt("Connector"), OpenMode.ForRead, false);

                            TypedValue[] arrayXrec = xrec.Data.AsArray();

                            ObjectId connId = ObjectId.Null;
                            // If the first value is blank, the second holds a block handle.
                            // Otherwise, if the third value is blank, the fourth holds a
                            // note-label handle. If neither is blank, connId stays null and the
                            // line is skipped.
                            if (String.IsNullOrWhiteSpace(arrayXrec[0].Value.ToString()))
                            {
                                //LineBlockHandle
                                Handle hand = new Handle(Convert.ToInt64(arrayXrec[1].Value.ToString(), 16));
                                Active.Database.TryGetObjectId(hand, out connId);
                            }
                            else if (String.IsNullOrWhiteSpace(arrayXrec[2].Value.ToString()))
                            {
                                //NoteLabelHandle
                                Handle hand = new Handle(Convert.ToInt64(arrayXrec[3].Value.ToString(), 16));
                                Active.Database.TryGetObjectId(hand, out connId);
                            }

                            if (connId.IsNull || !connId.IsValid || connId.IsErased || connId.IsEffectivelyErased) continue;

                            string populatedXrecordName = String.Empty;
                            if (PeltelinSigns.ContainsXrecord(connId, "Panel")) populatedXrecordName = PeltelinSigns.GetPanelAssemblyNameXrecord(connId);
                            else populatedXrecordName = PeltelinSigns.GetPostAssemblyNameXrecord(connId);
                            if (populatedXrecordName.ToLower().Trim() != assemblyName.ToLower().Trim()) continue;

                            ln.Highlight();
                        }
                    }
                    myT.Commit();
                }
                // Refreshes the display so that highlight changes show right away.
                Active.Editor.UpdateScreen();
            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - ProcessHighlight: " + ex.Message); }
        }

        /// <summary>
        /// Returns at once when TileMode is false, that is when a layout is current rather than
        /// model space.
        /// </summary>
        internal static void ProcessZoom(string assemblyName)
        {
            try
            {
                if (!Active.Database.TileMode) return;

                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    // Empty, its minimum above its maximum: new Extents3d() would hold the origin.
                    Extents3d ext = new Extents3d(new Point3d(1e20, 1e20, 1e20), new Point3d(-1e20, -1e20, -1e20));

                    BlockTable bt = (BlockTable)myT.GetObject(Active.Database.BlockTableId, OpenMode.ForRead, false);
                    BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead, false);

                    foreach (ObjectId id in btr)
                    {
                        // Each helper opens its own transaction for the entity and adds to ext
                        // only when the entity matches the assembly.
                        if (id.ObjectClass.DxfName == "INSERT") AddBlockExtents(ref ext, assemblyName, id);
                        else if (id.ObjectClass.DxfName == "AECC_GENERAL_NOTE_LABEL") AddLabelExtents(ref ext, assemblyName, id);
                        else if (id.ObjectClass.DxfName == "LINE") AddConnectorExtents(ref ext, assemblyName, id);
                    }

                    // When nothing matched, ext is still the inverted empty box, and ZoomExtents
                    // leaves the view unchanged.
                    ZoomExtents(ext);

                    myT.Commit();
                    Active.Editor.UpdateScreen();
                }
            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - ProcessZoom: " + ex.Message); }
        }

        private static void ZoomExtents(Extents3d ext)
        {
            try
            {
                // A box that received no entity keeps min above max, so nothing matched and the
                // view is left unchanged.
                if (ext.MinPoint.X > ext.MaxPoint.X || ext.MinPoint.Y > ext.MaxPoint.Y) return;
                using (ViewTableRecord view = Active.Editor.GetCurrentView())
                {
                    // Builds the view-to-world transform from the view direction's plane, the
                    // shift to the view target and the view twist, in that order.
                    Matrix3d matrix = Matrix3d.PlaneToWorld(view.ViewDirection);
                    matrix = Matrix3d.Displacement(view.Target - Point3d.Origin) * matrix;
                    matrix = Matrix3d.Rotation(-view.ViewTwist, view.ViewDirection, view.Target) * matrix;

                    // The inverse maps world coordinates into view coordinates, where X and Y run
                    // across the screen's width and height.
                    matrix = matrix.Inverse();

                    ext.TransformBy(matrix);

                    // userZoom scales the fitted size; for example, a factor of 1.5 turns a 100 by
                    // 40 box into a 150 by 60 view centred on the box.
                    view.Width = Properties.Settings.Default.userZoom * (ext.MaxPoint.X - ext.MinPoint.X);
                    view.Height = Properties.Settings.Default.userZoom * (ext.MaxPoint.Y - ext.MinPoint.Y);
                    view.CenterPoint = new Point2d(
                                (ext.MaxPoint.X + ext.MinPoint.X) / 2.0,
                                (ext.MaxPoint.Y + ext.MinPoint.Y) / 2.0);

                    Active.Editor.SetCurrentView(view);
                }
            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - ZoomExtents: " + ex.Message); }
        }

        /// <summary>
        /// Grows ext by a block reference's geometric extents when the block has bounds and its
        /// Panel or Post name matches the assembly. Each early exit commits the read-only
        /// transaction before returning.
        /// </summary>
        private static void AddBlockExtents(ref Extents3d ext, string assemblyName, ObjectId id)
        {
            try
            {
                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    BlockReference oRef = (BlockReference)myT.GetObject(id, OpenMode.ForRead, false);

                    // Bounds has no value for an entity without extents; the method stops here
                    // before reading GeometricExtents.
                    if (!oRef.Bounds.HasValue) { myT.Commit(); return; }

                    string name = String.Empty;
                    if (PeltelinSigns.ContainsXrecord(id, "Panel")) name = PeltelinSigns.GetPanelAssemblyNameXrecord(id);
                    else if (PeltelinSigns.ContainsXrecord(id, "Post")) name = PeltelinSigns.GetPostAssemblyNameXrecord(id);
                    else { myT.Commit(); return; }
                    if (name.ToLower().Trim() != assemblyName.ToLower().Trim()) { myT.Commit(); return; }

                    Extents3d e = oRef.GeometricExtents;

                    // ext is passed by ref because Extents3d is a struct, so the caller's box
                    // receives this growth.
                    ext.AddExtents(e);

                    myT.Commit();
                }
            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - AddBlockExtents: " + ex.Message); }
        }

        /// <summary>
        /// Grows ext by a note label's extents when the handle in its Sign xrecord leads to a live
        /// object. That object's Panel name, or else its Post name, must match the assembly. A
        /// target with neither xrecord is skipped.
        /// </summary>
        private static void AddLabelExtents(ref Extents3d ext, string assemblyName, ObjectId id)
        {
            try
            {
                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    NoteLabel note = (NoteLabel)myT.GetObject(id, OpenMode.ForRead, false);

                    if (!note.Bounds.HasValue) { myT.Commit(); return; }
                    ObjectId extId = note.ExtensionDictionary;
                    if (extId.IsNull) { myT.Commit(); return; }

                    DBDictionary dict = (DBDictionary)myT.GetObject(extId, OpenMode.ForRead, false);
                    if (!dict.Contains("Sign")) { myT.Commit(); return; }

                    Xrecord xrec = (Xrecord)myT.GetObject(dict.GetAt("Sign"), OpenMode.ForRead, false);

                    TypedValue[] arrayXrec = xrec.Data.AsArray();

                    // Text that is not hex makes Convert throw; the catch logs it and the label
                    // adds nothing.
                    Handle hand = new Handle(Convert.ToInt64(arrayXrec[0].Value.ToString(), 16));

                    ObjectId connId = ObjectId.Null;
                    Active.Database.TryGetObjectId(hand, out connId);

                    if (connId.IsNull || !connId.IsValid || connId.IsErased || connId.IsEffectivelyErased) { myT.Commit(); return; }

                    string name = String.Empty;
                    if (PeltelinSigns.ContainsXrecord(connId, "Panel")) name = PeltelinSigns.GetPanelAssemblyNameXrecord(connId);
                    else if (PeltelinSigns.ContainsXrecord(connId, "Post")) name = PeltelinSigns.GetPostAssemblyNameXrecord(connId);
                    else { myT.Commit(); return; }
                    if (name.ToLower().Trim() != assemblyName.ToLower().Trim()) { myT.Commit(); return; }

                    ext.AddExtents(note.GeometricExtents);

                    myT.Commit();
                }

            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - AddLabelExtents: " + ex.Message); }
        }

        /// <summary>
        /// Grows ext by a connector line's extents. It reads the target handle from the Connector
        /// xrecord the same way ProcessHighlight does, then compares the target's Panel name, or
        /// else its Post name, with the assembly.
        /// </summary>
        private static void AddConnectorExtents(ref Extents3d ext, string assemblyName, ObjectId id)
        {
            try
            {
                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    Line ln = (Line)myT.GetObject(id, OpenMode.ForRead, false);


                    if (!ln.Bounds.HasValue) { myT.Commit(); return; }
                    ObjectId extId = ln.ExtensionDictionary;
                    if (extId.IsNull) { myT.Commit(); return; }

                    DBDictionary dict = (DBDictionary)myT.GetObject(extId, OpenMode.ForRead, false);
                    if (!dict.Contains("Connector")) { myT.Commit(); return; }

                    Xrecord xrec = (Xrecord)myT.GetObject(dict.GetAt("Connector"), OpenMode.ForRead, false);

                    TypedValue[] arrayXrec = xrec.Data.AsArray();

                    ObjectId connId = ObjectId.Null;
                    if (String.IsNullOrWhiteSpace(arrayXrec[0].Value.ToString()))
                    {
                        //LineBlockHandle
                        Handle hand = new Handle(Convert.ToInt64(arrayXrec[1].Value.ToString(), 16));
                        Active.Database.TryGetObjectId(hand, out connId);
                    }
                    else if (String.IsNullOrWhiteSpace(arrayXrec[2].Value.ToString()))
                    {
                        //NoteLabelHandle
                        Handle hand = new Handle(Convert.ToInt64(arrayXrec[3].Value.ToString(), 16));
                        Active.Database.TryGetObjectId(hand, out connId);
                    }

                    if (connId.IsNull || !connId.IsValid || connId.IsErased || connId.IsEffectivelyErased) { myT.Commit(); return; }

                    string name = String.Empty;
                    if (PeltelinSigns.ContainsXrecord(connId, "Panel")) name = PeltelinSigns.GetPanelAssemblyNameXrecord(connId);
                    else name = PeltelinSigns.GetPostAssemblyNameXrecord(connId);
                    if (name.ToLower().Trim() != assemblyName.ToLower().Trim()) { myT.Commit(); return; }


                    ext.AddExtents(ln.GeometricExtents);
                    myT.Commit();
                }

            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - AddConnectorExtents: " + ex.Message); }
        }

        /// <summary>
        /// Unhighlights every entity in model space without matching anything; ProcessHighlight
        /// does the same reset inside its own loop.
        /// </summary>
        internal static void ClearHighlights()
        {
            try
            {
                using (Transaction myT = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    BlockTable bt = (BlockTable)myT.GetObject(Active.Database.BlockTableId, OpenMode.ForRead, false);
                    BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead, false);

                    foreach (ObjectId id in btr)
                    {
                        Entity ent = (Entity)myT.GetObject(id, OpenMode.ForRead, false);
                        ent.Unhighlight();
                    }
                    // The screen is refreshed before the commit, inside the transaction.
                    Active.Editor.UpdateScreen();
                    myT.Commit();
                }
            }
            catch (Exception ex) { LoggerUtility.Log("ZoomAndHighlight - ClearHighlights: " + ex.Message); }
        }
    }
}
