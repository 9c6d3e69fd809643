/*
 * Draws table cells into the active drawing's model space as MText and Line entities, using text
 * and line styles looked up once in the constructor; each style is applied only if its lookup
 * succeeded. Every entity goes through AppendEntity, which tags it with an extension-dictionary
 * Xrecord "SheetName" holding the current sheet title. RemoveSheet deletes layouts and Line or
 * MText entities whose tag matches a given name, and GetTableStart finds the lowest tagged entity.
 * DrawSheet clones a template layout, centres its viewport on the table area, tags the layout the
 * same way and saves the document. If LabelSheetChecked is set, it then imports the layout into a
 * sheet set subset while the sheet set database is locked.
 */
using ACSMCOMPONENTS25Lib;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Reflection;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Exception = Autodesk.AutoCAD.Runtime.Exception;

namespace EvneDex
{
    internal class TableDrawingAutoCAD : TableDrawing
    {
        //**********************************************************************
        private ObjectId text_layer;
        /// <summary>
        /// Every found flag starts true and is cleared by the constructor when its lookup fails;
        /// the drawing methods then leave that property at the database default.
        /// </summary>
        private bool text_layer_found = true;

        private Color text_color;
        private bool text_color_found = true;

        private ObjectId text_style;
        private bool text_style_found = true;

        private LineWeight line_weight;

        private Color line_color;
        private bool line_color_found = true;

        private ObjectId line_type;
        private bool line_type_found = true;

        private ObjectId line_layer;
        private bool line_layer_found = true;

        //**********************************************************************


        public TableDrawingAutoCAD(AutoCADSettings settings) : base(settings)
        {
            // The same database is passed to every style, layer and linetype lookup below.
            Database db = CADProperties.GetDB();

            this.text_color = CADProperties.GetColor(settings.text_color);
            // A null colour means the configured colour name did not resolve.
            if (this.text_color == null) this.text_color_found = false;

            this.line_color = CADProperties.GetColor(settings.line_color);
            if (this.line_color == null) this.line_color_found = false;

            // The out parameters write the found flags directly, replacing their true defaults.
            this.text_style = CADProperties.GetTextStyle(settings.text_style, out this.text_style_found, db);

            this.text_layer = CADProperties.GetLayer(settings.text_layer, out this.text_layer_found, db);

            this.line_layer = CADProperties.GetLayer(settings.line_layer, out this.line_layer_found, db);

            this.line_type = CADProperties.GetLineType(settings.line_type, out this.line_type_found, db);

            // Line weight has no found flag, so DrawLine assigns whatever this returns.
            this.line_weight = CADProperties.GetLineWeight(settings.line_weight);
        }

        //**********************************************************************
        /// <summary>
        /// Method to Draw a String Central around the center of the Cell
        /// </summary>
        /// <param name="cell">the cell holding the text to be written</param>
        /// <param name="align">the requested alignment</param>
        /// <param name="x_pos">the x position of the cell</param>
        /// <param name="y_pos">the y position of the cell</param>
        protected override void DrawText(Cell cell, TextAlignment align, double x_pos, double y_pos)
        {
            //get the delta in the y direction, the height is padded, this is the amount to add to 
            //the vertical spot to make sure that the text is centered

            MText acMText = new MText();
            // Style, layer and colour are set before Contents and before GeometricExtents is read,
            // so the measured size reflects the configured text style.
            acMText.SetDatabaseDefaults();

            if (this.text_style_found) acMText.TextStyleId = this.text_style;
            if (this.text_layer_found) acMText.LayerId = this.text_layer;
            if (this.text_color_found) acMText.Color = this.text_color;

            // The cell value is already upper-case because of Cell's setter.
            acMText.Contents = cell.value;

            // dx and dy are the width and height of the text as measured before it is placed.
            double dy = Math.Abs(acMText.GeometricExtents.MaxPoint.Y - acMText.GeometricExtents.MinPoint.Y);
            double half_dy = dy / 2;
            double half_cell_height = cell.Height / 2;

            double dx = Math.Abs(acMText.GeometricExtents.MaxPoint.X - acMText.GeometricExtents.MinPoint.X);
            double half_dx = dx / 2;
            double half_cell_width = cell.Width / 2;

            double draw_x = x_pos;
            double draw_y = y_pos;

            // The case is picked from cell.align; the align parameter is not read. Positions treat
            // x_pos, y_pos as the cell's top-left corner, with the cell extending down.
            switch (cell.align)
            {
                case TextAlignment.Middle:
                    // Centres the text horizontally: for a cell 40 wide at x 0 and text 10 wide,
                    // draw_x = 20 - 5 = 15, so the text spans 15 to 25.
                    draw_x = x_pos + (half_cell_width - half_dx);
                    draw_y = y_pos - half_cell_height + half_dy;
                    break;
                case TextAlignment.Left:
                    // Pads from the left edge by half the horizontal buffer.
                    draw_x = x_pos + (cell.Horizontal_Buffer / 2);
                    draw_y = y_pos - half_cell_height + half_dy;
                    break;
                case TextAlignment.Right:
                    // The text's right edge sits half a buffer inside the cell: width 40, buffer
                    // 4, dx 10 gives draw_x = 40 - 2 - 10 = 28, ending at 38.
                    draw_x = x_pos + (cell.Width - (cell.Horizontal_Buffer / 2) - dx);
                    draw_y = y_pos - half_cell_height + half_dy;
                    break;
                case TextAlignment.RightBottom:
                    draw_x = x_pos + (cell.Width - (cell.Horizontal_Buffer / 2) - dx);
                    draw_y = y_pos - (half_cell_height * 2) + dy;
                    break;
                default:
                    // Any other alignment keeps draw_x at the cell's left edge.
                    draw_y = y_pos - half_cell_height + half_dy;
                    break;
            }

            // The vertical position is set here the same way for every alignment. With MText's
            // default top-left attachment, y 100, cell height 10 and text height 2.5 give 100 - 5
            // + 1.25 = 96.25, so the text spans 96.25 down to 93.75 around the cell's middle at
            // 95.
            draw_y = y_pos - half_cell_height + half_dy;

            acMText.Location = new Autodesk.AutoCAD.Geometry.Point3d(draw_x, draw_y, 0);
            // AppendEntity also adds the SheetName tag used by RemoveSheet and GetTableStart.
            AppendEntity(acMText);
        }

        /// <summary>
        /// This overload has an empty body, so calls through it draw nothing.
        /// </summary>
        protected override void DrawText(Cell cell, double x_pos, double y_pos)
        { }

        //**********************************************************************
        /// <summary>
        /// Method to query the current database for an "Object" based on the id of that object
        /// </summary>
        /// <param name="object_id">the object id</param>
        /// <returns>the database object</returns>
        private DBObject GetObject(ObjectId object_id)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor ed = doc.Editor;
            Database db = doc.Database;

            //Begin the transaction on the CAD side.
            using (Transaction transaction = db.TransactionManager.StartTransaction())
            {
                //Get the CAD object from the database
                DBObject obj = transaction.GetObject(object_id, OpenMode.ForRead, false);
                // The object is opened for read, and the transaction ends, uncommitted, as the
                // method returns.
                return obj;
            }
        }

        private void SetViewport(Autodesk.AutoCAD.DatabaseServices.Layout l, double x, double y, double width, double height)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor ed = doc.Editor;
            Database db = doc.Database;

            //Begin the transaction on the CAD side.
            using (Transaction myT = db.TransactionManager.StartTransaction())
            {
                //Open the viewport defined in the current layout
                Autodesk.AutoCAD.DatabaseServices.Layout openLayout = (Autodesk.AutoCAD.DatabaseServices.Layout)myT.GetObject(l.ObjectId, OpenMode.ForRead);
                // Index 1 is taken because the first entry returned by GetViewports on a paper
                // space layout is the overall paper space viewport, not a floating one.
                Viewport aVp = myT.GetObject(openLayout.GetViewports()[1], OpenMode.ForWrite, false) as Viewport;

                //Turn on the viewport
                aVp.On = true;

                //Set the viewport center and the target of the viewing, effectively the zoom
                aVp.ViewTarget = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
                // Centres the view on the table rectangle, whose top-left is (x, y): x 0, y 0,
                // width 400, height 280 give a centre of (200, -140).
                aVp.ViewCenter = new Autodesk.AutoCAD.Geometry.Point2d((x + (width / 2)), (y - (height / 2)));

                // Without this commit the On and ViewCenter changes would be discarded.
                myT.Commit();
            }
        }

        /// <summary>
        /// Tags the layout with the current sheet title under "SheetName", the key RemoveSheet
        /// matches on; SetAt replaces any existing entry with that key.
        /// </summary>
        private void AddLayoutXRecord(Autodesk.AutoCAD.DatabaseServices.Layout l)
        {
            using (Transaction tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.DatabaseServices.Layout layout = (Autodesk.AutoCAD.DatabaseServices.Layout)tr.GetObject(l.ObjectId, OpenMode.ForWrite);
                ObjectId ID = layout.ExtensionDictionary;

                // The extension dictionary is created only when the layout has none.
                if (ID.IsNull)
                {
                    layout.CreateExtensionDictionary();
                    ID = layout.ExtensionDictionary;
                }

                DBDictionary dict = (DBDictionary)tr.GetObject(ID, OpenMode.ForWrite);
                Xrecord xRec = new Xrecord();
                ResultBuffer buffer = new ResultBuffer();

                buffer.Add(new TypedValue((int)DxfCode.Text, SheetSettings.SheetTitle));

                xRec.Data = buffer;
                dict.SetAt("SheetName", xRec);
                tr.AddNewlyCreatedDBObject(xRec, true);

                tr.Commit();
            }
        }

        /// <summary>
        /// Method take a predefined template layout and clone to a new working layout, 
        /// number it and set the view of its viewport
        /// </summary>
        internal override void DrawSheet(double x, double y)
        {
            //Get the size of the table to use
            double width = this.TableSettings.table_width;
            // The table size is used only to centre the viewport.
            double height = this.TableSettings.table_height;

            //We need to specify the name of the layout we wish to clone.
            //We also need the name of the new layout to be.
            string templateLayoutName = ((AutoCADSettings)(this.TableSettings)).template_name;
            SSMWrapper ssm = ((AutoCADSettings)(this.TableSettings)).ssm_wrapper;

            //clone it and rename it and create a sheet for it
            string newLayoutname = SheetSettings.SheetNumberPrefix + SheetSettings.NewSheetNumber + SheetSettings.Suffix;
            // Builds the layout name from the sheet parts: prefix "A-", number 12, an empty suffix
            // and title "PLAN" give "A-12 PLAN".
            newLayoutname = newLayoutname + " " + SheetSettings.SheetTitle;

            //The new layout is placed after the existing layouts.
            int templateLayoutCount = Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.LayoutCount;

            try
            {
                // If cloning throws, the method returns at once, so no viewport, tag, save or
                // sheet set step runs.
                Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CloneLayout(templateLayoutName, newLayoutname, templateLayoutCount);
            }
            catch
            {
                return;
            }

            // The clone is made current before its id is looked up and its viewport edited.
            Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout = newLayoutname;

            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor ed = doc.Editor;
            Database db = doc.Database;

            //Get the LayoutID from the newly cloned drawing view ID
            ObjectId LayID = Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.GetLayoutId(newLayoutname);

            //Get the layout from the CAD side
            Autodesk.AutoCAD.DatabaseServices.Layout l = GetObject(LayID) as Autodesk.AutoCAD.DatabaseServices.Layout;

            //Set the Viewport, turns the viewport back on and sets its zoom on the clone
            this.SetViewport(l, x, y, width, height);

            // The layout tag lets RemoveSheet later delete this layout by sheet title.
            this.AddLayoutXRecord(l);

            //Save the document
            object Document = doc.GetAcadDocument();
            // Save is called late-bound through reflection on the COM document object.
            Document.GetType().InvokeMember("Save", BindingFlags.InvokeMethod, null, Document, null);

            // The sheet set import runs only when LabelSheetChecked is set.
            if (!SheetSettings.LabelSheetChecked) return;

            AcSmSubset acSubSet = null;
            AcSmSheet acsSheet = null;
            AcSmAcDbLayoutReference acLayRef = null;
            bool locked = false;
            try
            {
                // locked is set only after LockDb returns, so the finally block unlocks only a
                // database that was actually locked.
                ssm.db.LockDb(db);
                locked = true;

                acSubSet = ((AutoCADSettings)(this.TableSettings)).SelectedSubset;
                acLayRef = new AcSmAcDbLayoutReference();
                acLayRef.InitNew(acSubSet);
                acLayRef.SetFileName(doc.Name);
                // The layout reference points at the current drawing file and the new layout's
                // name.
                acLayRef.SetName(newLayoutname);

                // import the sheet
                acsSheet = acSubSet.ImportSheet(acLayRef);

                // set some properties for the sheet
                acsSheet.SetTitle(SheetSettings.SheetTitle);
                // The sheet number omits the suffix, which the layout name includes.
                acsSheet.SetNumber(SheetSettings.SheetNumberPrefix + SheetSettings.NewSheetNumber);

                // insert the sheet into the subset
                acSubSet.InsertComponent(acsSheet, null);

                // Unlock runs in the finally block, whether or not an earlier call throws.
            }
            catch { }
            finally
            {
                // Passing true keeps the changes made while locked; any exception from the import
                // steps is swallowed by the empty catch before this runs.
                if (locked) ssm.db.UnlockDb(db, true);
            }

            
            //Refresh the editor
            ed.Regen();
        }

        /// <summary>
        /// Draw the lines around a cell
        /// </summary>
        /// <param name="cell">the cell to draw the lines of</param>
        /// <param name="x_pos">the x position of the cell</param>
        /// <param name="y_pos">the y position of the cell</param>
        protected override void DrawLines(Cell cell, double x_pos, double y_pos)
        {
            // y_pos is the cell's top edge and the cell extends down by its height; each side is
            // drawn only if its flag is set.
            double width = cell.Width;
            double height = cell.Height;

            if (cell.DrawLines.Top)
            {
                this.DrawLine(x_pos, y_pos, x_pos + width, y_pos);
            }

            if (cell.DrawLines.Left)
            {
                this.DrawLine(x_pos, y_pos, x_pos, y_pos - height);
            }

            if (cell.DrawLines.Bottom)
            {
                this.DrawLine(x_pos, y_pos - height, x_pos + width, y_pos - height);
            }

            if (cell.DrawLines.Right)
            {
                this.DrawLine(x_pos + width, y_pos, x_pos + width, y_pos - height);
            }
        }

        private void DrawLine(double start_x, double start_y, double end_x, double end_y)
        {
            Line acLine = new Line();
            // Colour, layer and linetype are applied only when their lookups succeeded.
            acLine.SetDatabaseDefaults();

            if (this.line_color_found) acLine.Color = this.line_color;
            if (this.line_layer_found) acLine.LayerId = this.line_layer;
            if (this.line_type_found) acLine.LinetypeId = this.line_type;

            // Line weight is assigned unconditionally.
            acLine.LineWeight = line_weight;

            acLine.StartPoint = new Autodesk.AutoCAD.Geometry.Point3d(start_x, start_y, 0);
            acLine.EndPoint = new Autodesk.AutoCAD.Geometry.Point3d(end_x, end_y, 0);

            this.AppendEntity(acLine);
        }

        /// <summary>
        /// Measures text height with database defaults only: no style, layer or colour is set
        /// before reading the extents, unlike in DrawText.
        /// </summary>
        internal override double GetCADHeight(string value)
        {
            MText acMText = new MText();
            acMText.SetDatabaseDefaults();

            acMText.Contents = value;

            double dy = Math.Abs(acMText.GeometricExtents.MaxPoint.Y - acMText.GeometricExtents.MinPoint.Y);

            return dy;
        }

        /// <summary>
        /// Measures text width the same way as GetCADHeight, from database defaults.
        /// </summary>
        internal override double GetCADWidth(string value)
        {
            MText acMText = new MText();
            acMText.SetDatabaseDefaults();

            acMText.Contents = value;

            double dx = Math.Abs(acMText.GeometricExtents.MaxPoint.X - acMText.GeometricExtents.MinPoint.X);

            return dx;
        }

        private void AppendEntity(Autodesk.AutoCAD.DatabaseServices.Entity entity)
        {
            // Each call runs its own transaction, so every entity is committed separately.
            Database db = Application.DocumentManager.MdiActiveDocument.Database;

            using (Transaction myT = db.TransactionManager.StartTransaction())
            {
                // get the model space block
                BlockTable acBlkTbl = (BlockTable)myT.GetObject(db.BlockTableId,
                                                                 OpenMode.ForRead);
                // Model space is opened for write so the entity can be appended.
                BlockTableRecord acBlkTblRec = (BlockTableRecord)myT.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],
                                                                               OpenMode.ForWrite);

                // add entity
                acBlkTblRec.AppendEntity(entity);
                // The entity must be in the database before an extension dictionary can be created
                // for it, so this comes before the tagging below.
                myT.AddNewlyCreatedDBObject(entity, true);

                //********************************************************
                ObjectId ID = entity.ExtensionDictionary;

                if (ID.IsNull)
                {
                    entity.CreateExtensionDictionary();
                    ID = entity.ExtensionDictionary;
                }

                DBDictionary dict = (DBDictionary)myT.GetObject(ID, OpenMode.ForWrite);
                Xrecord xRec = new Xrecord();
                ResultBuffer buffer = new ResultBuffer();

                // Tags the entity with the sheet title that is current at the time it is drawn.
                buffer.Add(new TypedValue((int)DxfCode.Text, SheetSettings.SheetTitle));

                xRec.Data = buffer;
                dict.SetAt("SheetName", xRec);
                myT.AddNewlyCreatedDBObject(xRec, true);
                //********************************************************

                // commit
                myT.Commit();
            }
        }

        /// <summary>
        /// Works in two passes in one transaction: it first deletes layouts whose SheetName tag
        /// equals assemblyName, then erases model space Line and MText entities carrying the same
        /// tag. Anything without an extension dictionary or a SheetName entry is skipped, and only
        /// the first typed value of the Xrecord is compared.
        /// </summary>
        protected override void RemoveSheet(string assemblyName)
        {
            Database db = Application.DocumentManager.MdiActiveDocument.Database;

            using (Transaction myT = db.TransactionManager.StartTransaction())
            {
                DBDictionary layoutDictionary = (DBDictionary)myT.GetObject(db.LayoutDictionaryId, OpenMode.ForRead);
                foreach (DBDictionaryEntry myEntry in layoutDictionary)
                {
                    // The layout is found by the dictionary key, which is the layout name.
                    ObjectId layoutId = LayoutManager.Current.GetLayoutId(myEntry.Key);
                    Autodesk.AutoCAD.DatabaseServices.Layout layout = (Autodesk.AutoCAD.DatabaseServices.Layout)myT.GetObject(layoutId, OpenMode.ForRead);

                    ObjectId ID = layout.ExtensionDictionary;

                    if (ID.IsNull || !ID.IsValid) continue;

                    DBDictionary dict = (DBDictionary)myT.GetObject(ID, OpenMode.ForRead, true);

                    if (!dict.Contains("SheetName")) continue;

                    Xrecord xRec = (Xrecord)myT.GetObject(dict.GetAt("SheetName"), OpenMode.ForRead, true);

                    TypedValue[] TypedValueArray = xRec.Data.AsArray();

                    // The first typed value holds the title text written by AppendEntity or
                    // AddLayoutXRecord.
                    string name = (String)TypedValueArray[0].Value;
                    if (name != assemblyName) continue;

                    LayoutManager.Current.DeleteLayout(myEntry.Key);
                }

                //************************************************************************************************************

                // get the model space block
                BlockTable acBlkTbl = (BlockTable)myT.GetObject(db.BlockTableId, OpenMode.ForRead);
                BlockTableRecord acBlkTblRec = (BlockTableRecord)myT.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                foreach (ObjectId myObjId in acBlkTblRec)
                {
                    // Only Line and MText objects are inspected; other entity types are never
                    // erased.
                    if (myObjId.ObjectClass != RXObject.GetClass(typeof(Line)) && myObjId.ObjectClass != RXObject.GetClass(typeof(MText))) continue;

                    Autodesk.AutoCAD.DatabaseServices.Entity ent = (Autodesk.AutoCAD.DatabaseServices.Entity)myT.GetObject(myObjId, OpenMode.ForRead);

                    ObjectId ID = ent.ExtensionDictionary;

                    if (ID.IsNull || !ID.IsValid) continue;

                    DBDictionary dict = (DBDictionary)myT.GetObject(ID, OpenMode.ForRead, true);

                    if (!dict.Contains("SheetName")) continue;

                    Xrecord xRec = (Xrecord)myT.GetObject(dict.GetAt("SheetName"), OpenMode.ForRead, true);

                    TypedValue[] TypedValueArray = xRec.Data.AsArray();

                    string name = (String)TypedValueArray[0].Value;
                    if (name != assemblyName) continue;

                    // The entity was opened for read, so it has to be upgraded to write before
                    // Erase.
                    ent.UpgradeOpen();
                    ent.Erase();
                }

                // Both the layout deletions and the erasures become final only with this commit.
                myT.Commit();
            }
        }

        /// <summary>
        /// Scans model space for Line and MText entities with any SheetName tag, whatever its
        /// value, and takes the smallest lowest Y of their extents. If entities end at -50 and
        /// -120, tableStart becomes -120; with no tagged entity it is left unchanged.
        /// </summary>
        protected override void GetTableStart(ref double tableStart)
        {
            double minY = double.MaxValue;

            Database db = Application.DocumentManager.MdiActiveDocument.Database;

            using (Transaction myT = db.TransactionManager.StartTransaction())
            {
                // get the model space block
                BlockTable acBlkTbl = (BlockTable)myT.GetObject(db.BlockTableId, OpenMode.ForRead);
                BlockTableRecord acBlkTblRec = (BlockTableRecord)myT.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                foreach (ObjectId myObjId in acBlkTblRec)
                {
                    if (myObjId.ObjectClass != RXObject.GetClass(typeof(Line)) && myObjId.ObjectClass != RXObject.GetClass(typeof(MText))) continue;

                    Autodesk.AutoCAD.DatabaseServices.Entity ent = (Autodesk.AutoCAD.DatabaseServices.Entity)myT.GetObject(myObjId, OpenMode.ForRead);

                    ObjectId ID = ent.ExtensionDictionary;

                    if (ID.IsNull || !ID.IsValid) continue;

                    DBDictionary dict = (DBDictionary)myT.GetObject(ID, OpenMode.ForRead, true);

                    if (!dict.Contains("SheetName")) continue;

                    // Uses the bottom of each entity's extents, so the result is the lowest point
                    // of anything drawn so far.
                    if (minY >= ent.GeometricExtents.MinPoint.Y) minY = ent.GeometricExtents.MinPoint.Y;
                }
            }

            // double.MaxValue is left only when no tagged entity was found; the caller's value
            // then stays unchanged.
            if (minY == double.MaxValue) return;
            tableStart = minY;
        }
    }
}
