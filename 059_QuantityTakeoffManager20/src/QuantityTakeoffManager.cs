/*
 * Builds a quantity takeoff from the active AutoCAD drawing. ComputeQuantityTakeoff asks
 * GetObjectIdsWithPayItemData for the visible model-space entities that carry pay item xdata,
 * including exploded block contents and, when asked, external references. For each entity it loads
 * xdata, geometry, alignment stations and pay item definitions, then runs
 * ApplyFormulaParameterOverrides before ComputePayItemQuantities so per-object values reach the
 * formula. Objects whose pay item list stays empty are dropped, and the rest are appended to the
 * caller's QuantityTakeoffData. Warnings collect in the static EventViewerMessageList, which each
 * takeoff clears first, and failures raise the static ErrorsFound flag. Exploded copies written
 * into external references are tracked in XRefExplodedCopyIds and erased when the takeoff ends.
 */
using PELTELIN.CADD.Common;
using PELTELIN.CADD.Reports.Core.Report_Data_Classes;
using QuantityTakeoffManager20.Form_Files;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Civil.DatabaseServices;

namespace QuantityTakeoffManager20
{
    /// <summary>
    /// All members are static, so the message list, the error flag and the exploded-copy list are
    /// shared by every caller and persist from one takeoff to the next.
    /// </summary>
    public class QuantityTakeoffManager
    {
        /// <summary>
        /// Set to true by a failed pay item XML load and by ReportCollectionError; nothing in this
        /// class sets it back to false.
        /// </summary>
        public static bool ErrorsFound = false;

        /// <summary>
        /// Generate a Quantity Takeoff report.
        /// </summary>
        /// <param name="selectedAlignmentName">Optional alignment name. If set to an alignmentName, only QTO objects with that alignmentName will output. If set to "All", all QTO objects will output.</param>
        /// <param name="includeXRefs">If true, include External Reference files in the QTO. Else, Exclude. </param>
        /// <param name="quantityTakeoffData">Receives the computed quantity takeoff objects.</param>
        /// <param name="aecMergeFilePath">If Empty, use the AEC_Merge.xml file in the current AutoCAD output folder. If not empty use the AEC_Merge.xml at the specified location.</param>
        public static void ComputeQuantityTakeoff(string selectedAlignmentName, bool includeXRefs, QuantityTakeoffData quantityTakeoffData, string aecMergeFilePath)
        {
            // Cleared first so the warnings read after this call belong to this takeoff only;
            // GetObjectIdsWithPayItemData and ComputePayItemQuantities both add to it.
            EventViewerMessageList.Clear();

            try
            {
                Autodesk.AutoCAD.ApplicationServices.DocumentCollection acDocMgr = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager;
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = acDocMgr.MdiActiveDocument;
                Autodesk.AutoCAD.DatabaseServices.Database acCurDb = acDoc.Database;

                // Locking the active document lets the objects below be opened for write and lets
                // exploded copies be appended to model space.
                using (acDoc.LockDocument())
                {
                    // This outer transaction is never committed: the transaction
                    // GetObjectIdsWithPayItemData starts on the same database nests inside it, so
                    // everything committed there is undone when this one is aborted.
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acCurDb.TransactionManager.StartTransaction())
                    {
                        // The returned ids may belong to the drawing or to external reference
                        // databases, and they include ids of exploded copies created during
                        // collection.
                        Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection objectIdCollection = GetObjectIdsWithPayItemData(includeXRefs);

                        foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId objectId in objectIdCollection)
                        {
                            QuantityTakeoffObjectData quantityTakeoffObjectData = new QuantityTakeoffObjectData();

                            // Opened with erased objects refused and locked layers forced open,
                            // matching how the collection step opened the same entities.
                            Autodesk.AutoCAD.DatabaseServices.DBObject payItemObject = acTrans.GetObject(objectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite, false, true);

                            quantityTakeoffObjectData.ObjectId = objectId;
                            quantityTakeoffObjectData.ObjectType = payItemObject.GetType();
                            quantityTakeoffObjectData.ObjectTypeName = payItemObject.GetType().Name;
                            // The handle is stored as text; the summary later copies it into both
                            // ObjectId and ObjectHandle.
                            quantityTakeoffObjectData.ObjectHandle = payItemObject.Handle.ToString();

                            // Both entity manager xdata formats are read, each into
                            // EntityManagerXData and then parsed into EntityManagerData, before
                            // the application name is tested.
                            QuantityTakeoffObjectDataLoader.LoadEntityManagerXData(payItemObject, quantityTakeoffObjectData.EntityManagerXData);
                            EntityManagerDataLoader.LoadEntityManagerXData(quantityTakeoffObjectData);
                            QuantityTakeoffObjectDataLoader.LoadEntityManager20XData(payItemObject, quantityTakeoffObjectData.EntityManagerXData);
                            EntityManagerDataLoader.LoadEntityManager20XData(quantityTakeoffObjectData);

                            // An object tagged by neither of the two accepted entity manager
                            // applications is skipped before its geometry or pay item data is
                            // loaded, so it never reaches the report.
                            if (quantityTakeoffObjectData.EntityManagerData.ApplicationName != "PELTELINEntityManager" && quantityTakeoffObjectData.EntityManagerData.ApplicationName != "EntityManager20")
                            {
                                continue;
                            }

                            // Geometry is loaded before the alignment filter, so it is read even
                            // for objects that the filter then drops.
                            QuantityTakeoffObjectDataLoader.LoadGeometryData(payItemObject, quantityTakeoffObjectData);

                            string alignmentName = quantityTakeoffObjectData.EntityManagerData.AlignmentName;

                            // The value "All" is compared case-sensitively. With it every object
                            // passes, and an object with a blank alignment name is labelled "Not
                            // Found" and gets no station or offset loaded.
                            if (selectedAlignmentName == "All")
                            {
                                if (string.IsNullOrWhiteSpace(alignmentName))
                                {
                                    quantityTakeoffObjectData.EntityManagerData.AlignmentName = "Not Found";
                                }
                                else
                                {
                                    // The alignment is looked up by the object's own stored name;
                                    // LoadMinMaxStationAndOffset fills the stations and offsets
                                    // that the summary later uses for Side, Offset and sorting.
                                    Alignment alignment = Utilities.GetAlignmentByName(alignmentName);
                                    QuantityTakeoffObjectDataLoader.LoadMinMaxStationAndOffset(alignment, quantityTakeoffObjectData);
                                }
                            }
                            else
                            {
                                // With a specific alignment, only objects whose stored name equals
                                // it exactly are kept; any other object, including one with a
                                // blank name, is skipped.
                                if (alignmentName == selectedAlignmentName)
                                {
                                    Alignment alignment = Utilities.GetAlignmentByName(selectedAlignmentName);
                                    QuantityTakeoffObjectDataLoader.LoadMinMaxStationAndOffset(alignment, quantityTakeoffObjectData);
                                }
                                else
                                {
                                    continue;
                                }
                            }

                            // Formula parameters and pay item xdata are read only after both
                            // filters, so skipped objects cost no further reads.
                            QuantityTakeoffObjectDataLoader.LoadPayItemFormulaParametersXData(payItemObject, quantityTakeoffObjectData.FormulaParameterXData);
                            QuantityTakeoffObjectDataLoader.LoadEntityPayItemXData(payItemObject, quantityTakeoffObjectData.PayItemXData);

                            // LoadPayItemData returns true when loading failed, not when it
                            // succeeded; aecMergeFilePath is passed through unchanged.
                            var loadFailed = PayItemXmlDataLoader.LoadPayItemData(quantityTakeoffObjectData, aecMergeFilePath);

                            // A failed load stops the whole loop, not just this object: objects
                            // already added stay in quantityTakeoffData, the remaining ids are
                            // never read, and the outer transaction is still aborted.
                            if (loadFailed)
                            {
                                PELTELIN.CADD.Common.Utilities.WriteToLogFile(LogFilePath, "Unable to Load Pay Item XML File, Aborting Quantity Calculation", null);
                                ErrorsFound = true;
                                break;
                            }

                            // Overrides must run before quantities are computed because
                            // ComputePayItemQuantities reads the override fields. An exception
                            // from either goes to the general catch below and ends the takeoff
                            // without adding this object.
                            if (quantityTakeoffObjectData.PayItemDataList.Count > 0)
                            {
                                ApplyFormulaParameterOverrides(quantityTakeoffObjectData);
                                ComputePayItemQuantities(quantityTakeoffObjectData);
                                quantityTakeoffData.QuantityTakeoffObjectsList.Add(quantityTakeoffObjectData);
                            }
                        }

                        // Aborting rolls back everything done through this database's
                        // transactions, including the exploded copies appended to the drawing's
                        // own model space during collection.
                        acTrans.Abort();
                    }
                }

                acDoc.TransactionManager.FlushGraphics();
            } // End of try block.
            catch (Autodesk.AutoCAD.Runtime.Exception ex)
            {
                // Only the message is shown; quantityTakeoffData keeps the objects that were added
                // before the failure.
                MessageBox.Show("Unexpected AutoCAD Exception!\n\nException Message: " + ex.Message, "ComputeQuantityTakeoff", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch (Exception ex)
            {
                // An exception rethrown by ComputePayItemQuantities lands here, and its message is
                // the multi-line text built by GetComputeMethodErrorMessage.
                MessageBox.Show("Unable to Compute Pay Item Quantities!\n" + "\n" + "Message: " + ex.Message, "ComputePayItemQuantities", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The exploded copies committed to an external reference's model space are erased when the takeoff
                // ends, so the reference is left as it was and the next takeoff does not count them again.
                using (Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument())
                {
                    // Each copy is erased through a transaction on its own database because the
                    // ids can come from different external reference databases; the commit makes
                    // the erase persist.
                    foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId copyId in XRefExplodedCopyIds)
                    {
                        using (Autodesk.AutoCAD.DatabaseServices.Transaction acXRefTrans = copyId.Database.TransactionManager.StartTransaction())
                        {
                            acXRefTrans.GetObject(copyId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase();
                            acXRefTrans.Commit();
                        }
                    }
                }
                // The list is cleared even after a failure, so a later takeoff never tries to
                // erase ids that belong to this one.
                XRefExplodedCopyIds.Clear();
            }
        } // End ComputeQuantityTakeoff method.

        /// <summary>
        /// Shared warning list that callers read after a takeoff; it holds entries for collection
        /// errors and for pay items that have no compute method.
        /// </summary>
        public static List<EventViewerData> EventViewerMessageList = new List<EventViewerData>();

        /// <summary>Exploded copies appended to an external reference's model space during a takeoff.</summary>
        private static readonly List<Autodesk.AutoCAD.DatabaseServices.ObjectId> XRefExplodedCopyIds = new List<Autodesk.AutoCAD.DatabaseServices.ObjectId>();

        /// <summary>
        /// Gets all ObjectIds in the current drawing that have pay item xdata. Explodes INSERT type objects to get any pay item objects that are part of blocks. 
        /// There appear to be ObjectIds that do not have geometry, and not pay items xdata, for some reason, so they are not evaluated.
        /// </summary>
        /// <param name="includeXrefs"></param>
        /// <returns></returns>
        public static Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection GetObjectIdsWithPayItemData(bool includeXrefs)
        {
            // Get all object ids with pay item data.
            Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection objectIdCollection = new Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection();
            List<Autodesk.AutoCAD.DatabaseServices.Entity> entityList = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();

            Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;

            // With no active document the method returns an empty collection.
            if (acDoc != null)
            {
                // When called from ComputeQuantityTakeoff, this transaction nests inside the
                // caller's open one, so its commit at the end is still rolled back by the caller's
                // abort.
                using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acDoc.Database.TransactionManager.StartTransaction())
                {
                    // Get the ACAD block table.
                    Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl = (Autodesk.AutoCAD.DatabaseServices.BlockTable)acTrans.GetObject(acDoc.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);
                    // Get the ACAD model space BTR.
                    Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRecProject = (Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)acTrans.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(acDoc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);

                    // Every block table record is visited, but only the drawing's model space and,
                    // when includeXrefs is true, external reference records are searched; for a
                    // reference, the model space of its own database is read.
                    foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId componentObjectId in acBlkTbl)
                    {
                        Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRecXref = (Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)acTrans.GetObject(componentObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);

                        if (acBlkTblRecXref.Id == acBlkTblRecProject.Id || (acBlkTblRecXref.IsFromExternalReference && includeXrefs))
                        {
                            Autodesk.AutoCAD.DatabaseServices.Database acDbXRef;

                            // The entities of an external reference live in that reference's
                            // database, while the drawing's own model space is read from
                            // acDoc.Database.
                            if (acBlkTblRecXref.IsFromExternalReference)
                            {
                                acDbXRef = acBlkTblRecXref.GetXrefDatabase(true);
                            }
                            else
                            {
                                acDbXRef = acDoc.Database;
                            }

                            // A record whose external database cannot be obtained is skipped
                            // without a warning.
                            if (acDbXRef != null)
                            {
                                // For the drawing itself this is another nested transaction on the
                                // same database; for an external reference it is a separate
                                // top-level transaction whose commit really writes to that
                                // database.
                                using (Autodesk.AutoCAD.DatabaseServices.Transaction acDbXRefTrans = acDbXRef.TransactionManager.StartTransaction())
                                {
                                    Autodesk.AutoCAD.DatabaseServices.BlockTableRecord acBlkTblRec = (Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)acDbXRefTrans.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(acDbXRef), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite);
                                    // Cast is lazy, so the model space is enumerated afresh by
                                    // each of the two queries below.
                                    IEnumerable<Autodesk.AutoCAD.DatabaseServices.ObjectId> idsOfEntitiesInBlock = acBlkTblRec.Cast<Autodesk.AutoCAD.DatabaseServices.ObjectId>();

                                    try
                                    {
                                        // This query is lazy. Each object is opened again when the
                                        // foreach enumerates it, so an exception partway through
                                        // leaves the list partially filled; it is reported as a
                                        // warning.
                                        IEnumerable<Autodesk.AutoCAD.DatabaseServices.ObjectId> quantityTakeoffObjectIds = idsOfEntitiesInBlock.Where(id => id.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead).GetXDataForApplication("AeccUiQTOEntityPayItemData") != null);

                                        // Only visible entities are kept; a hidden entity that
                                        // carries pay item xdata is dropped.
                                        foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId id in quantityTakeoffObjectIds)
                                        {
                                            Autodesk.AutoCAD.DatabaseServices.Entity entity = (Autodesk.AutoCAD.DatabaseServices.Entity)acDbXRefTrans.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite, false, true);

                                            if (entity.Visible)
                                            {
                                                entityList.Add(entity);
                                                objectIdCollection.Add(id);
                                            }
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        // Collection goes on with the insert pass and the
                                        // remaining records; the warning records that the
                                        // model-space list may be incomplete.
                                        string message = ex.Message;
                                        ReportCollectionError("Unable to read all pay item objects in model space: ", message);
                                    }
                                    catch (Exception ex)
                                    {
                                        string message = ex.Message;
                                        ReportCollectionError("Unable to read all pay item objects in model space: ", message);
                                    }

                                    // Explode Inserts to get quantities from objects that are part of blocks.
                                    try
                                    {
                                        // Explode returns copies of the block contents. Copies
                                        // that carry pay item xdata are appended to model space
                                        // and committed; the drawing's go with the caller's
                                        // aborted transaction, an external reference's are erased
                                        // when the takeoff ends.
                                        var inserts = idsOfEntitiesInBlock.Where(id => id.ObjectClass.DxfName.StartsWith("INSERT"));

                                        // Every object whose DXF class name begins with INSERT,
                                        // such as a block reference, is exploded; the insert
                                        // itself stays in place and only its copies are
                                        // considered.
                                        foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId id in inserts)
                                        {
                                            Autodesk.AutoCAD.DatabaseServices.DBObjectCollection dbObjectCollection = new Autodesk.AutoCAD.DatabaseServices.DBObjectCollection();

                                            Autodesk.AutoCAD.DatabaseServices.Entity insert = (Autodesk.AutoCAD.DatabaseServices.Entity)acDbXRefTrans.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite, false, true);
                                            // Explode fills the collection with new entities that
                                            // are not yet in any database; only those that pass
                                            // the test below are added to one.
                                            insert.Explode(dbObjectCollection);

                                            foreach (Autodesk.AutoCAD.DatabaseServices.Entity insertedEntity in dbObjectCollection)
                                            {
                                                // A copy must carry pay item xdata and be visible to
                                                // be kept, the same rule that applies to top-level
                                                // entities.
                                                if (insertedEntity.GetXDataForApplication("AeccUiQTOEntityPayItemData") != null && insertedEntity.Visible)
                                                {
                                                    // Appending gives the copy the ObjectId that the
                                                    // caller later opens, and AddNewlyCreatedDBObject
                                                    // places it under this transaction so that a commit
                                                    // or abort covers it.
                                                    acBlkTblRec.AppendEntity(insertedEntity);
                                                    acDbXRefTrans.AddNewlyCreatedDBObject(insertedEntity, true);
                                                    entityList.Add(insertedEntity);
                                                    objectIdCollection.Add(insertedEntity.ObjectId);
                                                    // Only copies written into an external reference
                                                    // database are tracked for erasure; the drawing's
                                                    // own copies are removed by the caller's abort.
                                                    if (acDbXRef != acDoc.Database)
                                                    {
                                                        XRefExplodedCopyIds.Add(insertedEntity.ObjectId);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        // An explode failure abandons the remaining inserts in
                                        // this model space, but the copies already appended are
                                        // still committed below.
                                        string message = ex.Message;
                                        ReportCollectionError("Unable to read all pay item objects in blocks: ", message);
                                    }
                                    catch (Exception ex)
                                    {
                                        string message = ex.Message;
                                        ReportCollectionError("Unable to read all pay item objects in blocks: ", message);
                                    }

                                    // Commits the appended copies so the caller can open them by
                                    // id; for an external reference they remain in its database
                                    // until ComputeQuantityTakeoff's finally block erases them.
                                    acDbXRefTrans.Commit();
                                }
                            }
                        }
                    }

                    // This nested commit is still undone by the caller's abort when
                    // ComputeQuantityTakeoff is the caller.
                    acTrans.Commit();
                }
            } // End of if block.

            return objectIdCollection;
        } // End GetObjectIdsWithPayItemData method.

        private static void ReportCollectionError(string context, string message)
        {
            // Any collection failure marks the takeoff as having errors, even though a partial id
            // list is still returned.
            ErrorsFound = true;
            EventViewerData eventViewerData = new EventViewerData(Autodesk.AECC.Interop.Land.AeccEventMessageType.aeccEventMessageTypeWarning);
            // The stored text is the context prefix followed directly by the exception's message,
            // so the prefix ends with a colon and a space.
            eventViewerData.Message = context + message;
            EventViewerMessageList.Add(eventViewerData);
        }

        /// <summary>
        /// Applies overrides to quantity variables.
        /// </summary>
        /// <param name="quantityTakeoffObjectData"></param>
        internal static void ApplyFormulaParameterOverrides(QuantityTakeoffObjectData quantityTakeoffObjectData)
        {
            // Each pay item rescans the whole formula parameter list from the start, with its own
            // match flag, counter and variable name.
            foreach (PayItemData payItemData in quantityTakeoffObjectData.PayItemDataList)
            {
                string payItemId = payItemData.PayItemId;
                string variable = "";
                int count = 0;
                bool foundMatch = false;

                // The expected layout is a 1000 string equal to the pay item id, a 1070 count n,
                // then n pairs of a 1000 variable name and a 1040 value. For id X followed by X,
                // 2, "qf", 1.5, "rate", 3, QuantityFactor becomes "1.5", Rate becomes "3", and the
                // loop stops when the count reaches 0.
                foreach (Autodesk.AutoCAD.DatabaseServices.TypedValue typedValue in quantityTakeoffObjectData.FormulaParameterXData.FormulaParametersList)
                {
                    // Type codes are compared as their decimal text: 1000 is an xdata string, 1070
                    // a 16-bit integer and 1040 a real.
                    if (typedValue.TypeCode.ToString() == "1000")
                    {
                        // The pay item id match is exact and case-sensitive; strings, counts and
                        // values that come before the match are ignored.
                        if (typedValue.Value.ToString() == payItemId)
                        {
                            foundMatch = true;
                        }

                        // count is still 0 when the id itself is read, so the id is never taken as
                        // a variable name; once the count has arrived, each following string
                        // becomes the current name.
                        if (foundMatch && count > 0)
                        {
                            // Names are upper-cased, so keywords match in any case, but the
                            // unit-of-measure test below succeeds only when UnitOfMeasure is
                            // itself upper case.
                            variable = typedValue.Value.ToString().ToUpper();
                        }
                    }
                    else if (typedValue.TypeCode.ToString() == "1070")
                    {
                        if (foundMatch)
                        {
                            // A later 1070 entry after the match replaces the remaining count.
                            count = Convert.ToInt32(typedValue.Value.ToString());
                        }
                    }
                    else if (typedValue.TypeCode.ToString() == "1040")
                    {
                        if (foundMatch)
                        {
                            // The value is kept as the text of the double because the override
                            // fields are strings that are later substituted into the formula.
                            string value = typedValue.Value.ToString();

                            // CYCLES, DURATION and FREQUENCY go where the formula and the summary
                            // read them, with the object's ad-hoc values.
                            // The variable named after the unit of measure overrides the quantity
                            // value itself. Because this check comes first, a unit that happens to
                            // equal a keyword such as "RATE" would set QuantityValue instead of
                            // that keyword's field.
                            if (variable == payItemData.ComputeMethodData.UnitOfMeasure)
                            {
                                payItemData.ComputeMethodData.QuantityValue = value;
                            }
                            else if (variable == "QF")
                            {
                                payItemData.ComputeMethodData.QuantityFactor = value;
                            }
                            else if (variable == "ADDQTY")
                            {
                                payItemData.ComputeMethodData.AddQty = value;
                            }
                            else if (variable == "CYCLES")
                            {
                                quantityTakeoffObjectData.EntityManagerData.Cycles = value;
                            }
                            else if (variable == "DURATION")
                            {
                                quantityTakeoffObjectData.EntityManagerData.Duration = value;
                            }
                            else if (variable == "FREQUENCY")
                            {
                                quantityTakeoffObjectData.EntityManagerData.Frequency = value;
                            }
                            else if (variable == "EXTRALENGTH")
                            {
                                payItemData.ComputeMethodData.ExtraLength = value;
                            }
                            else if (variable == "LAYERS")
                            {
                                payItemData.ComputeMethodData.Layers = value;
                            }
                            else if (variable == "POUNDS")
                            {
                                payItemData.ComputeMethodData.Pounds = value;
                            }
                            else if (variable == "RATE")
                            {
                                payItemData.ComputeMethodData.Rate = value;
                            }
                            else if (variable == "SKIP")
                            {
                                payItemData.ComputeMethodData.Skip = value;
                            }
                            else if (variable == "SLOPE")
                            {
                                payItemData.ComputeMethodData.Slope = value;
                            }
                            else if (variable == "STRIPE")
                            {
                                payItemData.ComputeMethodData.Stripe = value;
                            }
                            else if (variable == "THICKNESS")
                            {
                                payItemData.ComputeMethodData.Thickness = value;
                            }
                            else if (variable == "WEIGHT")
                            {
                                payItemData.ComputeMethodData.Weight = value;
                            }

                            // Each applied value uses up one of the n pairs whether or not its
                            // name matched a field; an unknown name is ignored.
                            count--;

                            // Stopping after n pairs keeps the parameters that follow, such as
                            // another pay item's block, from being applied to this pay item.
                            if (count <= 0)
                            {
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Evaluates the pay item compute method and calculates the pay item quantity.
        /// </summary>
        /// <param name="quantityTakeoffObjectData"></param>
        internal static void ComputePayItemQuantities(QuantityTakeoffObjectData quantityTakeoffObjectData)
        {
            // Pay items are processed in list order; an exception in one stops the rest of this
            // object's items.
            foreach (PayItemData payItemData in quantityTakeoffObjectData.PayItemDataList)
            {
                try
                {
                    // A pay item without a compute method gets only a warning, and its
                    // ComputedQuantity is not assigned.
                    if (string.IsNullOrWhiteSpace(payItemData.ComputeMethodData.ComputeMethod))
                    {
                        EventViewerData eventViewerData = new EventViewerData(Autodesk.AECC.Interop.Land.AeccEventMessageType.aeccEventMessageTypeWarning);
                        eventViewerData.Message = $"Pay Item \"{payItemData.PayItemId}\" does Not have a valid Compute Method!";
                        EventViewerMessageList.Add(eventViewerData);
                        continue;
                    }

                    // The compute method is split at every comma and parts 1 and 2 are used: for a
                    // method shaped A,B,C) the prefix is B and the expression is C. Fewer than
                    // three parts throw IndexOutOfRangeException, and an expression that contains
                    // its own comma is cut at that comma.
                    string[] computeData = payItemData.ComputeMethodData.ComputeMethod.Split(new string[] { "," }, StringSplitOptions.None);
                    string prefix = computeData[1];
                    string expressionToCompute = computeData[2].TrimEnd(')');

                    if (Convert.ToDouble(payItemData.ComputeMethodData.QuantityValue) > 0)
                    {
                        // ComputeMethod is overwritten with the prefix here, or with the
                        // expression below. Because neither part contains a comma, a second call
                        // on the same data throws at computeData[1].
                        payItemData.ComputeMethodData.ComputeMethod = prefix;
                        // For example, QuantityValue "12" and QuantityFactor "1.5" give 18; a null
                        // factor converts to 0 and gives 0.
                        payItemData.ComputedQuantity = Convert.ToDouble(payItemData.ComputeMethodData.QuantityValue) * Convert.ToDouble(payItemData.ComputeMethodData.QuantityFactor);
                    }
                    else
                    {
                        payItemData.ComputeMethodData.ComputeMethod = expressionToCompute;

                        // Placeholders are replaced as plain, case-sensitive substrings in this
                        // order, using the current-culture text of the numbers.
                        string newExpressionToCompute = expressionToCompute
                                .Replace("ELEMENT_AREA", quantityTakeoffObjectData.Area.ToString())
                                .Replace("ELEMENT_COUNT", quantityTakeoffObjectData.Count.ToString())
                                .Replace("ELEMENT_LENGTH", quantityTakeoffObjectData.Length.ToString());

                        // A null field passed to Replace removes its placeholder instead of
                        // inserting a value, which can leave an expression such as "100*" that
                        // NCalc rejects; the catch then lists the blank fields. DAYS takes its
                        // value from Duration.
                        string newExpressionToCompute1 = newExpressionToCompute
                               .Replace("ADDQTY", payItemData.ComputeMethodData.AddQty)
                               .Replace("CYCLES", quantityTakeoffObjectData.EntityManagerData.Cycles)
                               .Replace("DAYS", quantityTakeoffObjectData.EntityManagerData.Duration)
                               .Replace("LAYERS", payItemData.ComputeMethodData.Layers)
                               .Replace("POUNDS", payItemData.ComputeMethodData.Pounds)
                               .Replace("RATE", payItemData.ComputeMethodData.Rate)
                               .Replace("SKIP", payItemData.ComputeMethodData.Skip)
                               .Replace("SLOPE", payItemData.ComputeMethodData.Slope)
                               .Replace("STRIPE", payItemData.ComputeMethodData.Stripe)
                               .Replace("THICKNESS", payItemData.ComputeMethodData.Thickness)
                               .Replace("WEIGHT", payItemData.ComputeMethodData.Weight);

                        // QF is replaced after all other keywords, and SQRT is renamed to Sqrt,
                        // the spelling of NCalc's built-in square-root function.
                        string newExpressionToCompute2 = newExpressionToCompute1
                            .Replace("QF", payItemData.ComputeMethodData.QuantityFactor)
                            .Replace("SQRT", "Sqrt");

                        // Extra length is appended as a bare addend without parentheses:
                        // "100*1.05" with ExtraLength "10" becomes "100*1.05+10", which evaluates
                        // to 115.
                        if (!string.IsNullOrEmpty(payItemData.ComputeMethodData.ExtraLength))
                        {
                            newExpressionToCompute2 = newExpressionToCompute2 + "+" + payItemData.ComputeMethodData.ExtraLength;
                        }

                        NCalc.Expression e = new NCalc.Expression(newExpressionToCompute2);

                        double computedQuantity = Convert.ToDouble(e.Evaluate());

                        payItemData.ComputedQuantity = computedQuantity;
                    }
                }
                catch (Exception ex)
                {
                    // The message is built from the already overwritten ComputeMethod, so the
                    // token checks see the unsubstituted expression or the prefix, not the
                    // substituted numbers.
                    string eMessage = GetComputeMethodErrorMessage(payItemData.ComputeMethodData.ComputeMethod, payItemData, quantityTakeoffObjectData);

                    // Rethrowing wraps the original exception, which skips this object's remaining
                    // pay items and, through ComputeQuantityTakeoff's catch, ends the whole
                    // takeoff.
                    throw new Exception(eMessage, ex);
                }
            }
        }

        /// <summary>
        /// Returns the usable Pay Item Compute method.
        /// </summary>
        /// <param name="expressionToCompute"></param>
        /// <param name="payItemData"></param>
        /// <param name="quantityTakeoffObjectData"></param>
        /// <returns></returns>
        internal static string GetComputeMethodErrorMessage(string expressionToCompute, PayItemData payItemData, QuantityTakeoffObjectData quantityTakeoffObjectData)
        {
            // Builds a multi-line report: four fixed lines identify the pay item and the element,
            // then one line is added for each placeholder in the expression whose source field is
            // empty.
            List<string> strings = new List<string>();

            string finalString = "";

            strings.Add("Element missing quantity data for " + payItemData.Description);
            strings.Add("Pay Item Number: " + payItemData.PayItemId);
            strings.Add("ElementID: " + quantityTakeoffObjectData.ObjectId.ToString());
            strings.Add("Compute method: " + expressionToCompute);

            // Each check is a substring test on the upper-cased expression, so a token that
            // appears inside a longer word also adds its line.
            if (expressionToCompute.ToUpper().Contains("ELEMENT_AREA") && string.IsNullOrEmpty(quantityTakeoffObjectData.Area.ToString()))
                strings.Add("Area Planar property is blank");
            if (expressionToCompute.ToUpper().Contains("ELEMENT_COUNT") && string.IsNullOrEmpty(quantityTakeoffObjectData.Count.ToString()))
                strings.Add("Count property is blank");
            if (expressionToCompute.ToUpper().Contains("ELEMENT_LENGTH") && string.IsNullOrEmpty(quantityTakeoffObjectData.Length.ToString()))
                strings.Add("Length property is blank");
            if (expressionToCompute.ToUpper().Contains("ADDQTY") && string.IsNullOrEmpty(payItemData.ComputeMethodData.AddQty))
                strings.Add("Additional Quantity property is blank");
            if (expressionToCompute.ToUpper().Contains("CYCLES") && string.IsNullOrEmpty(quantityTakeoffObjectData.EntityManagerData.Cycles))
                strings.Add("Cycles property is blank");
            if (expressionToCompute.ToUpper().Contains("DAYS") && string.IsNullOrEmpty(quantityTakeoffObjectData.EntityManagerData.Duration))
                strings.Add("Days property is blank");
            if (expressionToCompute.ToUpper().Contains("LAYERS") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Layers))
                strings.Add("Layers property is blank");
            if (expressionToCompute.ToUpper().Contains("POUNDS") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Pounds))
                strings.Add("Pounds property is blank");
            if (expressionToCompute.ToUpper().Contains("RATE") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Rate))
                strings.Add("Rate property is blank");
            if (expressionToCompute.ToUpper().Contains("SKIP") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Skip))
                strings.Add("Skip property is blank");
            if (expressionToCompute.ToUpper().Contains("SLOPE") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Slope))
                strings.Add("Slope property is blank");
            if (expressionToCompute.ToUpper().Contains("STRIPE") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Stripe))
                strings.Add("Stripe property is blank");
            if (expressionToCompute.ToUpper().Contains("THICKNESS") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Thickness))
                strings.Add("Thickness property is blank");
            if (expressionToCompute.ToUpper().Contains("WEIGHT") && string.IsNullOrEmpty(payItemData.ComputeMethodData.Weight))
                strings.Add("Volume property is blank");
            if (expressionToCompute.ToUpper().Contains("QF") && string.IsNullOrEmpty(payItemData.ComputeMethodData.QuantityFactor))
                strings.Add("Quantity Factor property is blank");

            // Every line, including the last, ends in CR LF.
            foreach (string s in strings)
            {
                finalString = finalString + s + "\r\n";
            }

            return finalString;
        }

        /// <summary>
        /// Log file written when pay item XML loading fails; it sits under the user's local
        /// application data folder.
        /// </summary>
        public static string LogFilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\PELTELIN\TakeoffManager\TakeoffManagerLogFile.txt";
    } // End QuantityTakeoffManager class.
} // End QuantityTakeoffManager20 namespace.
