/*
 * Prompts the user to pick an entity, and through a PromptForEntityEnding hook swaps a pick made
 * inside an external reference for a copy of the picked curve in the host drawing. GetEntity
 * resets the static selectedEntity, subscribes the handler, runs the prompt, and unsubscribes in
 * finally. The handler runs before the prompt returns, so it can replace the selected object and
 * write Message and Remove into the shared selectedEntity. For xref picks, Civil objects
 * contribute their BaseCurve, other curves are cloned, and a picked 3D polyline is flattened into
 * a 2D polyline. Because the state is static, each call overwrites the previous call's results.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Aec.DatabaseServices;
using Entity = Autodesk.Aec.DatabaseServices.Entity;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PavementMarkingToolsCore
{
    public static class PromptForEntityEndingEventHandler
    {
        /// <summary>
        /// Shared between GetEntity and the event handler; it must exist before the prompt starts,
        /// because the handler writes into it.
        /// </summary>
        public static SelectedEntity selectedEntity { get; set; }
        public static Point3d PickedPoint { get; set; }

        public static SelectedEntity GetEntity(Autodesk.AutoCAD.ApplicationServices.Document doc, Transaction tr, string message)
        {
            try
            {
                // Created before subscribing, since the handler sets Message and Remove on this
                // instance.
                selectedEntity = new SelectedEntity();
                // Subscribed before Editor.GetEntity so the handler fires for this prompt.
                doc.Editor.PromptForEntityEnding += OnPromptForEntityEnding;

                PromptEntityOptions entityOptions = new PromptEntityOptions("\n" + message);
                PromptEntityResult entityResult = doc.Editor.GetEntity(entityOptions);

                if (entityResult.Status == PromptStatus.OK)
                {
                    // When the handler substituted the selection, this id is the new curve in the
                    // host drawing rather than the xref object.
                    selectedEntity.SelectedObject = tr.GetObject(entityResult.ObjectId, OpenMode.ForRead);
                    // Only defaulted when the handler left no message, so text like "Alignment:
                    // name" set during an xref pick is kept.
                    if (string.IsNullOrEmpty(selectedEntity.Message)) selectedEntity.Message = "Object Id: " + selectedEntity.SelectedObject.ObjectId.ToString();
                    PickedPoint = entityResult.PickedPoint;
                }
                else
                {
                    // A cancelled or failed prompt resets the pick point and returns null.
                    PickedPoint = default(Point3d);
                    message = string.Empty;
                    return null;
                }

                return selectedEntity;
            }
            catch (System.Exception ex)
            {
                // The exception is logged and the method falls through to return null.
                LoggerUtility.LogEx(ex);
                message = string.Empty;
            }
            finally
            {
                // Removed in finally so the handler stays attached only for the duration of this
                // prompt.
                Active.Editor.PromptForEntityEnding -= OnPromptForEntityEnding;
            }

            return null;
        }

        private static void OnPromptForEntityEnding(object sender, PromptForEntityEndingEventArgs e)
        {
            // Only successful picks are examined; anything else leaves the result untouched.
            if (e.Result.Status != PromptStatus.OK) return;

            ObjectId objectId = e.Result.ObjectId;
            Database contextDatabase = objectId.Database;
            Editor editor = sender as Editor;

            Curve newCurve = null;

            using (Transaction tr = contextDatabase.TransactionManager.StartTransaction())
            {
                //determine if selected object is external reference
                BlockReference br = null;
                // The cast throws for anything that is not a block reference; the exception is
                // swallowed so br stays null, which sends control to the non-block branch.
                try { br = (BlockReference)tr.GetObject(objectId, OpenMode.ForRead); } catch { }
                if (br != null)
                {
                    //get the block table record pointed to by the block reference
                    ObjectId tableRecordId = br.BlockTableRecord;
                    BlockTableRecord btr =
                      (BlockTableRecord)tr.GetObject(tableRecordId, OpenMode.ForRead);

                    //test the flag in the block table record
                    if (btr == null) return;
                    // Ordinary block references are left as picked; only xref blocks are drilled
                    // into.
                    if (!btr.IsFromExternalReference) return;

                    // Repeats the pick non-interactively at the same point to reach the object
                    // nested inside the xref, without prompting the user a second time.
                    var options = new PromptNestedEntityOptions("");
                    options.NonInteractivePickPoint = e.Result.PickedPoint;
                    options.UseNonInteractivePickPoint = true;

                    PromptNestedEntityResult nestedEntityResult = editor.GetNestedEntity(options);

                    if (nestedEntityResult.Status != PromptStatus.OK) return;

                    try
                    {
                        ObjectId selectedObjId = nestedEntityResult.ObjectId;
                        Database xRefDWG = btr.GetXrefDatabase(true);

                        // Switches the working database to the xref while its objects are read,
                        // and switches back after its transaction closes or on an exception.
                        HostApplicationServices.WorkingDatabase = xRefDWG;
                        using (Transaction trSel = xRefDWG.TransactionManager.StartTransaction())
                        {
                            DBObject oSel = trSel.GetObject(selectedObjId, OpenMode.ForRead);

                            // A DXF class name starting with "aecc" marks a Civil object;
                            // lowercasing makes the test case-insensitive.
                            if (oSel.Id.ObjectClass.DxfName.ToLower().StartsWith("aecc"))
                            {
                                DBObject dbObj = trSel.GetObject(oSel.Id, OpenMode.ForRead);
                                if (dbObj != null)
                                {
                                    Alignment alignment = dbObj as Alignment;

                                    if (alignment == null)
                                    {
                                        // A Civil object that is not an alignment is cast to a
                                        // Civil entity for its BaseCurve; if the cast throws, the
                                        // outer catch restores the working database and the pick
                                        // is left unchanged.
                                        Autodesk.Civil.DatabaseServices.Entity entity = (Autodesk.Civil.DatabaseServices.Entity)trSel.GetObject(oSel.Id, OpenMode.ForRead);
                                        if (entity != null)
                                        {
                                            newCurve = entity.BaseCurve;
                                            selectedEntity.Message = "Object Id: " + oSel.Id.ToString();
                                        }
                                    }
                                    else
                                    {
                                        newCurve = alignment.BaseCurve;
                                        selectedEntity.Message = "Alignment: " + alignment.Name;
                                    }
                                }
                            }
                            else
                            {
                                Curve curveSel = null;
                                // A picked vertex of a 3D polyline resolves to its owning
                                // polyline, so the whole curve is copied. A picked object that is
                                // not a Curve throws here and lands in the outer catch.
                                if (oSel is PolylineVertex3d) curveSel = (Curve)trSel.GetObject(oSel.OwnerId, OpenMode.ForRead);
                                else curveSel = (Curve)trSel.GetObject(oSel.Id, OpenMode.ForRead);

                                if (curveSel != null)
                                {
                                    // Cloned because the source belongs to the xref database; the
                                    // clone has no database and can be appended to the host
                                    // drawing.
                                    newCurve = (Curve)curveSel.Clone();
                                    selectedEntity.Message = "Object Id: " + oSel.Id.ToString();
                                }
                            }

                            // A 3D polyline is flattened to a 2D polyline at elevation zero, which
                            // replaces its clone before it is added to the host drawing.
                            if (oSel is Polyline3d)
                            {
                                // Tests oSel rather than curveSel, so a pick that landed on a
                                // vertex keeps the cloned 3D polyline instead of a flattened one.
                                Polyline3d poly3d = (Polyline3d)oSel;

                                if (poly3d != null)
                                {
                                    // The clone belongs to no database, so it is disposed before
                                    // being replaced.
                                    if (newCurve != null) newCurve.Dispose();
                                    newCurve = CreatePolylineFromPolyline3d(poly3d);
                                }
                            }

                            trSel.Commit();

                        }
                        // Restored before the host drawing is written to.
                        HostApplicationServices.WorkingDatabase = contextDatabase;

                        if (newCurve != null)
                        {
                            // Opens whichever space is current, model or paper, for writing.
                            BlockTableRecord btrCAD = (BlockTableRecord)tr.GetObject(contextDatabase.CurrentSpaceId, OpenMode.ForWrite);
                            if (btrCAD == null)
                            {
                                newCurve.Dispose();
                                return;
                            }

                            ObjectId newCurveObjId = btrCAD.AppendEntity(newCurve);
                            // Registering the curve with the outer transaction makes it persist
                            // when tr commits.
                            tr.AddNewlyCreatedDBObject(newCurve, true);
                            tr.TransactionManager.QueueForGraphicsFlush();

                            // Wraps the new curve as a picked selection with no graphics marker.
                            SelectedObject so = new SelectedObject(newCurveObjId, SelectionMethod.Pick, IntPtr.Zero);

                            // Flags that the returned object is a curve created in the host
                            // drawing by this handler, not the object the user clicked.
                            selectedEntity.Remove = true;
                            // Replaces the prompt's result, so GetEntity receives the new curve's
                            // id.
                            e.ReplaceSelectedObject(so);
                        }
                        else
                        {
                            // Cleared so that GetEntity falls back to the "Object Id:" message.
                            selectedEntity.Message = string.Empty;
                            return;
                        }
                    }
                    catch
                    {
                        // Any failure while reading the xref restores the working database and
                        // leaves the pick unreplaced.
                        HostApplicationServices.WorkingDatabase = contextDatabase;
                    }
                }
                else
                {
                    // For a direct pick in the host drawing, an alignment only sets the message to
                    // its name; the selection itself stays as picked.
                    DBObject dbObj = tr.GetObject(e.Result.ObjectId, OpenMode.ForRead);

                    if (dbObj.Id.ObjectClass.DxfName.ToLower().StartsWith("aecc"))
                    {
                        Alignment alignment = tr.GetObject(dbObj.Id, OpenMode.ForRead) as Alignment;
                        if (alignment != null)
                        {
                            if (alignment != null)
                            {
                                newCurve = alignment.BaseCurve;
                                selectedEntity.Message = "Alignment: " + alignment.Name;
                            }
                            else
                            {
                                Entity entity = (Entity)tr.GetObject(dbObj.Id, OpenMode.ForRead);
                                if (entity != null)
                                {
                                    newCurve = entity.BaseCurve;
                                    selectedEntity.Message = "Object Id: " + dbObj.Id.ToString();
                                }
                            }
                        }
                    }
                }
                // Commits the outer transaction, which also saves any curve appended above.
                tr.Commit();
            }
        }

        /// <summary>
        /// Keeps each vertex's X and Y and sets Z to 0; for example, a vertex at (10, 20, 5.5)
        /// becomes (10, 20, 0). The result is a simple, open polyline at elevation 0 with zero
        /// widths and no bulges, so every segment is straight. It is returned without being added
        /// to any database.
        /// </summary>
        private static Polyline2d CreatePolylineFromPolyline3d(Polyline3d poly3d)
        {
            Polyline2d poly2d = null;

            Point3dCollection pnts = new Point3dCollection();

            // An open transaction is needed because the vertices are read through
            // ObjectId.GetObject.
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId vertexId in poly3d)
                {
                    PolylineVertex3d pnt3d = (PolylineVertex3d)vertexId.GetObject(OpenMode.ForRead);
                    pnts.Add(new Point3d(pnt3d.Position.X, pnt3d.Position.Y, 0.0));
                }

                poly2d = new Polyline2d(Poly2dType.SimplePoly, pnts, 0, false, 0, 0, null);

                tr.Commit();
            }

            return poly2d;
        }
    }

    /// <summary>
    /// Carries the result of a pick: Message is text describing it, SelectedObject is the object
    /// opened for read, and Remove is set when that object was created by the prompt handler.
    /// </summary>
    public class SelectedEntity
    {
        public string Message { get; set; }
        public DBObject SelectedObject { get; set; }
        public bool Remove { get; set; }
    }
}
