/*
 * Reads, writes and strips AutoCAD extended data (xdata) that tags drawing entities with pay item
 * records, under several registered application names: EntityManager20 for a key=value format,
 * PELTELINEntityManager for an older prefix format, and two AeccUiQTO names written alongside the
 * EntityManager20 group. The writers append each ItemXmlData to whatever the entity already holds
 * for an application, registering that name in the RegAppTable first, so repeated calls accumulate
 * records. The readers walk the stored strings in order and start a new ItemXmlData whenever the
 * item key changes, producing the list a data viewer consumes. Removal clears one application's
 * group per call, each in its own locked transaction.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Exception = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;
using PELTELIN.CADD.Common.Xml.Data;
using System.Linq;

namespace EntityManager20
{
    /// <summary>
    /// All members are static and act on the MdiActiveDocument; the public methods that take
    /// ObjectIds start their own transactions, while the private Add...XData writers expect a
    /// DBObject the caller has already opened for write.
    /// </summary>
    public class XDataManager
    {
        /// <summary>
        /// Result of GetPlacingApplication, telling which xdata format an object carries; the first
        /// two member names match the registered application names checked there.
        /// </summary>
        public enum PlacingApplication
        {
            EntityManager20,
            PELTELINEntityManager,
            /// <summary>
            /// Returned when neither application name has xdata on the object.
            /// </summary>
            None
        }
        #region XData Commands
        //New method to iterate over this XData.
        //Gets the typed values of any xdata attached to the selected entity.
        [CommandMethod("GXD")]
        public static void GetXData()
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor acDocEd = acDoc.Editor;
            //Select entity to get xdata for
            var peo = new PromptEntityOptions("\nSelect entity: ");
            // GetEntity returns a status other than OK when the user cancels or picks nothing, and
            // the command then ends without output.
            var res = acDocEd.GetEntity(peo);

            if (res.Status == PromptStatus.OK)
            {
                using (var trans = acDoc.TransactionManager.StartTransaction())
                {
                    var entity = trans.GetObject(res.ObjectId, OpenMode.ForRead);

                    // XData returns every application's xdata on the entity in one buffer,
                    // including each application's 1001 name entry, and null when the entity
                    // carries none.
                    var xdata = entity.XData;
                    if (xdata == null)
                    {
                        acDocEd.WriteMessage("\nEntity does not have XData attached.");
                    }
                    else
                    {
                        int j = 0;
                        // Values print in stored order with a running index, so the output shows
                        // where each registered application's group begins.
                        foreach (var val in xdata)
                        {
                            acDocEd.WriteMessage("\nTypedValue {0} - type: {1}, value: {2}",
                                                 j++, val.TypeCode, val.Value);
                        }
                        xdata.Dispose();
                    }
                }
            }
        }

        // Finds if an entity has Entity Manager 2.0 or Classic Entity Manager xData attached
        public static PlacingApplication GetPlacingApplication(ObjectId objectId)
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acDb = acDoc.Database;
            // Starts as None and is overwritten by each check below that finds xdata.
            var placingApplication = PlacingApplication.None;

            using (Transaction acTrans = acDoc.Database.TransactionManager.StartTransaction())
            {
                var selObject = acTrans.GetObject(objectId, OpenMode.ForRead);

                // Entity Manager 2.0
                if (selObject.GetXDataForApplication("EntityManager20") != null)
                {
                    placingApplication = PlacingApplication.EntityManager20;
                }
                // Classic Entity Manager
                if (selObject.GetXDataForApplication("PELTELINEntityManager") != null)
                {
                    // This check runs after the EntityManager20 test, so an object carrying both
                    // formats reports PELTELINEntityManager.
                    placingApplication = PlacingApplication.PELTELINEntityManager;
                }

                acTrans.Commit();
            }
            return placingApplication;
        }

        // Get xdata from objectId and return list of itemXmlData for Data Viewer
        public static List<ItemXmlData> GetEntityManagerXData(ObjectId objectId, string alignmentName = "")
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acDocEd = acDoc.Editor;
            var acDb = acDoc.Database;

            ResultBuffer xDataRb;
            var ItemXmlDataList = new List<ItemXmlData>();
            // itemXmlData is the record being filled; lastPayItemId holds the PayItem value that
            // opened it, with "" meaning no PayItem has been seen yet.
            ItemXmlData itemXmlData = new ItemXmlData();
            string lastPayItemId = "";
            using (Transaction acTrans = acDb.TransactionManager.StartTransaction())
            {
                var selObject = acTrans.GetObject(objectId, OpenMode.ForRead);
                string appName = "PELTELINEntityManager";
                // Only the PELTELINEntityManager group is read; a null buffer makes the method
                // return an empty list.
                xDataRb = selObject.GetXDataForApplication(appName);

                acTrans.Commit();
            }
            if (xDataRb != null)
            {
                foreach (var val in xDataRb)
                {
                    // TypeCode is a short, so its decimal text is compared; 1000 is the DXF code
                    // for an xdata ASCII string, so integer values and the 1001 app-name entry are
                    // skipped.
                    if (val.TypeCode.ToString() == "1000")
                    {
                        string valString = val.Value.ToString();
                        // Strings are matched by prefix; any string starting with none of
                        // PayItem=, Description=, Layer=, Block= or ComputeMethod= is ignored.
                        if (valString.StartsWith("PayItem="))
                        {
                            string payItemId = valString.Replace("PayItem=", "");
                            // A PayItem value different from the previous one closes the current
                            // record and starts a new one, while the very first PayItem only fills
                            // the initial record. Example: PayItem=A, Layer=L1, PayItem=B,
                            // Layer=L2 yields records A/L1 and B/L2, the second added after the
                            // loop. The same id repeated in a row keeps filling one record.
                            if (lastPayItemId != payItemId && lastPayItemId != "")
                            {
                                ItemXmlDataList.Add(itemXmlData);
                                itemXmlData = new ItemXmlData();
                            }
                            itemXmlData.PayItemId = payItemId;
                            lastPayItemId = payItemId;
                        }
                        else if (valString.StartsWith("Description="))
                        {
                            string payItemDescription = valString.Replace("Description=", "");
                            itemXmlData.PayItemDescription = payItemDescription;
                        }
                        else if (valString.StartsWith("Layer="))
                        {
                            string layer = valString.Replace("Layer=", "");
                            itemXmlData.Layer = layer;
                        }
                        else if (valString.StartsWith("Block="))
                        {
                            string block = valString.Replace("Block=", "");
                            itemXmlData.Block = block;
                        }
                        else if (valString.StartsWith("ComputeMethod="))
                        {
                            string computeMethod = valString.Replace("ComputeMethod=", "");
                            itemXmlData.ComputeMethod = computeMethod;
                        }
                    }
                }
                // The last record is added whenever a buffer exists, so the list holds at least
                // one item even when no PayItem= string was found.
                ItemXmlDataList.Add(itemXmlData);
            }
            return ItemXmlDataList;
        }

        public static List<ItemXmlData> GetEntityManager20XData(ObjectId objectId, string alignmentName = "")
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acDocEd = acDoc.Editor;
            var acDb = acDoc.Database;

            ResultBuffer xDataRb;
            var ItemXmlDataList = new List<ItemXmlData>();
            // lastItemName plays the role lastPayItemId has in the prefix reader, keyed on
            // ItemName instead.
            ItemXmlData itemXmlData = new ItemXmlData();
            string lastItemName = "";
            using (Transaction acTrans = acDb.TransactionManager.StartTransaction())
            {
                var selObject = acTrans.GetObject(objectId, OpenMode.ForRead);
                string appName = "EntityManager20";
                // After AddEntityManager20XData this group holds one block of key=value strings
                // per appended item, each block opening with ItemName=.
                xDataRb = selObject.GetXDataForApplication(appName);

                acTrans.Commit();
            }
            if (xDataRb != null)
            {
                foreach (var val in xDataRb)
                {
                    // Every value is turned into text whatever its type code; the leading app-name
                    // entry and any value without '=' are dropped by the check below.
                    string valString = val.Value.ToString();
                    // IndexOf finds the first '=', so a stored value may itself contain '='; for
                    // example "adhoc=a=b" splits into key "adhoc" and value "a=b".
                    int i = valString.IndexOf("=");

                    // Prevent processing strings that are too short to contain "="
                    if (i < 1) continue;

                    // This makes the string we search smaller
                    string leftSubstring = valString.Remove(i);

                    // The +1 here guarantees we don't include '=' sign
                    string rightSubstring = valString.Substring(i + 1);

                    // Keys not listed here match no case and are ignored.
                    switch (leftSubstring)
                    {
                        case "ItemName":
                            // An ItemName different from the last one closes the current record.
                            // Two consecutive blocks with the same ItemName fold into one record,
                            // later keys overwriting earlier ones and adhocs accumulating.
                            if (lastItemName != rightSubstring && lastItemName != "")
                            {
                                ItemXmlDataList.Add(itemXmlData);
                                itemXmlData = new ItemXmlData();
                            }
                            itemXmlData.ItemName = rightSubstring;
                            lastItemName = rightSubstring;
                            break;
                        case "ItemDescription":
                            itemXmlData.ItemDescription = rightSubstring;
                            break;
                        case "PayItem":
                            itemXmlData.PayItemId = rightSubstring;
                            break;
                        case "PayItemDescription":
                            itemXmlData.PayItemDescription = rightSubstring;
                            break;
                        case "ComputeMethod":
                            itemXmlData.ComputeMethod = rightSubstring;
                            break;
                        case "ComputeMethod3D":
                            itemXmlData.ComputeMethod3D = rightSubstring;
                            break;
                        case "ComputeMethodDescription":
                            itemXmlData.ComputeMethodDescription = rightSubstring;
                            break;
                        case "UnitOfMeasure":
                            itemXmlData.UnitOfMeasure = rightSubstring;
                            break;
                        case "Block":
                            itemXmlData.Block = rightSubstring;
                            break;
                        case "Layer":
                            itemXmlData.Layer = rightSubstring;
                            break;
                        case "Class":
                            itemXmlData.Class = rightSubstring;
                            break;
                        case "CategoryPath":
                            // The stored key CategoryPath maps to TreeViewFullPath, matching the
                            // key LoadEntityManager20ResultBuffer writes.
                            itemXmlData.TreeViewFullPath = rightSubstring;
                            break;
                        case "Placeable":
                            // "True" (as the writer stores bool.ToString()) sets Placeable, in any
                            // casing. Any other value gives false.
                            if (string.Equals(rightSubstring, "true", StringComparison.OrdinalIgnoreCase))
                            {
                                itemXmlData.Placeable = true;
                            }
                            else
                            {
                                itemXmlData.Placeable = false;
                            }
                            break;
                        case "AlignmentName":
                            alignmentName = rightSubstring;
                            break;
                        case "adhoc":
                            // Each adhoc= entry adds one AdhocXmlData to the current record,
                            // keeping their stored order.
                            var adhocXmlData = new AdhocXmlData();
                            adhocXmlData.Adhoc = rightSubstring;
                            itemXmlData.Adhocs.Add(adhocXmlData);
                            break;
                    }
                }
                // As in the prefix reader, the final record is added whenever the buffer exists.
                ItemXmlDataList.Add(itemXmlData);
            }
            return ItemXmlDataList;
        }

        #endregion

        #region Add/Remove XData
        // Add XData to entities
        public static void AddXDataToObjects(List<ObjectId> selectedObjectIds, List<ItemXmlData> itemXmlDataList, string alignmentName)
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acDocEd = acDoc.Editor;
            // The document lock lets the ForWrite opens below modify the database even when this
            // runs outside a command context.
            using (acDoc.LockDocument())
            {
                using (Transaction acTrans = acDoc.Database.TransactionManager.StartTransaction())
                {
                    // All objects share one transaction, so every write that succeeds is committed
                    // together at the end.
                    foreach (var selId in selectedObjectIds)
                    {
                        var acEnt = acTrans.GetObject(selId, OpenMode.ForWrite);

                        // A failure on one object is reported and the loop moves on; anything
                        // already written to that object before the exception, such as its
                        // EntityManager20 group, is still committed with the transaction.
                        try
                        {
                            // The EntityManager20 group is written first, then the two AeccUiQTO
                            // groups; each call appends every item in itemXmlDataList to whatever
                            // that application already holds on the object.
                            AddEntityManager20XData(acEnt, itemXmlDataList, alignmentName);

                            // Add Aeccui qto items for Create Quantities to work
                            AddAeccUiQTOPayItemFormulaParametersXData(acEnt, itemXmlDataList);
                            AddAeccUiQTOEntityPayItemDataXData(acEnt, itemXmlDataList);

                            acDocEd.WriteMessage("\nXData Added.\n");
                        }
                        catch (System.Exception e)
                        {
                            acDocEd.WriteMessage("Unable to Add Pay Item XDATA. Error: " + e.Message);
                        }

                    }
                    acTrans.Commit();
                }
            }
        }
        // Remove Classic Entity Manager Xdata from single object
        public static void RemovePELTELINEntityManagerXDataFromObject(ObjectId objectId)
        {
            // Three separate calls, each locking the document and committing its own transaction,
            // so an exception in a later call leaves earlier removals in place.
            RemoveAppTableRecordFromObject("PELTELINEntityManager", objectId);
            RemoveAppTableRecordFromObject("AeccUiQTOPayItemFormulaParameters", objectId);
            RemoveAppTableRecordFromObject("AeccUiQTOEntityPayItemData", objectId);
        }
        // Remove Classic Entity Manager Xdata from a list of objects
        public static void RemovePELTELINEntityManagerXDataFromObjects(List<ObjectId> selectedObjectIds)
        {
            // Each object costs three transactions, one per application name; an object lacking
            // one application's xdata only produces a message for it.
            foreach (var selectedObjectId in selectedObjectIds)
            {
                RemoveAppTableRecordFromObject("PELTELINEntityManager", selectedObjectId);
                RemoveAppTableRecordFromObject("AeccUiQTOPayItemFormulaParameters", selectedObjectId);
                RemoveAppTableRecordFromObject("AeccUiQTOEntityPayItemData", selectedObjectId);
            }
        }

        // Remove Entity Manager 2.0 Xdata from single object
        public static void RemoveEntityManager20XDataFromObject(ObjectId objectId)
        {
            // Differs from the PELTELINEntityManager removal only in the first name; both removal
            // paths also clear the two AeccUiQTO groups.
            RemoveAppTableRecordFromObject("EntityManager20", objectId);
            RemoveAppTableRecordFromObject("AeccUiQTOPayItemFormulaParameters", objectId);
            RemoveAppTableRecordFromObject("AeccUiQTOEntityPayItemData", objectId);
        }

        // Remove Entity Manager 2.0 Xdata from a list of objects
        public static void RemoveEntityManager20XDataFromObjects(List<ObjectId> selectedObjectIds)
        {
            foreach (var selectedObjectId in selectedObjectIds)
            {
                RemoveAppTableRecordFromObject("EntityManager20", selectedObjectId);
                RemoveAppTableRecordFromObject("AeccUiQTOPayItemFormulaParameters", selectedObjectId);
                RemoveAppTableRecordFromObject("AeccUiQTOEntityPayItemData", selectedObjectId);
            }
        }

        #endregion

        #region Utility Methods
        // Add regAppName entry to RegAppTable if one does not already exist
        private static void AddRegAppTableRecord(string regAppName)
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acCurDb = acDoc.Database;

            // Open the Registered Applications table for read
            using (Transaction acTrans = acDoc.Database.TransactionManager.StartTransaction())
            {
                // The false argument opens the table without accepting an erased object.
                RegAppTable acRegAppTbl = (RegAppTable)acTrans.GetObject(acCurDb.RegAppTableId, OpenMode.ForRead, false);
                // Check to see if 'regAppName' already exists
                if (acRegAppTbl.Has(regAppName) == false)
                {
                    // The table is switched to write only when a record has to be added, so an
                    // already registered name keeps it read-only.
                    acRegAppTbl.UpgradeOpen();

                    // Create the new table record and 
                    RegAppTableRecord acRegAppTblRec = new RegAppTableRecord();
                    acRegAppTblRec.Name = regAppName;

                    // Add the record to the table
                    acRegAppTbl.Add(acRegAppTblRec);
                    // The new record must join the transaction so it commits or rolls back with
                    // it. When called from AddXDataToObjects this transaction is nested in the
                    // caller's, so its commit only becomes permanent when the outer one commits.
                    acTrans.AddNewlyCreatedDBObject(acRegAppTblRec, true);
                }
                acTrans.Commit();
            }
        }

        // AutoCad Entity Manager 2.0 - API code for adding Xdata
        private static void AddEntityManager20XData(DBObject dBObject, List<ItemXmlData> itemXmlDataList, string alignmentName)
        {
            // Runs once per item and rereads the object's xdata each pass, so items appended
            // earlier in this loop are kept. Example: two items on an object with no prior
            // EntityManager20 xdata end as the app name, item one's 14 key strings plus its
            // adhocs, then item two's.
            foreach (var itemXmlData in itemXmlDataList)
            {
                var existing = dBObject.GetXDataForApplication("EntityManager20");
                // expand List to contain required strings for the RESBUF list
                var updatedRb = new List<TypedValue>();

                // Load Result Buffer
                ResultBuffer newXData = LoadEntityManager20ResultBuffer(itemXmlData, alignmentName);

                // Append Data to XData Result Buffer
                updatedRb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "EntityManager20"));
                // Existing values are copied without their 1001 app-name entry because updatedRb
                // already starts with one; a second 1001 entry would begin another application
                // group.
                if (existing != null)
                {
                    foreach (TypedValue typeVal in existing)
                        // Skip RegisteredAppName
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                if (newXData != null)
                {
                    // The freshly loaded buffer also opens with the 1001 app-name entry, which is
                    // skipped the same way.
                    foreach (TypedValue typeVal in newXData)
                        // Skip RegisteredAppName
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                // expands dBObject to contain the xdata list and app name
                AddRegAppTableRecord("EntityManager20");

                // The name is registered beforehand because AutoCAD rejects xdata whose
                // application name is missing from the RegAppTable. Assigning XData replaces only
                // the EntityManager20 group; other applications' groups stay on the object.
                var rb = new ResultBuffer(updatedRb.ToArray());
                dBObject.XData = rb;

                // Clean up
                existing?.Dispose();
                newXData?.Dispose();
                rb?.Dispose();
            }
        }

        private static void AddAeccUiQTOPayItemFormulaParametersXData(DBObject dBObject, List<ItemXmlData> itemXmlDataList)
        {
            // Same read, append and replace cycle as AddEntityManager20XData, so each item adds
            // another 8 values after the app name; two items give 1 + 16 entries.
            foreach (var itemXmlData in itemXmlDataList)
            {
                var existing = dBObject.GetXDataForApplication("AeccUiQTOPayItemFormulaParameters");

                // expand List for AudDesk xdata
                var updatedRb = new List<TypedValue>();

                var newXData = LoadAeccUiQTOPayItemFormulaParametersResultBuffer(itemXmlData);

                // Append Data to XData Result Buffer
                updatedRb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AeccUiQTOPayItemFormulaParameters"));
                if (existing != null)
                {
                    foreach (TypedValue typeVal in existing)
                        // Skip RegisteredAppName
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                if (newXData != null)
                {
                    foreach (TypedValue typeVal in newXData)
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                // Registration and assignment follow the same order and replace-only-this-group
                // rule as in the EntityManager20 writer.
                AddRegAppTableRecord("AeccUiQTOPayItemFormulaParameters");
                var rb = new ResultBuffer(updatedRb.ToArray());
                dBObject.XData = rb;

                // Clean up
                existing?.Dispose();
                newXData?.Dispose();
                rb?.Dispose();
            }
        }

        private static void AddAeccUiQTOEntityPayItemDataXData(DBObject dBObject, List<ItemXmlData> itemXmlDataList)
        {
            // Each item appends two values, an Int16 2 and its PayItemId, after this group's app
            // name; with items A and B the group reads name, 2, A, 2, B.
            foreach (var itemXmlData in itemXmlDataList)
            {
                var existing = dBObject.GetXDataForApplication("AeccUiQTOEntityPayItemData");

                // expand List for AudDesk xdata
                var updatedRb = new List<TypedValue>();

                var newXData = LoadAeccUiQTOEntityPayItemDataResultBuffer(itemXmlData);

                // Append Data to XData Result Buffer
                updatedRb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AeccUiQTOEntityPayItemData"));
                if (existing != null)
                {
                    foreach (TypedValue typeVal in existing)
                        // Skip RegisteredAppName
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                if (newXData != null)
                {
                    foreach (TypedValue typeVal in newXData)
                        if (typeVal.TypeCode != (int)DxfCode.ExtendedDataRegAppName)
                            updatedRb.Add(typeVal);
                }

                AddRegAppTableRecord("AeccUiQTOEntityPayItemData");
                var rb = new ResultBuffer(updatedRb.ToArray());
                dBObject.XData = rb;

                // Clean up
                existing?.Dispose();
                newXData?.Dispose();
                rb?.Dispose();
            }
        }

        // Remove PELTELINEntityManager or EntityManager20 registered apps
        // These apps are ItemManager2.0 and classicEntity Manager Identifiers
        // Entity Manager 2.0 identifier is "EntityManager20"
        private static void RemoveAppTableRecordFromObject(string regAppName, ObjectId objectId)
        {
            var acDoc = Application.DocumentManager.MdiActiveDocument;
            var acDocEd = acDoc.Editor;
            var acDb = acDoc.Database;

            // Each call takes its own document lock and transaction, so the list-based removers
            // commit object by object and application by application.
            using (acDoc.LockDocument())
            {
                using (Transaction acTrans = acDb.TransactionManager.StartTransaction())
                {
                    // The as-cast yields null for an object that is not an Entity, and that case
                    // is reported instead of changed.
                    var selObject = acTrans.GetObject(objectId, OpenMode.ForWrite) as Entity;

                    if (selObject == null)
                    {
                        acDocEd.WriteMessage("\nSelected object is null.\n\nObjectId = " + objectId + "\n");
                        // Returning inside the using blocks disposes the transaction without
                        // Commit, so nothing changes for that object.
                        return;
                    }

                    // Read only to decide whether there is anything to strip and which message to
                    // print.
                    ResultBuffer xDataBuf = selObject.GetXDataForApplication(regAppName);

                    // When the application has xdata, the first assignment below, a buffer holding
                    // only the 1001 app-name entry, deletes that application's group while other
                    // applications' groups stay.
                    if (xDataBuf != null)
                    {
                        // Step 1: Strip the XDATA
                        selObject.XData = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, regAppName));

                        // Step 2: Remove the empty xdata result buffer object
                        selObject.XData = null;

                        acDocEd.WriteMessage("\nXDATA for '" + regAppName + "' removed from ObjectId " + objectId + ".\n");
                    }
                    else
                    {
                        // A missing group is not an error; the transaction still commits with no
                        // changes.
                        acDocEd.WriteMessage("\nNo XDATA found for application '" + regAppName + "'.\n");
                    }
                    // Commit changes to the database
                    acTrans.Commit();
                }
            }
        }

        // AutoCad Entity Manager 2.0 - API code for loading Xdata
        private static ResultBuffer LoadEntityManager20ResultBuffer(ItemXmlData itemXmlData, string alignmentName)
        {
            // Builds one item's block in a fixed key order that GetEntityManager20XData parses
            // back; ItemName comes first because the reader uses it to split blocks into records.
            ResultBuffer rb = new ResultBuffer();

            // Required Typed Values
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "EntityManager20"));

            // A null property concatenates as empty text, so a missing value is stored as "Key="
            // and read back as an empty string.
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "ItemName=" + itemXmlData.ItemName));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "ItemDescription=" + itemXmlData.ItemDescription));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "PayItem=" + itemXmlData.PayItemId));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "PayItemDescription=" + itemXmlData.PayItemDescription));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "ComputeMethod=" + itemXmlData.ComputeMethod));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "ComputeMethod3D=" + itemXmlData.ComputeMethod3D));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "ComputeMethodDescription=" + itemXmlData.ComputeMethodDescription));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "UnitOfMeasure=" + itemXmlData.UnitOfMeasure));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "Block=" + itemXmlData.Block));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "Layer=" + itemXmlData.Layer));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "Class=" + itemXmlData.Class));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "CategoryPath=" + itemXmlData.TreeViewFullPath));

            // bool.ToString() writes "True" or "False", which the reader compares
            // case-insensitively against "true".
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "Placeable=" + itemXmlData.Placeable.ToString()));

            // "None" for alignmentName is stored as ""
            alignmentName = alignmentName == "None" ? "" : alignmentName;
            // Example: an alignment named "None" is written as "AlignmentName=", while "Main" is
            // written as "AlignmentName=Main".
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "AlignmentName=" + alignmentName));

            // Store Adhocs
            if (itemXmlData.Adhocs.Count > 0)
            {
                // Each adhoc becomes its own adhoc= string after AlignmentName, in list order, so
                // a block holds 14 key strings plus the adhoc count.
                foreach (var adhocXmlData in itemXmlData.Adhocs)
                {
                    var adhoc = "adhoc=" + adhocXmlData.Adhoc;
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, adhoc));
                }
            }
            return rb;
        }

        // AutoCad QTO Applications - API code for loading Xdata
        private static ResultBuffer LoadAeccUiQTOPayItemFormulaParametersResultBuffer(ItemXmlData itemXmlData)
        {
            // Builds a fixed layout of nine values: the app name, Int16 1, Int16 measSide, the pay
            // item id, Int16 2, a fixed string, Int16 0, a second fixed string and Int16 1; only
            // the pay item id varies by item.
            ResultBuffer rb = new ResultBuffer();
            int measSide = 1;

            // Required Typed Values
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AeccUiQTOPayItemFormulaParameters"));

            // always the same
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 1));

            // description: Item Count: This defines the linear count of items in this assembly row.This should always be 1.
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, measSide));

            // Pay Item # / Line # With Supplement
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, itemXmlData.PayItemId));

            // description: MeasureType: This defines the type of measurement. The list below represents the various types.True Geometry can be 0(None), 1(Length), 2(Area), 3(Volume).
            // OEM has option for "WEIGHT"
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 2));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "LF"));

            // Area Measurement
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 0));
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, "QF"));

            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 1));


            return rb;
        }

        // AutoCad QTO Applications - API code for loading Xdata
        private static ResultBuffer LoadAeccUiQTOEntityPayItemDataResultBuffer(ItemXmlData itemXmlData)
        {
            // Builds three values, the app name, Int16 2 and the item's PayItemId; the appending
            // writer drops the app name and keeps the other two.
            ResultBuffer rb = new ResultBuffer();

            // Required Typed Values
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "AeccUiQTOEntityPayItemData"));
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataInteger16, 2));
            rb.Add(new TypedValue((int)DxfCode.ExtendedDataAsciiString, itemXmlData.PayItemId));

            return rb;
        }
        #endregion
    }
}
