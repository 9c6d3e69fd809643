/*
 * Describes a block to insert for a pay item and does the AutoCAD work of inserting it.
 * BuildPIBlock fills a Block from a PayItem and resolves its library drawing. CopyBlockToLocal
 * clones the named definition from that drawing into the active one. PlaceBlock then inserts a
 * reference in model space and attaches extended data from SetXData, which first registers its
 * application names through AddRegAppTableRecord. PlaceBlock does nothing when the definition is
 * missing, so the copy has to come first.
 */
using System;
using System.Windows;
using System.IO;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;

namespace Common
{
    [Serializable]
    public class Block
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string LibraryFilePath { get; set; }
        public string Level { get; set; }
        public PayItem payitem { get; set; }
        public string UnitOfMeasure { get; set; }
        public string Offset { get; set; }
        public string Position { get; set; }
        public string Spacing { get; set; }
        public string Field { get; set; }
        public string Layer { get; set; }
        /// <summary>
        /// Static, so all Block instances share one value. Each use of the one-argument
        /// constructor, including through BuildPIBlock and CreateEmptyBlock, replaces the name that
        /// SetXData writes for every block.
        /// </summary>
        static string Alignmentname{get;set;}
        
        public Block()
        { }

        public Block(string alignmentname)
        {
            Alignmentname = alignmentname;
        }
        
        /// <summary>
        /// Uses Description, or Name when Description is blank, then appends the Id in parentheses
        /// unless it is blank; Description "Arrow" with Id "A1" gives "Arrow (A1)", while blank
        /// Description and Id with Name "ARW" give "ARW".
        /// </summary>
        public string BlockDisplayMember
        {
            get
            {
                string display = string.Empty;

                if (!string.IsNullOrWhiteSpace(Description)) { display = Description; }
                else
                    display = Name;

                if (!string.IsNullOrWhiteSpace(Id))
                {
                    display += " (" + Id + ")";
                }
                return display;
            }
        }

        /// <summary>
        /// Copied onto the reference's ScaleFactors by PlaceBlock; neither BuildPIBlock nor
        /// CreateEmptyBlock assigns it.
        /// </summary>
        public Scale3d Scale { get; set; }

        /// <summary>
        /// Reads the library drawing at LibraryFilePath into a separate database. If that database
        /// holds a non-anonymous, non-layout definition named Name, the definition is cloned into
        /// the active drawing's block table. Returns true only after that clone, and false when the
        /// library lacks the name; an unreadable file or a failed clone throws.
        /// </summary>
        public bool CopyBlockToLocal()
        {
            bool success = false;
            // A database with no default drawing content and no document, used only to receive the
            // library file.
            Database anotherDb = new Database(false, true);
            anotherDb.ReadDwgFile(this.LibraryFilePath, FileShare.Read, true, "");

            // The active document is locked because the clone writes into its database.
            using (Active.Document.LockDocument())
            {
                ObjectIdCollection donorIds = new ObjectIdCollection();
                using (Transaction anotherDbTr = anotherDb.TransactionManager.StartTransaction())
                {
                    BlockTable anotherDbBt = (BlockTable)anotherDbTr.GetObject(
                      anotherDb.BlockTableId,
                      OpenMode.ForRead,
                      false
                    );

                    // Checked first because the block table indexer throws when the name is
                    // absent.
                    if (anotherDbBt.Has(Name))
                    {
                        using (BlockTableRecord anotherDbBtr = (BlockTableRecord)anotherDbTr.GetObject(
                          anotherDbBt[Name],
                          OpenMode.ForRead
                        ))
                        {
                            try
                            {
                                if (!anotherDbBtr.IsAnonymous && !anotherDbBtr.IsLayout)
                                {
                                    if (string.Compare(anotherDbBtr.Name, this.Name, true) == 0)
                                    {
                                        IdMapping iMapping = new IdMapping();
                                        donorIds.Add(anotherDbBtr.Id);
                                        // DuplicateRecordCloning.Replace overwrites any definition
                                        // of the same name already in the active drawing.
                                        anotherDb.WblockCloneObjects(
                                          donorIds,
                                          Active.Database.BlockTableId,
                                          iMapping,
                                          DuplicateRecordCloning.Replace,
                                          false
                                        );

                                        success = true;
                                    }//end if matches name
                                }//end if not anonymous
                            }
                            catch (System.Exception ex)
                            {
                                PavementMarkingToolsCore.LoggerUtility.LogEx(ex);
                                throw;
                            }
                            finally
                            {
                                // Commits the read-only transaction on the side database whether
                                // or not the clone succeeded, including after the rethrow above.
                                anotherDbTr.Commit();


                            }

                        }//end using
                    }//end if has anotherdbbt
                }//end using
            }//end using

            return success;
        }

        /// <summary>
        /// Appends three extended data groups to rb. The PELTELINEntityManager group holds an
        /// integer 12 and then one "key=value" string per line of the list below. Each of the two
        /// Aecc application groups holds an integer and the pay item Id. Any exception is logged
        /// and swallowed, leaving rb with only what was added before it.
        /// </summary>
        public void SetXData(ref ResultBuffer rb)
        {

            try
            {
                //creates the viewing xdata
                List<string> all = new List<string>();
                // Reads through payitem.attributes, so a block from CreateEmptyBlock, which has no
                // payitem, fails here before anything is appended.
                all.Add("PayItem=" + this.payitem.attributes.Id);
                all.Add("Description=" + this.payitem.attributes.Description);
                all.Add("Layer=" + this.payitem.attributes.Layer);
                all.Add("Block=" + this.payitem.attributes.Block);
                all.Add("ComputeMethod=" + this.payitem.attributes.ComputeMethod);
                all.Add("ComputeMethodType=" + this.payitem.attributes.ComputeMethodType);
                all.Add("QuantityFactor=" + this.payitem.attributes.QuantityFactor);
                all.Add("BlockScale=" + this.payitem.attributes.BlockScale);
                all.Add("BlockLibrary=" + this.payitem.attributes.BlockLibrary);
                // Written with an empty value in every case.
                all.Add("CategoryPath=");
                all.Add("AlignmentName=" + Alignmentname);
                if (this.payitem.attributes.adhoc != null)
                {
                    for (int i = 0; i < this.payitem.attributes.adhoc.Length; i++)
                    {
                        // One line per entry as Name,Type,Locked,Value; Name "Color", Type
                        // "String", Locked "False" and Value "White" give
                        // "adhoc=Color,String,False,White".
                        all.Add("adhoc=" + this.payitem.attributes.adhoc[i].Name + ","
                        + this.payitem.attributes.adhoc[i].Type + ","
                        + this.payitem.attributes.adhoc[i].Locked + ","
                        + this.payitem.attributes.adhoc[i].Value);
                    }

                }

                // Taken from the Block itself, which BuildPIBlock fills by looking up the Id,
                // rather than from the attributes.
                all.Add("UnitOfMeasure=" + this.UnitOfMeasure);




                List<string> regAppNames = new List<string>();

                regAppNames.Add("PELTELINEntityManager");
                regAppNames.Add("AeccUiQTOEntityPayItemData");
                regAppNames.Add("AeccUiQTOPayItemFormulaParameters");
                // Xdata can only be assigned under names already in the drawing's registered
                // application table, so the names are registered before the buffer is filled.
                AddRegAppTableRecord(regAppNames);

                // Code 1001 opens an application's group, 1070 is a 16-bit integer and 1000 a
                // string.
                rb.Add(new TypedValue(1001, "PELTELINEntityManager"));
                rb.Add(new TypedValue(1070, 12));
                foreach (var s in all)
                    rb.Add(new TypedValue(1000, s));

                //--------------------------------------------
                rb.Add(new TypedValue(1001, "AeccUiQTOPayItemFormulaParameters"));
                rb.Add(new TypedValue(1070, 1));
                rb.Add(new TypedValue(1000, this.payitem.attributes.Id));
                //----------------------------------------
                rb.Add(new TypedValue(1001, "AeccUiQTOEntityPayItemData"));
                rb.Add(new TypedValue(1070, 2));
                rb.Add(new TypedValue(1000, this.payitem.attributes.Id));

            }
            catch (System.Exception ex)
            {
                PavementMarkingToolsCore.LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Opens the registered application table for write in an open-close transaction, adds a
        /// record for each name not yet present, and commits. Failures are logged and not rethrown,
        /// so SetXData carries on building the buffer.
        /// </summary>
        public void AddRegAppTableRecord(List<string> regAppNames)
        {

            try
            {
                using (Transaction tr = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    RegAppTable rat = (RegAppTable)tr.GetObject(Active.Database.RegAppTableId, OpenMode.ForWrite);

                    foreach (string regAppName in regAppNames)
                    {


                        if (rat.Has(regAppName)) continue;


                        RegAppTableRecord ratr = new RegAppTableRecord();
                        ratr.Name = regAppName;

                        rat.Add(ratr);
                        tr.AddNewlyCreatedDBObject(ratr, true);

                    }
                    tr.Commit();
                }


            }
            catch (System.Exception ex)
            {
                PavementMarkingToolsCore.LoggerUtility.LogEx(ex);
            }

        }

        /// <summary>
        /// Inserts a reference to the definition named Name into model space at point, then sets
        /// its rotation, scale, layer and xdata and commits. Does nothing when Name is empty or the
        /// active drawing has no such definition; objid is assigned only when the reference is
        /// appended.
        /// </summary>
        public void PlaceBlock(Point3d point, double rotation, ref ObjectId objid)
        {
            if (!string.IsNullOrEmpty(this.Name))
            {
                using (Active.Document.LockDocument())
                {
                    using (Transaction acTrans = Active.Database.TransactionManager.StartTransaction())
                    {
                        BlockTable acBlkTbl = (BlockTable)acTrans.GetObject(Active.Database.BlockTableId, OpenMode.ForWrite);

                        using (BlockTableRecord acBlkTblRec = (BlockTableRecord)acTrans.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForRead))
                        {
                            // Returning here disposes the transaction without Commit, which aborts
                            // it, so nothing is written.
                            if (acBlkTbl.Has(this.Name)) acBlkTblRec.UpgradeOpen();
                            else return;

                            using (BlockTableRecord acBlkTblRecToInsert = (BlockTableRecord)acTrans.GetObject(acBlkTbl[this.Name], OpenMode.ForRead))
                            {
                                BlockReference acBlkRef = new BlockReference(point, acBlkTblRecToInsert.ObjectId);

                                // The entity is appended before AddNewlyCreatedDBObject registers
                                // it with the transaction.
                                objid = acBlkTblRec.AppendEntity(acBlkRef);
                                acTrans.AddNewlyCreatedDBObject(acBlkRef, true);

                                // Rotation is in radians.
                                acBlkRef.Rotation = rotation;
                                acBlkRef.ScaleFactors = this.Scale;

                                // Level names a layer; if the drawing lacks that layer, the
                                // reference's layer is left unchanged.
                                if (!string.IsNullOrEmpty(this.Level))
                                {
                                    LayerTable blkTblLayer = (LayerTable)acTrans.GetObject(Active.Database.LayerTableId, OpenMode.ForRead);
                                    if (blkTblLayer.Has(this.Level)) acBlkRef.Layer = this.Level;
                                }

                                ResultBuffer rb = new Autodesk.AutoCAD.DatabaseServices.ResultBuffer();
                                SetXData(ref rb);
                                acBlkRef.XData = rb;
                                acTrans.Commit();

                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns an empty string when the pay item has no BlockLibrary. Otherwise it goes two
        /// folders up from the folder of the assembly that defines payItem's type and adds
        /// Data\Blocks\ and the library name. For an assembly in C:\App\bin\Lib this gives
        /// C:\App\bin, then C:\App, then C:\App\Data\Blocks\ plus the library name. A missing file
        /// shows a message box, but the path is still returned.
        /// </summary>
        public static string GetCellLibraryPath(PayItem payItem)
        {

            if (string.IsNullOrWhiteSpace(payItem.attributes.BlockLibrary))
            {
                return string.Empty;
            }
            else
            {
                string payitemdatabasedllname = payItem.GetType().Assembly.Location;
                string databasepath = System.IO.Path.GetDirectoryName(payitemdatabasedllname);
				string appPath = System.IO.Directory.GetParent(System.IO.Directory.GetParent(databasepath).FullName).FullName;
                var cellLibraryPath = System.IO.Path.Combine(appPath, "Data\\Blocks\\" + payItem.attributes.BlockLibrary);

                if (!System.IO.File.Exists(cellLibraryPath))
                    System.Windows.MessageBox.Show(string.Format("GetCellLibraryPath() directory does not exist: ${0}", cellLibraryPath));

                return cellLibraryPath;
            }





        }

        /// <summary>
        /// Copies the pay item's block name, description, Id and layer into a new Block, resolves
        /// its library path (which may show a message box) and looks up the unit of measure by Id.
        /// It also replaces the shared alignment name.
        /// </summary>
        public static Block BuildPIBlock(PayItem payItem, string alignmentname)
        {
            Block block = new Block(alignmentname)
            {
                payitem = payItem,
                Name = payItem.attributes.Block,
                LibraryFilePath = GetCellLibraryPath(payItem),
                Description = payItem.attributes.Description,
                Id = payItem.attributes.Id,
                Level = payItem.attributes.Layer,
                UnitOfMeasure = PavementMarkingToolsCore.PayItemDBUtility.GetUnitOfMeasureFromAECMerge(payItem.attributes.Id)
            };
            return block;
        }


        /// <summary>
        /// Gives a Block with blank strings and no pay item; PlaceBlock does nothing for it because
        /// Name is empty.
        /// </summary>
        public static Block CreateEmptyBlock(string alignmentname)
        {
            Block block = new Block(alignmentname)
            {
                Id = string.Empty,
                Name = string.Empty,
                Description = string.Empty,
                UnitOfMeasure = string.Empty
            };

            return block;
        }
    }
}
