/*
 * Builds and inspects Block descriptors for pay-item block placement. BuildPIBlock,
 * CreateCustomBlock and CreateEmptyBlock fill a Block from a PayItem, from a library path or from
 * defaults, and FillComboList uses them to list the pay items of a block's category. Library
 * drawings are opened as side databases, either to list their block names or to find blocks with
 * non-constant attribute definitions; the attribute results are cached per full path under a lock.
 * In the active drawing, xdata under the PeltelinEMX application name is parsed as key=value
 * strings, and FindAllBlocksInDrawing rebuilds Block objects from the references that share a
 * GroupNumber.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Concurrent;
using System.IO;
using System.Windows;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using PlaceBlockGroupCore;

namespace Common
{
    public static class BlockUtility
    {
        /// <summary>
        /// Replaced with a new collection on each GetBlocksCollectionFromLibrary call, so code
        /// holding an earlier instance does not see later results.
        /// </summary>
        public static ObservableCollection<string> BlockNames { get; set; } = new ObservableCollection<string>();

        /// <summary>
        /// Application name whose xdata GetXDataValues reads; references without xdata under this
        /// name yield empty dictionaries.
        /// </summary>
        public static string PeltelinEMX { get { return "PELTELINEntityManager"; } }
        public static string AECPayItemFormula { get { return "AeccUiQTOPayItemFormulaParameters"; } }
        public static string AECPayItemData { get { return "AeccUiQTOEntityPayItemData"; } }
        /// <summary>
        /// Read from the user settings on every access, so it always reflects the latest saved
        /// alignment choice.
        /// </summary>
        public static string AlignmentNameFromUI { get { return PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment; } }

        /// <summary>
        /// Converts a PayItem class into a Block class.
        /// Used for standard PayItem blocks.
        /// </summary>
        public static Block BuildPIBlock(PayItem payItem, string position)
        {
            // A null pay item throws; a pay item with no block name is logged and yields null,
            // which FillComboList skips.
            if (payItem == null) { throw new ArgumentException("PayItem is null. Required for this function."); }
            if (string.IsNullOrWhiteSpace(payItem.attributes.Block))
            {
                LoggerUtility.Log("\nPayItem " + payItem.attributes.Id + ": payItem.attributes.Block is empty. Cannot create block.");
                return null;
            }

            // Starting from the empty defaults means fields not set below keep CreateEmptyBlock's
            // values: Position as passed, Spacing and Offset "0.0", IsStandardBlock true.
            Block block = CreateEmptyBlock(position);
            block.payitem = payItem;
            block.Name = payItem.attributes.Block;
            block.Description = payItem.attributes.Description;
            block.Id = payItem.attributes.Id;
            block.Layer = payItem.attributes.Layer;
            block.LibraryFileName = payItem.attributes.BlockLibrary;
            // BlockLibrary is joined to the state kit blocks folder, e.g. "signs.dwg" becomes that
            // folder plus "signs.dwg"; a null BlockLibrary makes Path.Combine throw.
            block.LibraryFilePath = Path.Combine(Program.GetStateKitBlocksFolder, payItem.attributes.BlockLibrary);
            block.UnitOfMeasure = PayItemDBUtility.GetUnitOfMeasureFromAECMerge(payItem.attributes.Id);
            // When no category is found for the pay item, CategoryPath is the empty string.
            block.CategoryPath = getCategory(payItem)?.Description ?? string.Empty;
            double scale;
            // A missing or unparsable BlockScale falls back to 1.0, so "2.5" gives a uniform
            // Scale3d(2.5) and "abc" gives Scale3d(1.0).
            scale = double.TryParse(payItem.attributes.BlockScale, out scale) ? scale : 1.0;
            block.Scale = new Scale3d(scale);

            return block;
        }

        /// <summary>
        /// Both overloads defer to the shared pay item database, and callers treat a null result as
        /// "no category".
        /// </summary>
        public static Category getCategory(PayItem payitem) => PayItemDBUtility.pid.FindCategoryFromPayItem(payitem);
        public static Category getCategory(Block block) => PayItemDBUtility.pid.FindCategoryFromBlock(block);

        /// <summary>
        /// Rebuilds the list in place. The first entry is an empty placeholder block, followed by
        /// one Block per pay item in the selected block's category; pay items without a block name
        /// are skipped. If no category is found, only the placeholder remains.
        /// </summary>
        public static void FillComboList(Block SelectedBlock, ObservableCollection<Block> comboCollection, string position)
        {
            comboCollection.Clear();
            comboCollection.Add(CreateEmptyBlock(position));

            Category category = getCategory(SelectedBlock);
            if (category == null) { return; }

            foreach (var child in category.PayItems)
            {
                Block BlkPayItem = BuildPIBlock(child, position);
                if (BlkPayItem == null) { continue; }

                comboCollection.Add(BlkPayItem);
            }
        }

        /// <summary>
        /// Custom blocks carry no pay item data, and LibraryFileName is taken from the path, so a
        /// path ending in signs.dwg gives "signs.dwg".
        /// </summary>
        public static Block CreateCustomBlock(string libraryPath, string blockname, string position)
        {
            Block block = CreateEmptyBlock(position);
            block.Name = blockname;
            block.LibraryFileName = Path.GetFileName(libraryPath);
            block.LibraryFilePath = libraryPath;
            
            return block;
        }

        /// <summary>
        /// Every string field is non-null and payitem has an Attributes instance, so later code can
        /// read them without null checks; IsBlockDrawable still rejects this block because its Name
        /// is empty.
        /// </summary>
        public static Block CreateEmptyBlock(string position)
        {
            Block emptyBlock = new Block
            {
                payitem = new PayItem() { attributes = new Attributes() },
                Name = string.Empty,
                Description = string.Empty,
                Id = string.Empty,
                UnitOfMeasure = string.Empty,
                CategoryPath = string.Empty,
                Layer = string.Empty,
                LibraryFileName = string.Empty,
                LibraryFilePath = string.Empty,
                Scale = new Scale3d(1.0),
                IsStandardBlock = true,
                Position = position,
                Spacing = "0.0",
                Offset = "0.0",
                GroupNameForXData = string.Empty,
                AlignmentForXData = string.Empty,
                Field = string.Empty
            };

            return emptyBlock;
        }

        /// <summary>
        /// Lists the named block definitions of a library drawing and also stores the result in
        /// BlockNames; a blank path returns an empty collection without opening any file.
        /// </summary>
        public static ObservableCollection<string> GetBlocksCollectionFromLibrary(string blockLibraryPath)
        {
            BlockNames = new ObservableCollection<string>();

            LoggerUtility.Log("PBG [BuildListBoxCollection]: Init");
            if (string.IsNullOrWhiteSpace(blockLibraryPath)) return BlockNames;

            // Database(false, true) creates an empty database with no document, so the library is
            // read without opening it in the editor.
            using (Database db = new Database(false, true))
            {
                db.ReadDwgFile(blockLibraryPath, FileShare.Read, true, "");
                using (Transaction tr = db.TransactionManager.StartOpenCloseTransaction())
                {
                    BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForWrite);
                    foreach (ObjectId btrId in bt)
                    {
                        using (BlockTableRecord btr = (BlockTableRecord)tr.GetObject(btrId, OpenMode.ForRead))
                        {
                            // Skip anonymous and layout blocks - not real named blocks
                            if (btr.Name.StartsWith("*")) { continue; }
                            BlockNames.Add(btr.Name);
                        }
                    }
                }
            }
            return BlockNames;
        }

        /// <summary>
        /// Checks only that both arguments are non-blank, that the file exists and that the path is
        /// not a .cel library; it does not check whether the block is defined in the file.
        /// </summary>
        public static bool IsBlockDWGValid(string blockName, string blockLibraryPath)
        {
            if (string.IsNullOrWhiteSpace(blockName) || string.IsNullOrWhiteSpace(blockLibraryPath) || !File.Exists(blockLibraryPath))
            {
                return false;
            }
            else if (blockLibraryPath.ToLower().Contains(".cel"))
            {
                // .cel libraries cannot be read here, so they are treated as having no attribute references.
                return false;
            }
            return true;
        }

        // Opening a block library is expensive, so the result is cached per library.
        public static Visibility HasAttributeReferencesByBlockName(string blockName, string blockLibraryPath)
        {
            // Invalid input returns Collapsed without reading the library or touching the cache.
            if (!IsBlockDWGValid(blockName, blockLibraryPath))
            {
                return Visibility.Collapsed;
            }

            // Normalizing to the full path lets relative and absolute forms of the same file share
            // one cache entry; the dictionary also ignores case.
            var libraryPath = Path.GetFullPath(blockLibraryPath);
            // The lock covers the cache miss as well, so two callers asking for the same uncached
            // library open it only once; all lookups are serialized through it.
            lock (AttributeBlockCacheLock)
            {
                // Once stored, a library's set is never refreshed, so edits to that file after the
                // first read are not seen.
                if (!AttributeBlockNamesByLibraryPath.TryGetValue(libraryPath, out var cachedBlockNames))
                {
                    cachedBlockNames = ReadBlockNamesWithAttributes(libraryPath);
                    AttributeBlockNamesByLibraryPath[libraryPath] = cachedBlockNames;
                }

                // The set compares names with OrdinalIgnoreCase, so "Sign" and "SIGN" give the
                // same answer.
                return cachedBlockNames.Contains(blockName) ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Returns the names of block definitions that contain at least one non-constant attribute
        /// definition, since constant attributes hold fixed values. The scan of each definition
        /// stops at the first match.
        /// </summary>
        private static HashSet<string> ReadBlockNamesWithAttributes(string blockLibraryPath)
        {
            var namesWithAttributes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using (Database db = new Database(false, true))
            {
                // The file is opened for reading while still allowing other readers.
                db.ReadDwgFile(blockLibraryPath, FileOpenMode.OpenForReadAndReadShare, true, null);
                using (var tr = db.TransactionManager.StartOpenCloseTransaction())
                {
                    var bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                    foreach (ObjectId btrId in bt)
                    {
                        var btr = (BlockTableRecord)tr.GetObject(btrId, OpenMode.ForRead);
                        foreach (ObjectId entId in btr)
                        {
                            if (entId.IsNull || entId.IsErased)
                            {
                                continue;
                            }

                            // Passing false skips erased objects, and the cast yields null for
                            // entities that are not attribute definitions.
                            var attDef = tr.GetObject(entId, OpenMode.ForRead, false) as AttributeDefinition;
                            if (attDef != null && !attDef.Constant)
                            {
                                namesWithAttributes.Add(btr.Name);
                                break;
                            }
                        }
                    }

                    return namesWithAttributes;
                }
            }
        }

        /// <summary>
        /// For each non-constant attribute definition, appends a new AttributeReference carrying
        /// fieldText to the reference and registers it with tr. The reference must already be in
        /// the database and open for write in tr. Blank text adds no attributes at all.
        /// </summary>
        public static void SetBlockAttributeText(Transaction tr, BlockTableRecord blockDefinition, BlockReference blockReference, string fieldText)
        {
            if (string.IsNullOrWhiteSpace(fieldText)) { return; }

            // Create and transform attributes
            foreach (ObjectId id in blockDefinition)
            {
                // The class test rejects non-attribute entities from the ObjectId alone, without
                // opening them.
                if (!id.ObjectClass.IsDerivedFrom(RXObject.GetClass(typeof(AttributeDefinition)))) { continue; }

                AttributeDefinition attDef = tr.GetObject(id, OpenMode.ForRead) as AttributeDefinition;
                if (attDef == null || attDef.Constant) { continue; }

                using (AttributeReference attRef = new AttributeReference())
                {
                    // Copies tag, height and position from the definition, transformed by the
                    // reference's BlockTransform, so the text follows the reference's rotation and
                    // scale.
                    attRef.SetAttributeFromBlock(attDef, blockReference.BlockTransform);
                    attRef.TextString = fieldText;
                    blockReference.AttributeCollection.AppendAttribute(attRef);
                    tr.AddNewlyCreatedDBObject(attRef, true);
                }
            }
        }

        /// <summary>
        /// Returns false and leaves point at the origin for a null id, an object that is not a
        /// BlockReference, or any exception, which is logged.
        /// </summary>
        public static bool GetInsertionPoint(ObjectId blockReferenceId, out Point3d point)
        {
            point = default;
            if (blockReferenceId.IsNull) { return false; }

            try
            {
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockReference blockReference = tr.GetObject(blockReferenceId, OpenMode.ForRead) as BlockReference;
                    if (blockReference == null) { return false; }

                    point = blockReference.Position;
                    tr.Commit();
                    return true;
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - GetCenterPoint: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }

            return false;
        }

        // Returns a dictionary of the entity manager app xdata on the block reference
        public static Dictionary<string, string> GetXData(ObjectId blockReferenceId)
        {
            // The result is never null: null ids, objects that are not references, and exceptions
            // all give an empty dictionary. A new transaction is started each time, including when
            // this is called from inside FindAllBlocksInDrawing's transaction.
            Dictionary<string, string> results = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (blockReferenceId.IsNull) { return results; }

            try
            {
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockReference blockReference = tr.GetObject(blockReferenceId, OpenMode.ForRead) as BlockReference;
                    if (blockReference == null) { return results; }

                    results = GetXDataValues(blockReference);
                    tr.Commit();
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - Block.GetXData: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return results;
        }

        // Reads the xdata straight from the block reference, no transaction needed.
        public static Dictionary<string, string> GetXDataValues(BlockReference blockReference)
        {
            var results = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (blockReference == null) { return results; }

            // Only xdata registered under PeltelinEMX is read; a reference with no such xdata gets
            // an empty dictionary.
            using (ResultBuffer resultBuffer = blockReference.GetXDataForApplication(PeltelinEMX))
            {
                if (resultBuffer == null) { return results; }

                foreach (TypedValue value in resultBuffer)
                {
                    // Only extended-data ASCII strings (group code 1000) hold key=value pairs, so
                    // the application-name entry and other value types are skipped.
                    if (value.TypeCode != (short)DxfCode.ExtendedDataAsciiString) { continue; }

                    var xdataEntry = value.Value as string;
                    if (xdataEntry == null) { continue; }

                    // Only the first '=' splits the entry: "Layer = C-SIGN" gives Layer and
                    // "C-SIGN", "Field=a=b" gives Field and "a=b", and "Field=" gives an empty
                    // value. Entries that start with '=' or have no '=' are dropped.
                    int separatorIndex = xdataEntry.IndexOf('=');
                    if (separatorIndex <= 0) { continue; }

                    string key = xdataEntry.Substring(0, separatorIndex).Trim();
                    string xdataValue = separatorIndex < xdataEntry.Length - 1 ? xdataEntry.Substring(separatorIndex + 1).Trim() : string.Empty;
                    if (string.IsNullOrWhiteSpace(key)) { continue; }

                    // When the same key appears more than once, ignoring case, the later entry
                    // overwrites the earlier one.
                    results[key] = xdataValue;
                }
                return results;
            }
        }

        // Finds all block references in the drawing whose xdata GroupNumber matches the given one.
        public static List<Block> FindAllBlocksInDrawing(string groupNumberFromSelectedBlock)
        {
            // Returns one Block per placed reference whose GroupNumber xdata matches, ignoring
            // case. The document lock is held so the scan can run from UI code outside a command.
            // After an exception, the blocks found so far are returned.
            var results = new List<Block>();
            try
            {
                using (Active.Document.LockDocument())
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    BlockTable bt = (BlockTable)tr.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                    foreach (ObjectId id in bt)
                    {
                        var btr = (BlockTableRecord)tr.GetObject(id, OpenMode.ForRead);
                        // Only layout records (model space and paper space layouts) hold placed
                        // references, so references nested inside other block definitions are not
                        // visited.
                        if (!btr.IsLayout) continue;

                        foreach (ObjectId entityId in btr)
                        {
                            var blockReference = tr.GetObject(entityId, OpenMode.ForRead) as BlockReference;
                            if (blockReference == null) continue;

                            var xdata = GetXData(blockReference.ObjectId);
                            if (xdata.Count == 0) { continue; }

                            if (!xdata.TryGetValue("GroupNumber", out var groupNumber)) continue;
                            if (!string.Equals(groupNumber, groupNumberFromSelectedBlock, StringComparison.OrdinalIgnoreCase)) continue;

                            results.Add(CreateBlockFromXdata(blockReference, xdata));
                        }
                    }

                    tr.Commit();
                }
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - FindAllBlocksInDrawing: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }

            return results;
        }

        private static Block CreateBlockFromXdata(BlockReference blockReference, Dictionary<string, string> xdata)
        {
            // Missing keys become empty strings, with two exceptions. Layer falls back to the
            // reference's own layer. Scale always comes from the reference's actual scale factors;
            // the BlockScale entry is kept only in the pay item attributes.
            if (xdata == null) xdata = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            xdata.TryGetValue("PayItem", out var id);
            xdata.TryGetValue("Description", out var description);
            xdata.TryGetValue("Layer", out var layer);
            xdata.TryGetValue("Block", out var blockName);
            xdata.TryGetValue("BlockLibrary", out var blockLibrary);
            xdata.TryGetValue("AlignmentName", out var alignmentName);
            xdata.TryGetValue("UseAlignment", out var useAlignment);
            xdata.TryGetValue("SourceEntityHandle", out var sourceEntityHandle);
            xdata.TryGetValue("Position", out var position);
            xdata.TryGetValue("GroupNumber", out var groupNumber);
            xdata.TryGetValue("Offset", out var offset);
            xdata.TryGetValue("Spacing", out var spacing);
            xdata.TryGetValue("Field", out var fieldText);
            xdata.TryGetValue("UnitOfMeasure", out var unitOfMeasure);
            xdata.TryGetValue("CategoryPath", out var categoryPath);
            xdata.TryGetValue("ComputeMethod", out var computeMethod);
            xdata.TryGetValue("ComputeMethodType", out var computeMethodType);
            xdata.TryGetValue("QuantityFactor", out var quantityFactor);
            xdata.TryGetValue("BlockScale", out var blockScale);
            xdata.TryGetValue("BlockType", out var isCustom);


            bool isStandard = true;

            // Contains is case-sensitive, so "custom" marks the block non-standard while "Custom"
            // or a missing BlockType leaves it standard.
            if (!string.IsNullOrEmpty(isCustom))
            {
                if (isCustom.Contains("custom")) { isStandard = false; }
            }

            // With no Block entry in the xdata, the name falls back to the reference's block name.
            if (string.IsNullOrWhiteSpace(blockName))
            {
                blockName = !string.IsNullOrWhiteSpace(blockName) ? blockName : blockReference.Name;
            }

            // A rooted value such as a path ending in signs.dwg keeps that path and yields the
            // file name "signs.dwg". A relative "signs.dwg" keeps its name and gets the path
            // joined to the state kit blocks folder. Null leaves both null, and they become empty
            // strings below.
            var blockLibraryFileName = blockLibrary; // Save off old value
            var blockLibraryFilePath = blockLibrary;
            if (Path.IsPathRooted(blockLibraryFilePath))
            {
                blockLibraryFileName = Path.GetFileName(blockLibrary);
            }
            else if (blockLibrary != null)
            {
                blockLibraryFilePath = Path.Combine(Program.GetStateKitBlocksFolder, blockLibrary);
            }

            // UseAlignment is true only for text that bool.TryParse reads as true, such as "True"
            // or "true"; a missing value or "yes" gives false.
            var block = new Block
            {
                Id = id ?? string.Empty,
                Name = blockName ?? string.Empty,
                Description = description ?? string.Empty,
                Layer = layer ?? blockReference.Layer,
                LibraryFileName = blockLibraryFileName ?? string.Empty,
                LibraryFilePath = blockLibraryFilePath ?? string.Empty,
                UnitOfMeasure = unitOfMeasure ?? string.Empty,
                CategoryPath = categoryPath ?? string.Empty,
                Position = position ?? string.Empty,
                GroupNameForXData = groupNumber ?? string.Empty,
                Offset = offset ?? string.Empty,
                Spacing = spacing ?? string.Empty,
                Field = fieldText ?? string.Empty,
                IsStandardBlock = isStandard,
                AlignmentForXData = alignmentName ?? string.Empty,
                UseAlignment = bool.TryParse(useAlignment, out var parsedUseAlignment) && parsedUseAlignment,
                SourceEntityHandle = sourceEntityHandle ?? string.Empty,
                Scale = blockReference.ScaleFactors, // just restore the scale of this block
                payitem = new PayItem { 
                    attributes = new Attributes { 
                        Id = id ?? string.Empty,
                        Description = description ?? string.Empty,
                        Layer = layer ?? blockReference.Layer,
                        Block = blockName ?? string.Empty,
                        BlockLibrary = blockLibraryFileName ?? string.Empty,
                        BlockScale = blockScale ?? string.Empty,
                        ComputeMethod = computeMethod ?? string.Empty,
                        ComputeMethodType = computeMethodType ?? string.Empty,
                        QuantityFactor = quantityFactor ?? string.Empty
                    }
                }
            };

            // Standard blocks are returned exactly as read from xdata; only custom ones go through
            // TryFillMissingBlockAttributes.
            if (!isStandard)
            {
                block.TryFillMissingBlockAttributes();
            }

            return block;
        }

        /// <summary>
        /// Checks in order and records only the first failure: null block, disabled, blank name,
        /// then null pay item attributes. The verbose flag only controls whether that reason is
        /// logged.
        /// </summary>
        public static bool IsBlockDrawable(Block block, bool isEnabled = true, bool verbose = false)
        {
            // Tell view model if we should enable place button for this block
            string reason = null;
            if (block == null) reason = "no block";
            else if (!isEnabled) reason = "disabled";
            else if (string.IsNullOrWhiteSpace(block.Name)) reason = "block has no name";
            else if (block.payitem.attributes == null) reason = "block has no pay item attributes";

            if (reason != null && verbose) LoggerUtility.Log("IsBlockDrawable: " + reason);
            return reason == null;
        }

        /// <summary>
        /// Guards AttributeBlockNamesByLibraryPath, a plain Dictionary, so every read and write of
        /// it has to happen inside this lock.
        /// </summary>
        private static readonly object AttributeBlockCacheLock = new object();
        /// <summary>
        /// Maps a full library path, ignoring case, to the names of its blocks that have
        /// non-constant attributes; entries last for the life of the process.
        /// </summary>
        private static readonly Dictionary<string, HashSet<string>> AttributeBlockNamesByLibraryPath = new Dictionary<string, HashSet<string>>(StringComparer.OrdinalIgnoreCase);
    }
}
