/*
 * Describes a pay item block as read from XML and brings it into the active drawing.
 * CopyBlockToLocal clones the named block definition from a library DWG into the active database.
 * TryFillMissingBlockAttributes fills blank pay item attributes from the pay item database.
 * PlaceBlock inserts a reference in model space, but only once the definition is already in the
 * active block table, so a library block must be copied first. SetXData and
 * TryAddRegAppTableRecord register application names and build the XData buffer that PlaceBlock
 * attaches; a failure there makes PlaceBlock return false without committing.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using BelneVel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace Common
{
    [Serializable]
    public class Block
    {
        /// <summary>
        /// Pay item from the Common namespace; PlaceBlock, SetXData and
        /// TryFillMissingBlockAttributes all throw InvalidOperationException when it or its
        /// attributes are null.
        /// </summary>
        public PayItem payitem { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Layer { get; set; }
        public string UnitOfMeasure { get; set; }
        /// <summary>
        /// XmlIgnore members are neither written nor read by XmlSerializer, so they must be set at
        /// run time after deserialization; CategoryPath, LibraryFilePath, AlignmentForXData,
        /// GroupNameForXData and Placement still go into XData at placement.
        /// </summary>
        [XmlIgnore] public string CategoryPath { get; set; }
        public string LibraryFileName { get; set; }
        /// <summary>
        /// Full path to the library DWG, which CopyBlockToLocal needs to exist on disk; in this
        /// class the serialized LibraryFileName is used only as an XData value.
        /// </summary>
        [XmlIgnore] public string LibraryFilePath { get; set; }
        /// <summary>
        /// Applied to the reference's ScaleFactors in PlaceBlock; TryFillMissingBlockAttributes may
        /// set it uniformly from BlockScale.
        /// </summary>
        public Scale3d Scale { get; set; }
        [XmlIgnore] public bool IsStandardBlock { get; set; }
        [XmlIgnore] public string AlignmentForXData { get; set; }
        [XmlIgnore] public string GroupNameForXData { get; set; }
        [XmlIgnore] public string Placement { get; set; }
        public string Offset { get; set; }
        public string Position { get; set; }
        public string Spacing { get; set; }
        /// <summary>
        /// Passed to BlockUtility.SetBlockAttributeText when the reference is placed, and also
        /// stored as the Field= XData line.
        /// </summary>
        public string Field { get; set; }
        /// <summary>
        /// Read-only display text, e.g. Description "Sign" and Id "A1" give "Sign (A1)"; a null
        /// part becomes empty text in the concatenation.
        /// </summary>
        public string BlockDisplayMember { get => Description + " (" + Id + ")"; }

        public Block() { }

        
        /// <summary>
        /// Copies block definition from library database into local database
        /// </summary>
        public bool CopyBlockToLocal()
        {
            // A blank name cannot be looked up in the library block table, so false is returned
            // without logging.
            if (string.IsNullOrWhiteSpace(this.Name))
            {
                return false;
            }

            // Checking the path before opening a side database means a missing library is logged
            // here instead of surfacing as a ReadDwgFile exception.
            if (string.IsNullOrWhiteSpace(this.LibraryFilePath) || !File.Exists(this.LibraryFilePath))
            {
                LoggerUtility.Log("CopyBlockToLocal: Block library not found. Path: " + this.LibraryFilePath);
                return false;
            }

            bool result = false;
            try
            {
                // Side database created without a default drawing and without a document, used
                // only to read the library; the using disposes it after cloning.
                using (Database db = new Database(false, true))
                {
                    // Opens the library with read sharing so other processes may keep it open;
                    // code page conversion is allowed and the password is empty.
                    db.ReadDwgFile(this.LibraryFilePath, FileShare.Read, true, string.Empty);
                    // The active document is locked because WblockCloneObjects writes into the
                    // active database; the transaction itself belongs to the library database.
                    using (Active.Document.LockDocument())
                    using (Transaction tx = db.TransactionManager.StartTransaction())
                    {
                        // get the block definition from the block library
                        BlockTable libBlockTable = (BlockTable)tx.GetObject(db.BlockTableId, OpenMode.ForRead);
                        if (!libBlockTable.Has(this.Name))
                        {
                            LoggerUtility.Log("CopyBlockToLocal: Block not found in library. Block: " + this.Name + ", Library: " + this.LibraryFilePath);
                            return false;
                        }
                        // Indexing the block table by name yields the ObjectId whose existence Has
                        // just confirmed.
                        BlockTableRecord btr = (BlockTableRecord)tx.GetObject(libBlockTable[this.Name], OpenMode.ForRead);
                        // Anonymous and layout block records are not copied; the method reports
                        // false for them.
                        if (btr.IsAnonymous || btr.IsLayout)
                        {
                            return false;
                        }
                        ObjectIdCollection ids = new ObjectIdCollection();
                        ids.Add(btr.Id);
                        IdMapping idMap = new IdMapping();
                        // Clones the definition into the active block table;
                        // DuplicateRecordCloning.Replace overwrites an existing definition of the
                        // same name in the active drawing, and false means id translation is not
                        // deferred.
                        db.WblockCloneObjects(ids, Active.Database.BlockTableId, idMap, DuplicateRecordCloning.Replace, false);

                        tx.Commit();
                        // result only becomes true after the clone and the commit have both run
                        // without throwing.
                        result = true;
                    }
                }
                return result;
            }
            catch (Autodesk.AutoCAD.Runtime.Exception aex)
            {
                // AutoCAD runtime errors, for example from an unreadable DWG, are logged apart
                // from other exceptions; both paths end in false.
                LoggerUtility.Log("AutoCAD exception - CopyBlockToLocal: " + aex.Message);
                LoggerUtility.LogEx(aex);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - CopyBlockToLocal: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return false;
        }


        /// <summary>
        /// Attempts to fill the block's missing block attributes using payitem database.
        /// </summary>
        public void TryFillMissingBlockAttributes()
        {
            // The attributes object is the target of every write below, so its absence is thrown
            // rather than logged.
            if(this.payitem?.attributes == null)
            {
                throw new InvalidOperationException("Cannot fill missing block attributes because pay item attributes are missing.");
            }

            // Id and Description together are the lookup key for the pay item database.
            if (string.IsNullOrWhiteSpace(Id) || string.IsNullOrWhiteSpace(Description))
            {
                LoggerUtility.Log("Unable to fill missing block props. Block does not have a payitem Id or Description. Name: " + Name);
                return;
            }

            // GetPayItem, called on PayItemDBUtility.pid with Id and Description, yields the
            // record whose attributes supply the defaults.
            var pidFromDB = PayItemDBUtility.pid.GetPayItem(Id, Description);
            if (pidFromDB == null)
            {
                LoggerUtility.Log("Unable to fill missing block props. Logger failed to GetPayItem for block with Id:" + Id + " and Description: " + Description);
                return;
            }

            // Each field is replaced only when it is blank or whitespace, so values already on the
            // block win; a null database value becomes an empty string rather than null.
            if (string.IsNullOrWhiteSpace(this.payitem.attributes.Layer))
            {
                this.payitem.attributes.Layer = pidFromDB.attributes.Layer ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.Block))
            {
                this.payitem.attributes.Block = pidFromDB.attributes.Block ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.BlockScale))
            {
                this.payitem.attributes.BlockScale = pidFromDB.attributes.BlockScale ?? string.Empty;
                // Scale is recomputed only when BlockScale was blank; using the current culture,
                // "2.5" gives Scale3d(2.5) on all three axes, while an empty or non-numeric value
                // gives 1. When BlockScale was already set, Scale keeps its prior value.
                double distance = double.TryParse(pidFromDB.attributes.BlockScale, out double i) ? i : 1;
                Scale = new Scale3d(distance);
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.BlockLibrary))
            {
                this.payitem.attributes.BlockLibrary = pidFromDB.attributes.BlockLibrary ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.ComputeMethod))
            {
                this.payitem.attributes.ComputeMethod = pidFromDB.attributes.ComputeMethod ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.ComputeMethodType))
            {
                this.payitem.attributes.ComputeMethodType = pidFromDB.attributes.ComputeMethodType ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(this.payitem.attributes.Design))
            {
                this.payitem.attributes.Design = pidFromDB.attributes.Design ?? string.Empty;
            }
        }



        /// <summary>
        /// Places block in a local AutoCAD database.
        /// </summary>
        /// <param name="point"></param>
        /// <param name="rotation"></param>
        /// <param name="objid"></param>
        public bool PlaceBlock(Point3d point, double rotation, ref ObjectId objid)
        {
            if (this.payitem?.attributes == null)
            {
                throw new InvalidOperationException("Cannot place block because pay item attributes are missing.");
            }

            // A blank name returns false before the document is locked.
            if (string.IsNullOrWhiteSpace(this.Name))
            {
                return false;
            }

            try
            {
                // Locks the active document and opens one transaction on its database; nothing
                // below is kept unless this transaction commits.
                using (Active.Document.LockDocument())
                using (Transaction tx = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockTable blockTable = (BlockTable)tx.GetObject(Active.Database.BlockTableId, OpenMode.ForWrite);

                    // Model space is always the target, whichever space is current.
                    using (BlockTableRecord currspaceblk = (BlockTableRecord)tx.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite))
                    {
                        // The definition must already be in the active drawing, e.g. via
                        // CopyBlockToLocal; otherwise false is returned before any entity is
                        // created.
                        if (blockTable.Has(Name))
                        {
                            currspaceblk.UpgradeOpen();
                        }
                        else
                        {
                            return false;
                        }

                        using (BlockTableRecord blockTableRecord = (BlockTableRecord)tx.GetObject(blockTable[Name], OpenMode.ForRead))
                        {
                            // objid receives the new entity's id on append, before rotation,
                            // scale, layer, attribute text and XData are applied.
                            BlockReference br = new BlockReference(point, blockTableRecord.ObjectId);
                            objid = currspaceblk.AppendEntity(br);
                            tx.AddNewlyCreatedDBObject(br, true);

                            // set block references rotation and scale
                            br.Rotation = rotation;
                            // Rotation is taken in radians, as BlockReference.Rotation expects;
                            // Scale comes from the serialized value or from
                            // TryFillMissingBlockAttributes.
                            br.ScaleFactors = Scale;

                            // sets block layer to db layer if applicable
                            if (!string.IsNullOrWhiteSpace(Layer))
                            {
                                // The layer is applied only when it already exists in the drawing;
                                // an unknown name is skipped and the reference keeps its current
                                // layer.
                                LayerTable layerTable = (LayerTable)tx.GetObject(Active.Database.LayerTableId, OpenMode.ForRead);
                                if (layerTable.Has(Layer))
                                {
                                    br.Layer = Layer;
                                }
                            }

                            // Set the block attribute(s) field value(s)
                            BlockUtility.SetBlockAttributeText(tx, blockTableRecord, br, Field);

                            // set xdata for pid block
                            ResultBuffer rb = new ResultBuffer();
                            // SetXData fills the buffer and registers the application names it
                            // uses; returning here without a commit means disposing the
                            // transaction discards the new reference.
                            if (!SetXData(rb))
                            {
                                LoggerUtility.Log("PlaceBlock: Failed to set required XData. Block: " + Name);
                                return false;
                            }
                            // Assigning XData attaches every group collected in the buffer to the
                            // reference.
                            br.XData = rb;

                            tx.Commit();
                        }
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from SetBlockAttributeText, is logged and reported
                // as false, and the uncommitted transaction is discarded on dispose.
                LoggerUtility.Log("Exception - PlaceBlock: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return false;
        }

        /// <summary>
        /// Fills rb with a required PeltelinEMX group and up to two optional groups, and returns
        /// false if the required group cannot be written or building throws.
        /// </summary>
        private bool SetXData(ResultBuffer rb)
        {
            ArgumentNullException.ThrowIfNull(rb, nameof(rb));

            if (this.payitem?.attributes == null)
            {
                throw new InvalidOperationException("Cannot set XData because the block does not have pay item attributes.");
            }

            try
            {
                // xdDictionary is an ordered list of "key=value" strings whose order is kept in
                // the XData; a null property yields just the key and "=", such as "Layer=".
                var xdDictionary = new List<string>();
                xdDictionary.Add("PayItem=" + this.Id);
                xdDictionary.Add("Block=" + this.Name);
                xdDictionary.Add("Description=" + this.Description);
                xdDictionary.Add("Layer=" + this.Layer);
                xdDictionary.Add("UnitOfMeasure=" + this.UnitOfMeasure);
                xdDictionary.Add("BlockLibrary=" + this.LibraryFileName);
                xdDictionary.Add("BlockLibraryPath=" + this.LibraryFilePath);
                xdDictionary.Add("Position=" + this.Position);
                xdDictionary.Add("Offset=" + this.Offset);
                xdDictionary.Add("Spacing=" + this.Spacing);
                xdDictionary.Add("Field=" + this.Field);
                xdDictionary.Add("Placement=" + this.Placement);
                xdDictionary.Add("AlignmentName=" + this.AlignmentForXData);
                xdDictionary.Add("GroupNumber=" + this.GroupNameForXData);
                xdDictionary.Add("CategoryPath=" + this.CategoryPath);
                xdDictionary.Add("ComputeMethod=" + this.payitem.attributes.ComputeMethod);
                xdDictionary.Add("ComputeMethodType=" + this.payitem.attributes.ComputeMethodType);
                xdDictionary.Add("QuantityFactor=" + this.payitem.attributes.QuantityFactor);
                xdDictionary.Add("BlockScale=" + this.payitem.attributes.BlockScale);

                string blockType = "custom";
                if (this.IsStandardBlock) blockType = "standard";
                xdDictionary.Add("BlockType=" + blockType);

                // Each adhoc entry becomes one string of Name, Type, Locked and Value joined by
                // commas after "adhoc="; a comma inside any field is written as is.
                if (this.payitem.attributes.adhoc != null)
                {
                    for (int atr = 0; atr < this.payitem.attributes.adhoc.Length; atr++)
                    {
                        xdDictionary.Add("adhoc=" + this.payitem.attributes.adhoc[atr].Name +
                            "," + this.payitem.attributes.adhoc[atr].Type +
                            "," + this.payitem.attributes.adhoc[atr].Locked +
                            "," + this.payitem.attributes.adhoc[atr].Value);
                    }
                }

                // PeltelinEMX
                if (!TryAddRegAppTableRecord(BlockUtility.PeltelinEMX))
                {
                    // The PeltelinEMX group is required: XData for an application name cannot be
                    // attached unless that name is registered, so a failed registration ends with
                    // false.
                    return false;
                }
                // Group layout: the application name, a 16-bit integer, then one ASCII string per
                // collected line.
                rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, BlockUtility.PeltelinEMX));
                rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 12));
                foreach (string line in xdDictionary)
                {
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, line));
                }

                // AECPayItemFormula
                if (TryAddRegAppTableRecord(BlockUtility.AECPayItemFormula))
                {
                    // The AECPayItemFormula and AECPayItemData groups are optional: each is added
                    // only if its name could be registered, and a failure leaves the other groups
                    // in place. Each carries a 16-bit integer and the attributes' Id.
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, BlockUtility.AECPayItemFormula));
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, (short)1));
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, this.payitem.attributes.Id));
                }

                // AECPayItemData
                if (TryAddRegAppTableRecord(BlockUtility.AECPayItemData))
                {
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, BlockUtility.AECPayItemData));
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, (short)2));
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, this.payitem.attributes.Id));
                }

                return true;
            }
            catch (Exception ex)
            {
                // Exceptions while building, e.g. from a null adhoc entry, are logged and give
                // false, possibly after some groups were already added to rb.
                LoggerUtility.Log("Exception - SetXData: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return false;
        }

        /// <summary>
        /// Ensures a RegAppTable entry with the given name exists in the active database; true
        /// means it was already there or was added.
        /// </summary>
        private bool TryAddRegAppTableRecord(string regAppName)
        {
            if (string.IsNullOrWhiteSpace(regAppName))
            {
                return false;
            }

            try
            {
                // An open-close transaction runs apart from the transaction stack used by
                // PlaceBlock; no document lock is taken here, and when reached through PlaceBlock
                // the lock taken there is held.
                using (Transaction tx = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    RegAppTable regAppTable = (RegAppTable)tx.GetObject(Active.Database.RegAppTableId, OpenMode.ForWrite);
                    // An existing name is left as is and still counts as success, so repeated
                    // calls add nothing new.
                    if (!regAppTable.Has(regAppName))
                    {
                        var regAppTableRecord = new RegAppTableRecord { Name = regAppName };
                        regAppTable.Add(regAppTableRecord);
                        tx.AddNewlyCreatedDBObject(regAppTableRecord, true);
                    }
                    tx.Commit();
                }
                return true;
            }
            catch (Exception ex)
            {
                // Failures are logged together with the name and reported as false.
                LoggerUtility.Log("Exception - TryAddRegAppTableRecord: " + regAppName + " - " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return false;
        }
    }
}
