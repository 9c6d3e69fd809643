/*
 * Converts sign data on the active drawing's model-space entities from older storage into named
 * Xrecords written through PeltelinSigns. Upgrade2016 first collects block references, lines and
 * general note labels, then passes each block to UpgradeBlock, each line to UpgradeLineConnector
 * and each label to UpgradeSign. For a block, ";;"-separated xdata becomes a Panel or Post
 * Xrecord, then the Alignment and Connector records are rewritten. The connector, alignment and
 * sign steps replace stored object ids with handles, or drop records whose target is gone. Every
 * method catches and logs its own exceptions, so one bad entity does not stop the loops over the
 * rest.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Civil = Autodesk.Civil.DatabaseServices;

namespace BelneVel;

internal static class Upgrade
{
    #region methods - internal

    internal static void Upgrade2016()
    {
        try
        {
            List<ObjectId> blockIds = [], lineIds = [], labelIds = [];

            // If GetIds fails part way, it logs the error and returns with whatever ids it had
            // already added, and the upgrade then runs on that partial set.
            GetIds(ref blockIds, ref lineIds, ref labelIds);

            foreach (ObjectId blockId in blockIds)
                UpgradeBlock(blockId);
            
            foreach (ObjectId lineId in lineIds)
                UpgradeLineConnector(lineId);
            
            foreach (ObjectId labelId in labelIds)
                UpgradeSign(labelId);
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - Upgrade2016: {err.Message}");
        }
    }
        
    #endregion

    #region methods - private
	
    /// <summary>
    /// A block counts as a panel when field 15 equals "panel" in any case, otherwise as a post when
    /// field 11 equals "post"; the length checks keep those indexes in range. A panel whose field 0
    /// parses as an integer is read in the 2016 layout, and anything else in the 2017 layout. A
    /// block with blank xdata returns at once, but every other block goes on to the alignment and
    /// connector upgrades, whether it is a panel, a post or neither.
    /// </summary>
    internal static void UpgradeBlock(ObjectId id)
    {
        try
        {
            string xdata = GetXData(id);

            if (string.IsNullOrWhiteSpace(xdata))
            {
                return;
            }

            // StringSplitOptions.None keeps empty fields, so each value stays at its fixed
            // position even when it is blank.
            var xdata_parsed = xdata.Split(new[] { ";;" }, StringSplitOptions.None);

            if (xdata_parsed.Length > 15 && xdata_parsed[15].ToLower() == "panel")
            {
                int isOld;
                if (int.TryParse(xdata_parsed[0], out isOld))
                {
                    Upgrade2016PanelXData(id, xdata_parsed);
                }
                else
                {
                    Upgrade2017PanelXData(id, xdata_parsed);
                }

                // A non-null read-back shows the Panel record was written. A conversion that threw
                // and was only logged leaves it null, so the old xdata stays in place.
                if (PeltelinSigns.GetXrecordValues(id, "Panel") != null)
                    ClearXData(id);
            }
            else if (xdata_parsed.Length > 11 && xdata_parsed[11].ToLower() == "post")
            {
                Upgrade2016_2017PostXData(id, xdata_parsed);

                if (PeltelinSigns.GetXrecordValues(id, "Post") != null)
                    ClearXData(id);
            }

            UpgradeBlockAlignment(id);
            UpgradeBlockConnector(id);
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - Upgrade2016Block: {err.Message}");
        }
    }
	
    /// <summary>
    /// Builds the Panel record from field 14, the roadway name, fields 1 to 5 and the reflect flag,
    /// followed by the fixed tail. A parse failure throws before AddXrecord is reached, so no
    /// record is written and the error is only logged.
    /// </summary>
    internal static void Upgrade2016PanelXData(ObjectId id, string[] xdata_parsed)
    {
        try
        {
            // Field 0 holds a numeric roadway code: "1" maps to Conventional, "2" to Expressway,
            // "3" to Freeway, and any other text to Minimum.
            string roadwayType = string.Empty;
            if (xdata_parsed[0] == "1")
                roadwayType = "Conventional";
            else if (xdata_parsed[0] == "2")
                roadwayType = "Expressway";
            else if (xdata_parsed[0] == "3")
                roadwayType = "Freeway";
            else
                roadwayType = "Minimum";

            // A leading 'F' in field 13 gives true and any other first character gives false. An
            // empty field throws on the index.
            var reflect = xdata_parsed[13];
            var refl = true;
            if (reflect[0] == 'F')
                refl = true;
            else
                refl = false;

            // The first two characters are dropped and the rest is split at '-'. For example,
            // "F-24-36" becomes "24-36", giving height 24 and width 36. If there is no '-',
            // IndexOf returns -1 and Substring throws.
            reflect = reflect.Substring(2);
            int height = int.Parse(reflect.Substring(0, reflect.IndexOf('-')));
            reflect = reflect.Substring(reflect.IndexOf('-') + 1);
            int width = int.Parse(reflect);

            ResultBuffer rb = new ResultBuffer();
            rb.Add(new TypedValue(1, xdata_parsed[14]));
            rb.Add(new TypedValue(1, roadwayType));
            rb.Add(new TypedValue(1, xdata_parsed[1]));
            rb.Add(new TypedValue(1, xdata_parsed[2]));
            rb.Add(new TypedValue(1, xdata_parsed[3]));
            rb.Add(new TypedValue(1, xdata_parsed[4]));
            rb.Add(new TypedValue(1, xdata_parsed[5]));
            rb.Add(new TypedValue(290, refl));
            // The panel reader takes 13 values: 7 front, 8 row, 9 column, 10 creation ticks, 11 pay name,
            // 12 pay item; the old data has no place on the grid, so the panel goes to F(0,0).
            rb.Add(new TypedValue(90, 0));
            rb.Add(new TypedValue(90, 0));
            // The creation ticks record the moment of the upgrade, not when the panel was first
            // made.
            rb.Add(new TypedValue(1, DateTime.Now.Ticks.ToString()));
            rb.Add(new TypedValue(1, string.Empty));
            rb.Add(new TypedValue(1, string.Empty));

            PeltelinSigns.AddXrecord(id, "Panel", rb);
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - Upgrade2016PanelXData: {err.Message}");
        }
    }

    /// <summary>
    /// Copies field 1, then field 10, then fields 2 to 6 into the Post record, in that order.
    /// UpgradeBlock calls this for every post without telling 2016 and 2017 data apart.
    /// </summary>
    internal static void Upgrade2016_2017PostXData(ObjectId id, string[] xdata_parsed)
    {
        try
        {
            ResultBuffer rb = new ResultBuffer();
            rb.Add(new TypedValue(1, xdata_parsed[1]));
            rb.Add(new TypedValue(1, xdata_parsed[10]));
            rb.Add(new TypedValue(1, xdata_parsed[2]));
            rb.Add(new TypedValue(1, xdata_parsed[3]));
            rb.Add(new TypedValue(1, xdata_parsed[4]));
            rb.Add(new TypedValue(1, xdata_parsed[5]));
            rb.Add(new TypedValue(1, xdata_parsed[6]));
            long longObjectId = 0;
            // Field 12 is stored as a 64-bit integer under type code 160. When it is not a number,
            // TryParse leaves 0 and the record is still written.
            long.TryParse(xdata_parsed[12], out longObjectId);
            rb.Add(new TypedValue(160, longObjectId));

            PeltelinSigns.AddXrecord(id, "Post", rb);
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - Upgrade2016_2017PostXData: {err.Message}");
        }
    }

    /// <summary>
    /// Rewrites a block's Alignment record from an object id to a handle. When the id is live, the
    /// record is replaced by the single handle (type 5) of the alignment, which drops the first
    /// value. When the id is null, invalid or erased, the record is erased and its key removed. If
    /// the id points to something other than an Alignment, the cast throws and the transaction ends
    /// without commit, so nothing changes.
    /// </summary>
    internal static void UpgradeBlockAlignment(ObjectId id)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                BlockReference blockReference = (BlockReference)ts.GetObject(id, OpenMode.ForWrite);

                ObjectId extensionDictionaryId = blockReference.ExtensionDictionary;
                if (extensionDictionaryId.IsNull || !extensionDictionaryId.IsValid || extensionDictionaryId.IsErased || extensionDictionaryId.IsEffectivelyErased)
                {
                    ts.Commit();
                    return;
                }

                DBDictionary extensionDictionary = (DBDictionary)ts.GetObject(extensionDictionaryId, OpenMode.ForWrite);
                if (!extensionDictionary.Contains("Alignment"))
                {
                    ts.Commit();
                    return;
                }

                Xrecord alignmentElementRecord = (Xrecord)ts.GetObject(extensionDictionary.GetAt("Alignment"), OpenMode.ForWrite);

                TypedValue[] data = alignmentElementRecord.Data.AsArray();
                // Only a record of exactly two values with an object id (type 330) second is
                // converted. A converted record holds one handle, so this length check makes a
                // second run leave it alone.
                if (data == null || data.Length != 2)
                {
                    ts.Commit();
                    return;
                }

                if (data[1].TypeCode != 330)
                {
                    ts.Commit();
                    return;
                }

                ObjectId objectId = (ObjectId)data[1].Value;
                if (!objectId.IsNull && objectId.IsValid && !objectId.IsErased && !objectId.IsEffectivelyErased)
                {
                    // The alignment is opened only to read its handle.
                    Civil.Alignment alignment = (Civil.Alignment)ts.GetObject(objectId, OpenMode.ForRead);

                    ResultBuffer rb = new ResultBuffer();
                    rb.Add(new TypedValue(5, alignment.Handle));
                    alignmentElementRecord.Data = rb;
                }
                else
                {
                    alignmentElementRecord.Erase();
                    extensionDictionary.Remove("Alignment");
                }

                ts.Commit();
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - UpgradeBlockAlignment: {err.Message}");
        }
    }

    /// <summary>
    /// Converts a block's Connector record of two values: a kind, exactly "panel" or "post" in
    /// lower case, and an object id of type 330. Objects are only read here. A live target is
    /// rewritten through AddXrecord as its handle alone, without the kind value, and a dead target
    /// has the record removed through RemoveXrecord.
    /// </summary>
    internal static void UpgradeBlockConnector(ObjectId id)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                BlockReference blockReference = (BlockReference)ts.GetObject(id, OpenMode.ForRead);

                ObjectId extensionDictionaryId = blockReference.ExtensionDictionary;
                if (extensionDictionaryId.IsNull || !extensionDictionaryId.IsValid || extensionDictionaryId.IsErased || extensionDictionaryId.IsEffectivelyErased)
                {
                    ts.Commit();
                    return;
                }

                DBDictionary extensionDictionary = (DBDictionary)ts.GetObject(extensionDictionaryId, OpenMode.ForRead);
                if (!extensionDictionary.Contains("Connector"))
                {
                    ts.Commit();
                    return;
                }

                Xrecord connectorRecord = (Xrecord)ts.GetObject(extensionDictionary.GetAt("Connector"), OpenMode.ForRead);

                TypedValue[] data = connectorRecord.Data.AsArray();
                if (data == null || data.Length != 2)
                {
                    ts.Commit();
                    return;
                }

                // A first value of another type makes the string cast throw, which is caught and
                // logged. A converted record has a single value and already fails the length check
                // above.
                if ((string)data[0].Value != "panel" && (string)data[0].Value != "post")
                {
                    ts.Commit();
                    return;
                }

                if (data[1].TypeCode != 330)
                {
                    ts.Commit();
                    return;
                }

                ObjectId objectId = (ObjectId)data[1].Value;
                if (!objectId.IsNull && objectId.IsValid && !objectId.IsErased && !objectId.IsEffectivelyErased)
                {
                    ResultBuffer rb = new ResultBuffer();
                    rb.Add(new TypedValue(5, PeltelinSigns.GetHandle(objectId)));
                    PeltelinSigns.AddXrecord(id, "Connector", rb);
                }
                else
                    PeltelinSigns.RemoveXrecord(id, "Connector");

                ts.Commit();
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - UpgradeBlockConnector: {err.Message}");
        }
    }

    /// <summary>
    /// A line's Connector record must hold three values: "connector", then the panel id and the
    /// post id, both of type 330. If either id is dead, the whole record is removed.
    /// </summary>
    internal static void UpgradeLineConnector(ObjectId id)
    {
        try
        {
            TypedValue[] data = PeltelinSigns.GetXrecordValues(id, "Connector");
            if (data == null || data.Length != 3)
            {
                return;
            }

            if ((string)data[0].Value != "connector")
            {
                return;
            }

            if (data[1].TypeCode != 330 || data[2].TypeCode != 330)
            {
                return;
            }

            ObjectId panelId = (ObjectId)data[1].Value;
            ObjectId postId = (ObjectId)data[2].Value;

            if (!postId.IsNull && postId.IsValid && !postId.IsErased && !postId.IsEffectivelyErased &&
                !panelId.IsNull && panelId.IsValid && !panelId.IsErased && !panelId.IsEffectivelyErased)
            {
                ResultBuffer rb = new ResultBuffer();
                // The new record has four handle-typed values: null, the panel handle, null, the
                // post handle. With four values it fails the length check on any later run.
                rb.Add(new TypedValue(5, null));
                rb.Add(new TypedValue(5, PeltelinSigns.GetHandle(panelId)));
                rb.Add(new TypedValue(5, null));
                rb.Add(new TypedValue(5, PeltelinSigns.GetHandle(postId)));
                PeltelinSigns.AddXrecord(id, "Connector", rb);
            }
            else
                PeltelinSigns.RemoveXrecord(id, "Connector");
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - UpgradeLineConnector: {err.Message}");
        }
    }

    /// <summary>
    /// Converts a general note label's Sign record, which must hold exactly one object id of type
    /// 330, into the handle of the referenced block. A live target becomes its handle. A null,
    /// invalid or erased target has the record erased and its key removed. A converted record holds
    /// a type 5 handle, so the type check skips it later.
    /// </summary>
    internal static void UpgradeSign(ObjectId id)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                Civil.NoteLabel label = (Civil.NoteLabel)ts.GetObject(id, OpenMode.ForRead);

                ObjectId extensionDictionaryId = label.ExtensionDictionary;
                if (extensionDictionaryId == ObjectId.Null)
                {
                    ts.Commit();
                    return;
                }

                DBDictionary extensionDictionary = (DBDictionary)ts.GetObject(extensionDictionaryId, OpenMode.ForRead);
                if (!extensionDictionary.Contains("Sign"))
                {
                    ts.Commit();
                    return;
                }

                Xrecord signRecord = (Xrecord)ts.GetObject(extensionDictionary.GetAt("Sign"), OpenMode.ForRead);

                TypedValue[] data = signRecord.Data.AsArray();
                if (data == null || data.Length != 1)
                {
                    ts.Commit();
                    return;
                }

                if (data[0].TypeCode != 330)
                {
                    ts.Commit();
                    return;
                }

                // The label, the dictionary and the record are checked while open for read, and
                // are reopened for write only once a change is due.
                label = (Civil.NoteLabel)ts.GetObject(id, OpenMode.ForWrite);
                extensionDictionary = (DBDictionary)ts.GetObject(extensionDictionaryId, OpenMode.ForWrite);
                signRecord = (Xrecord)ts.GetObject(extensionDictionary.GetAt("Sign"), OpenMode.ForWrite);

                ObjectId objectId = (ObjectId)data[0].Value;
                if (!objectId.IsNull && objectId.IsValid && !objectId.IsErased && !objectId.IsEffectivelyErased)
                {
                    // If the target is not a block reference, the cast throws and nothing is
                    // committed.
                    BlockReference block = (BlockReference)ts.GetObject(objectId, OpenMode.ForRead);

                    ResultBuffer rb = new ResultBuffer();
                    rb.Add(new TypedValue(5, block.Handle));
                    signRecord.Data = rb;
                }
                else
                {
                    signRecord.Erase();
                    extensionDictionary.Remove("Sign");
                }

                ts.Commit();
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - UpgradeSign: {err.Message}");
        }
    }

    /// <summary>
    /// Builds the same Panel record as the 2016 conversion, except that field 0 is copied as text
    /// instead of being mapped from a number.
    /// </summary>
    internal static void Upgrade2017PanelXData(ObjectId id, string[] xdata_parsed)
    {
        try
        {
            var reflect = xdata_parsed[13];
            var refl = true;
            if (reflect[0] == 'F')
                refl = true;
            else
                refl = false;

            // The size sits in a parenthesised pair. For example, "F:(24,36)" loses two characters
            // and the '(' to give "24,36)", then height is 24 up to the comma and width is 36 up
            // to ')'. A missing separator makes IndexOf return -1 and Substring throw, so no
            // record is written.
            reflect = reflect.Substring(2).TrimStart('(');
            int height = int.Parse(reflect.Substring(0, reflect.IndexOf(',')));
            reflect = reflect.Substring(reflect.IndexOf(',') + 1);
            int width = int.Parse(reflect.Substring(0, reflect.IndexOf(')')));

            ResultBuffer rb = new ResultBuffer();
            rb.Add(new TypedValue(1, xdata_parsed[14]));
            rb.Add(new TypedValue(1, xdata_parsed[0]));
            rb.Add(new TypedValue(1, xdata_parsed[1]));
            rb.Add(new TypedValue(1, xdata_parsed[2]));
            rb.Add(new TypedValue(1, xdata_parsed[3]));
            rb.Add(new TypedValue(1, xdata_parsed[4]));
            rb.Add(new TypedValue(1, xdata_parsed[5]));
            rb.Add(new TypedValue(290, refl));
            // The panel reader takes 13 values: 7 front, 8 row, 9 column, 10 creation ticks, 11 pay name,
            // 12 pay item; the old data has no place on the grid, so the panel goes to F(0,0).
            rb.Add(new TypedValue(90, 0));
            rb.Add(new TypedValue(90, 0));
            rb.Add(new TypedValue(1, DateTime.Now.Ticks.ToString()));
            rb.Add(new TypedValue(1, string.Empty));
            rb.Add(new TypedValue(1, string.Empty));

            PeltelinSigns.AddXrecord(id, "Panel", rb);

        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - Upgrade2017PanelXData: {err.Message}");
        }
    }

    /// <summary>
    /// Walks every entity in model space and sorts ids by DXF class name: INSERT goes to blocks,
    /// LINE to lines and AECC_GENERAL_NOTE_LABEL to labels. All other entities are ignored.
    /// </summary>
    private static void GetIds(ref List<ObjectId> blockIds, ref List<ObjectId> lineIds, ref List<ObjectId> labelIds)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                BlockTable blkTable = (BlockTable)ts.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                BlockTableRecord blkPaperSpace = (BlockTableRecord)ts.GetObject(blkTable[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                foreach (ObjectId id in blkPaperSpace)
                {
                    if (id.IsNull || !id.IsValid || id.IsErased || id.IsEffectivelyErased)
                    {
                        continue;
                    }

                    // The class is read from the id itself, so no entity is opened just to sort
                    // it.
                    if (id.ObjectClass.DxfName == "INSERT")
                        blockIds.Add(id);
                    else if (id.ObjectClass.DxfName == "LINE")
                        lineIds.Add(id);
                    else if (id.ObjectClass.DxfName == "AECC_GENERAL_NOTE_LABEL")
                        labelIds.Add(id);
                }

                ts.Commit();
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Upgrade - GetIds: {err.Message}");
        }
    }

    /// <summary>
    /// Opens the entity for read and returns the value from the Entity overload. On any failure it
    /// logs and returns an empty string, and an id that is not an entity fails the cast the same
    /// way.
    /// </summary>
    public static string GetXData(ObjectId id)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                Entity ent = (Entity)ts.GetObject(id, OpenMode.ForRead);

                string value = GetXData(ent);

                ts.Commit();

                return value;
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Commons - GetXData: {err.Message}");
        }

        return string.Empty;
    }

    /// <summary>
    /// Returns the xdata value that follows the "peltelin.signs" app name, or empty when there is
    /// none.
    /// </summary>
    public static string GetXData(Entity ent)
    {
        try
        {
            string prevString = string.Empty;

            ResultBuffer rb = ent.XData;
            if (rb == null)
            {
                return string.Empty;
            }

            // Only the first item after the first "peltelin.signs" match is returned, as text. If
            // the name is the last item or is absent, the result stays empty. An item with a null
            // Value met during the walk throws on ToString, and the method then returns null
            // instead of empty; the blank check in UpgradeBlock treats both the same.
            bool marker = false;
            foreach (TypedValue item in rb)
            {
                if (marker)
                {
                    prevString = item.Value.ToString();
                    break;
                }

                if (item.Value.ToString() == "peltelin.signs")
                    marker = true;
            }
            rb.Dispose();
            
            return prevString;
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Commons - GetXData: {err.Message}");
        }

        return null;
    }

    /// <summary>
    /// An entity with no xdata returns before commit, so nothing changes.
    /// </summary>
    public static void ClearXData(ObjectId id)
    {
        try
        {
            using (Transaction ts = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                Entity ent = (Entity)ts.GetObject(id, OpenMode.ForWrite);

                ResultBuffer rb = ent.XData;
                if (rb == null)
                    return;

                // A buffer holding only the application name (type 1001) removes that
                // application's xdata and leaves other applications' entries in place.
                ent.XData = new ResultBuffer(new TypedValue(1001, "peltelin.signs"));

                ts.Commit();
            }
        }
        catch (Exception err)
        {
            LoggerUtility.Log($"Commons - GetXData: {err.Message}");
        }
	}
	
    #endregion

}
