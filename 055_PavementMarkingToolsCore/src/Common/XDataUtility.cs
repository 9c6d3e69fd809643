/*
 * Reads and writes named Xrecords in entity extension dictionaries, and uses them to link drawing
 * objects such as panels, posts, signs, labels and alignments through stored hex handles or
 * assembly names. Most lookups scan model space, filter by DXF class name, check for an Xrecord
 * with ContainsXrecord, and read its values with GetXrecordValues. Every database call runs inside
 * its own open-close transaction on the active database, so helpers can nest inside callers'
 * transactions. Failures are caught, logged, and turned into a neutral result such as an empty
 * string, ObjectId.Null, null or the current time. Further helpers resolve xref graph nodes, erase
 * or rotate block references, find centers and alignment angles, and prune annotation scales.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using PavementMarkingToolsCore;
using System;
using System.Collections.Generic;
using System.Windows.Threading;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace Common
{
    public static class XDataUtility
    {
        #region Internal

        /// <summary>
        /// Opens the id as a Civil alignment to read its name. If the id is not an alignment, the
        /// cast throws and the method logs it and returns an empty string.
        /// </summary>
        internal static string GetAlignmentName(ObjectId id)
        {
            try
            {
                using (Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    Alignment alignment = (Alignment)transaction.GetObject(id, OpenMode.ForRead);
                    string name = alignment.Name;
                    transaction.Commit();
                    return name;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetAlignmentName: " + ex.Message); LoggerUtility.LogEx(ex);
            }

            return string.Empty;
        }
        /// <summary>
        /// Follows the link a sign stores to its alignment and returns that alignment's name, or an
        /// empty string when any step fails.
        /// </summary>
        internal static string GetAlignmentNameFromSign(ObjectId id)
        {
            try
            {
                // A missing "Alignment" Xrecord is an expected case, so it returns quietly here
                // instead of throwing on the indexing below.
                if (!ContainsXrecord(id, "Alignment"))
                    return string.Empty;

                TypedValue[] xrecordArray = GetXrecordValues(id, "Alignment");

                // The first Xrecord value holds the alignment handle as hex text. For example,
                // "2A3F" parses to 10815, which is the handle looked up in the active database.
                Handle alignHandle = new(Convert.ToInt64((xrecordArray[0].Value).ToString(), 16));
                ObjectId alignId = ObjectId.Null;
                Active.Database.TryGetObjectId(alignHandle, out alignId);

                // The stored handle can refer to an alignment that has since been erased, or that
                // never resolved. Both cases return an empty string instead of opening a dead
                // object.
                if (alignId.IsNull || !alignId.IsValid || alignId.IsErased || alignId.IsEffectivelyErased)
                    return string.Empty;

                return GetAlignmentName(alignId);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetAlignmentNameFromSign: " + ex.Message); LoggerUtility.LogEx(ex);
            }

            return string.Empty;
        }
        /// <summary>
        /// Maps an xref block reference to the block table record behind it, going through the
        /// host's xref graph node. It returns ObjectId.Null for a null or invalid id, or when no
        /// node matches.
        /// </summary>
        internal static ObjectId GetXrefBlockTableRecord(ObjectId xrefId)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                if (xrefId.IsNull || !xrefId.IsValid)
                {
                    transaction.Commit();
                    return ObjectId.Null;
                }

                Autodesk.AutoCAD.DatabaseServices.XrefGraphNode xrefNode = GetXrefNode(xrefId);

                if (xrefNode == null)
                {
                    transaction.Commit();
                    return ObjectId.Null;
                }

                // Opens the record with openErased set to true, which checks that the node's
                // record id can be opened. The returned id is the same one the node reported.
                BlockTableRecord btr = (BlockTableRecord)transaction.GetObject(xrefNode.BlockTableRecordId, OpenMode.ForRead, true);
                ObjectId blockId = btr.Id;

                transaction.Commit();
                return blockId;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetXrefBlockTableRecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return ObjectId.Null;
        }
        /// <summary>
        /// Resolves an object inside an attached xref. The xref reference handle is looked up in
        /// the active drawing, and the child handle is looked up in that xref's own database.
        /// </summary>
        internal static ObjectId GetXrefChildId(Handle xrefHandle, Handle childHandle)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                ObjectId xrefId = ObjectId.Null;
                Active.Database.TryGetObjectId(xrefHandle, out xrefId);

                if (xrefId.IsNull || !xrefId.IsValid || xrefId.IsErased || xrefId.IsEffectivelyErased)
                {
                    transaction.Commit();
                    return ObjectId.Null;
                }

                Autodesk.AutoCAD.DatabaseServices.Database xrefDatabase = GetXrefDatabase(xrefId);
                if (xrefDatabase == null)
                {
                    transaction.Commit();
                    return ObjectId.Null;
                }

                ObjectId childId = ObjectId.Null;
                // The child handle belongs to the xref database's handle space, so it must be
                // resolved there and not in the active database.
                xrefDatabase.TryGetObjectId(childHandle, out childId);
                transaction.Commit();
                return childId;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetXrefChildId: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return ObjectId.Null;
        }
        /// <summary>
        /// Thin wrapper returning the database loaded for the matching xref graph node, or null
        /// when there is no node.
        /// </summary>
        internal static Autodesk.AutoCAD.DatabaseServices.Database GetXrefDatabase(ObjectId xrefId)
        {
            try
            {
                Autodesk.AutoCAD.DatabaseServices.XrefGraphNode xrefNode = GetXrefNode(xrefId);

                if (xrefNode == null)
                    return null;

                return xrefNode.Database;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetXrefDatabase: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return null;
        }
        /// <summary>
        /// Finds the xref graph node whose name equals the block reference's block name. Only the
        /// first match is returned, and null comes back when none matches.
        /// </summary>
        internal static Autodesk.AutoCAD.DatabaseServices.XrefGraphNode GetXrefNode(ObjectId xrefId)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                BlockReference ent = (BlockReference)transaction.GetObject(xrefId, OpenMode.ForRead, true);
                // Passing true asks for the xref graph to include ghost nodes. The loop then walks
                // the nodes by index from 0 to NumNodes - 1.
                Autodesk.AutoCAD.DatabaseServices.XrefGraph xrefGraph = Active.Database.GetHostDwgXrefGraph(true);

                for (int i = 0; i < xrefGraph.NumNodes; i++)
                {
                    Autodesk.AutoCAD.DatabaseServices.XrefGraphNode xrefNode = xrefGraph.GetXrefNode(i);
                    if (xrefNode.Name == ent.Name)
                    {
                        transaction.Commit();
                        return xrefNode;
                    }
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetXrefNode: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return null;
        }

        #endregion

        #region Public

        /// <summary>
        /// Collects model-space block references whose "Panel" Xrecord's first value equals
        /// assemblyName. The string comparison is exact and case-sensitive. It returns an empty
        /// list when nothing matches and null when an exception escapes the scan.
        /// </summary>
        public static List<ObjectId> GetAssemblyPanelIds(string assemblyName)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                List<ObjectId> panelIds = new List<ObjectId>();

                using (BlockTable blockTable = (BlockTable)transaction.GetObject(Active.Database.BlockTableId, OpenMode.ForRead))
                using (BlockTableRecord modelSpace = (BlockTableRecord)transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForRead))
                {
                    foreach (ObjectId id in modelSpace)
                    {
                        // Filtering on the DXF class name ("INSERT" for block references) happens
                        // before any object is opened, so other entity types cost no Xrecord
                        // lookups.
                        if (id.ObjectClass.DxfName != "INSERT")
                            continue;

                        if (!ContainsXrecord(id, "Panel"))
                            continue;

                        // GetPanelAssemblyNameXrecord returns an empty string on failure, so a
                        // null assemblyName never matches and an empty assemblyName matches panels
                        // whose name could not be read.
                        if (assemblyName != GetPanelAssemblyNameXrecord(id))
                            continue;

                        panelIds.Add(id);
                    }

                    transaction.Commit();
                    return panelIds;

                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetAssemblyPanelIds: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return null;
        }
        /// <summary>
        /// Same scan as GetAssemblyPanelIds but for "Post" records. It stops at the first matching
        /// reference in model-space iteration order and returns ObjectId.Null when none matches.
        /// </summary>
        public static ObjectId GetAssemblyPostId(string assemblyName)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();
                {
                    using (BlockTable blockTable = (BlockTable)transaction.GetObject(Active.Database.BlockTableId, OpenMode.ForRead))
                    using (BlockTableRecord modelSpace = (BlockTableRecord)transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForRead))
                    {
                        foreach (ObjectId id in modelSpace)
                        {
                            if (id.ObjectClass.DxfName != "INSERT")
                                continue;

                            if (!ContainsXrecord(id, "Post"))
                                continue;

                            if (assemblyName != GetPostAssemblyNameXrecord(id))
                                continue;

                            transaction.Commit();
                            return id;
                        }
                    }
                    {
                        transaction.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetAssemblyPostId: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return ObjectId.Null;
        }
        /// <summary>
        /// Returns the entity's handle, or a default Handle if the id cannot be opened as an
        /// entity.
        /// </summary>
        public static Handle GetHandle(ObjectId id)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Entity entity = (Entity)transaction.GetObject(id, OpenMode.ForRead);
                Handle handle = entity.Handle;

                transaction.Commit();

                return handle;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetHandle: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return new Handle();
        }
        /// <summary>
        /// Reports whether the entity's extension dictionary has an entry under xrecordName. It
        /// answers false when there is no dictionary or the open fails.
        /// </summary>
        public static bool ContainsXrecord(ObjectId id, string xrecordName)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                // openErased is true here and for the dictionary below, so erased entities can
                // still be checked.
                Entity entity = (Entity)transaction.GetObject(id, OpenMode.ForRead, true);
                ObjectId objectId = entity.ExtensionDictionary;

                if (objectId.IsNull || !objectId.IsValid)
                {
                    transaction.Commit();
                    return false;
                }

                DBDictionary dict = (DBDictionary)transaction.GetObject(objectId, OpenMode.ForRead, true);

                if (!dict.Contains(xrecordName))
                {
                    transaction.Commit();
                    return false;
                }

                transaction.Commit();
                return true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.ContainsXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return false;
        }
        /// <summary>
        /// Reverse of GetLabels: reads the hex handle in the label's "Sign" Xrecord and resolves it
        /// in the active database. A label without an extension dictionary or "Sign" entry throws
        /// inside the try and yields ObjectId.Null.
        /// </summary>
        public static ObjectId GetLabelSign(ObjectId labelId)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Label label = (Label)transaction.GetObject(labelId, OpenMode.ForRead);
                ObjectId dict = label.ExtensionDictionary;
                DBDictionary dict1 = (DBDictionary)transaction.GetObject(dict, OpenMode.ForRead);
                Xrecord xrecord = (Xrecord)transaction.GetObject(dict1.GetAt("Sign"), OpenMode.ForRead);
                TypedValue[] values = xrecord.Data.AsArray();
                Handle handle = new(Convert.ToInt64((values[0].Value).ToString(), 16));
                ObjectId id = ObjectId.Null;
                Active.Database.TryGetObjectId(handle, out id);
                transaction.Commit();
                return id;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetLabelSign: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return ObjectId.Null;
        }

        /// <summary>
        /// Turns a stored tick count back into a DateTime. Blank or non-numeric text falls back to
        /// the current local time. A number outside DateTime's tick range makes the constructor
        /// throw, which also ends in DateTime.Now through the catch.
        /// </summary>
        public static DateTime GetDate(string dateString)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(dateString))
                    return DateTime.Now;

                long date = 0;
                if (!long.TryParse(dateString, out date))
                    return DateTime.Now;

                // The long is read as DateTime ticks (100-nanosecond units since 1 January of year
                // 1), with an unspecified Kind.
                return new DateTime(date);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetDate: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return DateTime.Now;
        }
        /// <summary>
        /// Returns the typed values of the named Xrecord, or null when the entity has no extension
        /// dictionary, lacks the entry, or cannot be opened. Callers that index the result directly
        /// rely on their own try/catch when null comes back.
        /// </summary>
        public static TypedValue[] GetXrecordValues(ObjectId entId, string xrecordName)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Entity entity = (Entity)transaction.GetObject(entId, OpenMode.ForRead, true);
                ObjectId objectId = entity.ExtensionDictionary;

                if (objectId.IsNull || !objectId.IsValid)
                {
                    transaction.Commit();
                    return null;
                }

                DBDictionary dict = (DBDictionary)transaction.GetObject(objectId, OpenMode.ForRead);

                if (!dict.Contains(xrecordName))
                {
                    transaction.Commit();
                    return null;
                }

                Xrecord assemblyRecord = (Xrecord)transaction.GetObject(dict.GetAt(xrecordName), OpenMode.ForRead);
                ResultBuffer buffer = assemblyRecord.Data;
                transaction.Commit();
                // The ResultBuffer is converted to an array after Commit. The Data property was
                // already read inside the transaction, so the array does not depend on the Xrecord
                // staying open.
                return buffer.AsArray();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetXrecordValues: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return null;
        }
        /// <summary>
        /// Deletes a named Xrecord from the entity's extension dictionary if it is there. A missing
        /// dictionary or entry is a silent no-op, but it still opens the entity for write.
        /// </summary>
        public static void RemoveXrecord(ObjectId id, string recordName)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Entity entity = (Entity)transaction.GetObject(id, OpenMode.ForWrite);
                ObjectId objectId = entity.ExtensionDictionary;

                if (objectId.IsNull)
                {
                    transaction.Commit();
                    return;
                }

                DBDictionary dict = (DBDictionary)transaction.GetObject(objectId, OpenMode.ForWrite);

                if (!dict.Contains(recordName))
                {
                    transaction.Commit();
                    return;
                }

                // The Xrecord object is erased and its key is removed, so the dictionary has no
                // entry left that points to an erased object.
                Xrecord xrecord = (Xrecord)transaction.GetObject(dict.GetAt(recordName), OpenMode.ForWrite);
                xrecord.Erase();

                dict.Remove(recordName);

                transaction.Commit();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.RemoveXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Convenience overload that copies the values, in order, into a ResultBuffer before
        /// storing them.
        /// </summary>
        internal static void AddXrecord(ObjectId id, string recordName, TypedValue[] values)
        {
            ResultBuffer buffer = new ResultBuffer();
            foreach (TypedValue value in values)
                buffer.Add(value);

            AddXrecord(id, recordName, buffer);
        }

        /// <summary>
        /// Stores buffer under recordName, replacing any existing Xrecord with that name. It
        /// creates the extension dictionary on first use. The entity must be openable for write,
        /// for example not on a locked layer, or the call is logged and nothing is written.
        /// </summary>
        internal static void AddXrecord(ObjectId id, string recordName, ResultBuffer buffer)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Entity entity = (Entity)transaction.GetObject(id, OpenMode.ForWrite);
                ObjectId objectId = entity.ExtensionDictionary;

                DBDictionary dict = null;
                Xrecord xRecord = null;

                if (objectId.IsNull)
                {
                    // CreateExtensionDictionary fills in ExtensionDictionary, so the id is read
                    // again before the new dictionary is opened.
                    entity.CreateExtensionDictionary();
                    objectId = entity.ExtensionDictionary;
                    dict = (DBDictionary)transaction.GetObject(objectId, OpenMode.ForWrite);
                }
                else
                {
                    dict = (DBDictionary)transaction.GetObject(objectId, OpenMode.ForWrite);
                    // An existing record is erased and unkeyed first, so SetAt below always adds a
                    // fresh Xrecord and never overwrites a live one in place.
                    if (dict.Contains(recordName))
                    {
                        xRecord = (Xrecord)transaction.GetObject(dict.GetAt(recordName), OpenMode.ForWrite);
                        xRecord.Erase();
                        dict.Remove(recordName);
                    }
                }

                xRecord = new Xrecord();
                xRecord.Data = buffer;
                // SetAt makes the dictionary the owner and adds the Xrecord to the database.
                // AddNewlyCreatedDBObject then registers it with the transaction so it is closed
                // on Commit.
                dict.SetAt(recordName, xRecord);
                transaction.AddNewlyCreatedDBObject(xRecord, true);
                transaction.Commit();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.AddXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Returns slot 0 of the "Panel" Xrecord, which holds the assembly name that
        /// GetAssemblyPanelIds compares. A missing record or empty data ends in the catch and
        /// returns an empty string.
        /// </summary>
        internal static string GetPanelAssemblyNameXrecord(ObjectId id)
        {
            try
            {
                TypedValue[] values = GetXrecordValues(id, "Panel");
                return (values[0].Value).ToString();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetPanelAssemblyNameXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return string.Empty;
        }
        /// <summary>
        /// Same as the panel version, reading slot 0 of the "Post" Xrecord that GetAssemblyPostId
        /// compares.
        /// </summary>
        internal static string GetPostAssemblyNameXrecord(ObjectId id)
        {
            try
            {
                TypedValue[] values = GetXrecordValues(id, "Post");
                return (values[0].Value).ToString();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetPostAssemblyNameXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return string.Empty;
        }
        /// <summary>
        /// Lists live model-space objects whose DXF class name equals type exactly, for example
        /// "INSERT". Null, invalid and erased ids are skipped before the class check. It returns
        /// null if the scan throws.
        /// </summary>
        internal static List<ObjectId> GetIds(string type)
        {
            try
            {
                using Transaction t = Active.Database.TransactionManager.StartOpenCloseTransaction();

                List<ObjectId> ids = new List<ObjectId>();

                BlockTable bt = (BlockTable)t.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                BlockTableRecord btr = (BlockTableRecord)t.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                foreach (ObjectId objId in btr)
                {
                    if (!objId.IsNull && objId.IsValid && !objId.IsErased && !objId.IsEffectivelyErased)
                    {
                        if (objId.ObjectClass.DxfName == type)
                            ids.Add(objId);
                    }
                }

                t.Commit();

                return ids;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetIds: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return null;
        }

        /// <summary>
        /// Rewrites only slot 0 of an existing "Panel" Xrecord and keeps the remaining values. The
        /// whole array is written back through AddXrecord, which replaces the record. With no
        /// existing record, the indexing throws and nothing is written.
        /// </summary>
        internal static void SetPanelAssemblyNameXrecord(ObjectId id, string assemblyName)
        {
            try
            {
                TypedValue[] values = GetXrecordValues(id, "Panel");
                values[0] = new TypedValue((int)DxfCode.Text, assemblyName);
                AddXrecord(id, "Panel", values);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.SetPanelAssemblyNameXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Same slot-0 rewrite as SetPanelAssemblyNameXrecord, applied to the "PostCombined"
        /// Xrecord.
        /// </summary>
        internal static void SetPostCombinedAssemblyNameXrecord(ObjectId id, string assemblyName)
        {
            try
            {
                TypedValue[] values = GetXrecordValues(id, "PostCombined");
                values[0] = new TypedValue((int)DxfCode.Text, assemblyName);
                AddXrecord(id, "PostCombined", values);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.SetPostAssemblyNameXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Single-id overload that wraps the id in a list.
        /// </summary>
        internal static void RemoveEnt(ObjectId id)
        {
            List<ObjectId> list = new List<ObjectId>();
            list.Add(id);
            RemoveEnt(list);
        }
        /// <summary>
        /// Erases every id within one transaction and commits once after the loop. An id that
        /// cannot be opened as an entity throws, skips the Commit, and gets logged.
        /// </summary>
        internal static void RemoveEnt(List<ObjectId> ids)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();
                foreach (ObjectId id in ids)
                {
                    Entity entity = (Entity)transaction.GetObject(id, OpenMode.ForWrite);
                    entity.Erase();
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.RemoveEnt: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Finds every Civil general note label whose "Sign" Xrecord stores this sign's handle.
        /// Together with GetLabelSign this makes a two-way label-to-sign link. It returns an empty
        /// list both when none match and when the scan fails.
        /// </summary>
        public static List<ObjectId> GetLabels(ObjectId signId)
        {
            try
            {
                using Transaction t = Active.Database.TransactionManager.StartOpenCloseTransaction();

                List<ObjectId> ids = new();

                Entity sign = (Entity)t.GetObject(signId, OpenMode.ForRead);

                BlockTable bt = (BlockTable)t.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                BlockTableRecord btr = (BlockTableRecord)t.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                foreach (ObjectId objIdLabel in btr)
                {
                    if (objIdLabel.ObjectClass.DxfName != "AECC_GENERAL_NOTE_LABEL")
                        continue;

                    Entity label = (Entity)t.GetObject(objIdLabel, OpenMode.ForRead);
                    ObjectId objectId = label.ExtensionDictionary;

                    // Labels without an extension dictionary or a "Sign" entry are skipped and do
                    // not count as errors.
                    if (objectId.IsNull)
                        continue;

                    DBDictionary dict = (DBDictionary)t.GetObject(objectId, OpenMode.ForRead);

                    if (!dict.Contains("Sign"))
                        continue;

                    Xrecord xrecord = (Xrecord)t.GetObject(dict.GetAt("Sign"), OpenMode.ForRead);
                    TypedValue[] values = xrecord.Data.AsArray();

                    Handle handle = new(Convert.ToInt64((values[0].Value).ToString(), 16));

                    // Handles are compared by value. The stored hex text is parsed into a Handle
                    // first, so "2a3f" and "2A3F" both match a sign whose handle is 10815.
                    if (sign.Handle != handle)
                        continue;

                    ids.Add(label.Id);
                }

                t.Commit();

                return ids;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetLabels: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return new List<ObjectId>();
        }

        /// <summary>
        /// Joins slots 7, 8 and 9 of the "Panel" Xrecord with hyphens. For example, values 1, 2 and
        /// "A" give "1-2-A". A record with fewer than ten values throws and yields an empty string.
        /// </summary>
        internal static string GetPanelPositionXrecord(ObjectId id)
        {
            try
            {
                TypedValue[] values = GetXrecordValues(id, "Panel");
                return (values[7].Value).ToString() + "-" + (values[8].Value).ToString() + "-" + (values[9].Value).ToString();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetPanelPositionXrecord: " + ex.Message); LoggerUtility.LogEx(ex);
            }
            return string.Empty;
        }

        /// <summary>
        /// Keeps only the current annotation scale (CANNOSCALE) in db's scale list. It adds a copy
        /// of that scale under its own name if missing, then erases every scale context with a
        /// different name.
        /// </summary>
        internal static void SetScale(Autodesk.AutoCAD.DatabaseServices.Database db)
        {
            try
            {

                ObjectContextManager ocm = db.ObjectContextManager;
                ObjectContextCollection occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES");
                AnnotationScale customScale = new AnnotationScale();
                customScale.DrawingUnits = Active.Database.Cannoscale.DrawingUnits;
                customScale.Name = Active.Database.Cannoscale.Name;
                customScale.PaperUnits = Active.Database.Cannoscale.PaperUnits;
                // The add is skipped when a scale of that name already exists, so running this
                // twice does not create duplicates.
                if (!occ.HasContext(customScale.Name))
                    occ.AddContext(customScale);

                // Ids are gathered first and erased afterwards, so the context collection is not
                // changed while it is being enumerated.
                List<ObjectId> removeIds = new List<ObjectId>();
                foreach (ObjectContext context in occ)
                    if (context.Name != Active.Database.Cannoscale.Name)
                        removeIds.Add(new ObjectId(context.UniqueIdentifier));


                using (Transaction tr = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    foreach (ObjectId id in removeIds)
                    {
                        DBObject obj = tr.GetObject(id, OpenMode.ForWrite);
                        obj.Erase();
                    }

                    tr.Commit();
                }
            }

            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.SetScale: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Single-id overload that wraps the id in a list.
        /// </summary>
        internal static void RotateBlocks(ObjectId blockId, Point3d centerPoint, double angle)
        {
            List<ObjectId> blockIds = new List<ObjectId>();
            blockIds.Add(blockId);
            RotateBlocks(blockIds, centerPoint, angle);
        }
        /// <summary>
        /// Rotates each block reference by angle radians about a Z-parallel axis through
        /// centerPoint. Positive angles turn counterclockwise in plan: with center (0,0,0) and
        /// angle π/2, an insertion point at (1,0,0) moves to (0,1,0). The matrix is built once and
        /// shared by all references.
        /// </summary>
        internal static void RotateBlocks(List<ObjectId> blockIds, Point3d centerPoint, double angle)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Matrix3d matrix = Matrix3d.Rotation(angle, Vector3d.ZAxis, centerPoint);

                foreach (ObjectId blockId in blockIds)
                {
                    // Every id must be a block reference that can be opened for write. Any other
                    // object throws, so the Commit below does not run.
                    BlockReference ent = (BlockReference)transaction.GetObject(blockId, OpenMode.ForWrite);
                    ent.TransformBy(matrix);
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.RotateBlocks: " + ex.Message); LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Single-id overload that wraps the id in a list.
        /// </summary>
        public static Point3d GetCenterPoint(ObjectId id)
        {
            List<ObjectId> list = new List<ObjectId>();
            list.Add(id);
            return GetCenterPoint(list);
        }
        /// <summary>
        /// Returns the XY center of the combined bounding box of the given block references, with Z
        /// forced to 0. For example, extents from (0,0) to (10,4) give (5,2,0).
        /// </summary>
        public static Point3d GetCenterPoint(List<ObjectId> ids)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Extents3d space = new Extents3d();
                bool hasExtents = false;

                foreach (ObjectId id in ids)
                {
                    BlockReference ent = (BlockReference)transaction.GetObject(id, OpenMode.ForRead);

                    // Bounds is null for references without measurable extents, and those are left
                    // out of the union.
                    if (ent.Bounds != null)
                    {
                        // The first usable extents seed the box, and later ones are merged with
                        // AddExtents. Seeding avoids merging into the default Extents3d value.
                        if (hasExtents)
                            space.AddExtents(ent.GeometricExtents);
                        else
                            space = ent.GeometricExtents;
                        hasExtents = true;
                    }
                }

                // When max X is below min X the box is treated as empty, and the default point is
                // returned.
                if (space.MaxPoint.X < space.MinPoint.X)
                    return new Point3d();

                transaction.Commit();

                double x = (space.MaxPoint.X + space.MinPoint.X) / 2;
                double y = (space.MaxPoint.Y + space.MinPoint.Y) / 2;
                return new Point3d(x, y, 0);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetCenterPoint: " + ex.Message); LoggerUtility.LogEx(ex);
            }

            return new Point3d();
        }
        /// <summary>
        /// Gives the plan angle, in radians, that lines a panel or post up across the alignment at
        /// the station nearest centerPoint. The result can be fed directly to RotateBlocks.
        /// </summary>
        public static double GetAlignAngle(ObjectId alignId, bool isPanel, Point3d centerPoint)
        {
            try
            {
                using Transaction transaction = Active.Database.TransactionManager.StartOpenCloseTransaction();

                Alignment alignment = (Alignment)transaction.GetObject(alignId, OpenMode.ForRead);

                double station = 0;
                double offset = 0;
                try
                {
                    // If the point cannot be projected onto the alignment, the exception is
                    // swallowed and station and offset both stay 0.
                    alignment.StationOffset(centerPoint.X, centerPoint.Y, ref station, ref offset);
                }
                catch { }

                // Subtracting StartingStation turns a station into a distance along the alignment.
                // For example, station 1250 on an alignment starting at 1000 gives a point 250
                // units from the start.
                Point3d pt = alignment.GetPointAtDist(station - alignment.StartingStation);

                Vector3d d = alignment.GetFirstDerivative(pt);
                Vector3d n = d.GetPerpendicularVector();
                // The angle of the perpendicular to the tangent at that point, taken with Atan2,
                // gives panels a direction across the alignment.
                double angle = Math.Atan2(n.Y, n.X);

                // Posts use the angle turned back by a quarter turn (π/2). If the perpendicular
                // points at π/2, a post gets 0.
                if (!isPanel)
                    angle -= Math.PI / 2;

                // Points on the positive-offset side get a half turn added, so the same block is
                // flipped to face the other way. For example, a post angle of 0 becomes π.
                if (offset > 0)
                    angle += Math.PI;

                transaction.Commit();

                return angle;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Common.Drawing.XDataUtility.GetAlignAngle: " + ex.Message); LoggerUtility.LogEx(ex);
            }

            return 0;
        }

        #endregion
        #region Fields

        static DispatcherTimer timerMessage = new DispatcherTimer();

        #endregion
    }
}
