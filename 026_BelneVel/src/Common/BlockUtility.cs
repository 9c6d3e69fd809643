using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Xml.Serialization;
using BelneVel;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Common
{
    /// <summary>
    /// BlockUtility provides helper methods for fetching block definitions and XData from the AutoCAD drawing
    /// </summary>
    public static class BlockUtility
    {
        /// <summary>
        /// This is used as an index to fetch XData from a block.
        /// </summary>
        public static string PeltelinEMX { get { return "PELTELINEntityManager"; } }
        /// <summary>
        /// This is used as an index to fetch XData from a block.
        /// </summary>
        public static string AECPayItemFormula { get { return "AeccUiQTOPayItemFormulaParameters"; } }
        /// <summary>
        /// This is used as an index to fetch XData from a block.
        /// </summary>
        public static string AECPayItemData { get { return "AeccUiQTOEntityPayItemData"; } }



        /// <summary>
        /// Builds a combo-ready Block from a pay item's catalogue attributes, starting from
        /// CreateEmptyBlock so every string field is non-null even where the pay item leaves it
        /// unset.
        /// </summary>
        public static Block BuildPIBlock(PayItem payItem, string position)
        {
            if (payItem == null)
            {
                // Only a null pay item throws; a pay item with no block name is logged and yields
                // null, so callers must check for null before adding the result.
                throw new ArgumentException("PayItem is null. Required for this function.");
            }

            // This reads payItem.attributes without a null check, so a pay item whose attributes
            // are null throws here.
            if (string.IsNullOrWhiteSpace(payItem.attributes.Block))
            {
                LoggerUtility.Log($"\nError in PayItem {payItem.attributes.Id}: payItem.attributes.Block is empty. Cannot create block.\n");
                return null;
            }


            Block block = BlockUtility.CreateEmptyBlock(position);
            
            block.payitem = payItem;
            block.Name = payItem.attributes.Block;
            block.Description = payItem.attributes.Description;
            block.Id = payItem.attributes.Id;
            block.Layer = payItem.attributes.Layer;
            block.LibraryFileName = payItem.attributes.BlockLibrary;
            // The library path is always rebuilt under the state kit folder from the file name, so
            // a rooted BlockLibrary value replaces that folder, following Path.Combine.
            block.LibraryFilePath = Path.Combine(Program.GetStateKitBlocksFolder, payItem.attributes.BlockLibrary);
            block.UnitOfMeasure = PayItemDBUtility.GetUnitOfMeasureFromAECMerge(payItem.attributes.Id);
            // A pay item with no matching category gets an empty category path rather than null.
            block.CategoryPath = getCategory(payItem)?.Description ?? "";
            bool result = false;
            double blockScaleMake = 1.0;
            // A missing or unparsable BlockScale falls back to 1.0; "2.5" gives a uniform scale of
            // 2.5, while "abc" gives 1.0.
            if (!String.IsNullOrEmpty(payItem.attributes.BlockScale))
            {
                result = double.TryParse(payItem.attributes.BlockScale, out blockScaleMake);
                // TryParse writes 0 on failure, so the scale has to be reset to 1.0 here or a bad
                // value would give a zero scale.
                blockScaleMake = result ? blockScaleMake : 1.0;
            }
            block.Scale = new Scale3d(blockScaleMake);
            return block;
        }

        

        

        /// <summary>
        /// Both overloads rely on PayItemDBUtility.pid being loaded before they are called.
        /// </summary>
        public static Category getCategory(PayItem payitem)
        {
            return PayItemDBUtility.pid.FindCategoryFromPayItem(payitem);
        } // end method

        public static Category getCategory(Block block)
        {
            return PayItemDBUtility.pid.FindCategoryFromBlock(block);
        } // end method



        

        /// <summary>
        /// Fills the ComboBox's child collection with PayItems based on the Category parameter (Selected Block)
        /// </summary>
        /// <remarks>Need to get the PayitemIds from the selected category to show the items</remarks>
        public static void FillComboList(Block SelectedBlock, ObservableCollection<Block> comboCollection, string position)
        {
            comboCollection.Clear();
            // The empty block always goes first, so the list keeps a blank choice even when no
            // category is found or the category has no drawable pay items.
            comboCollection.Add(BlockUtility.CreateEmptyBlock(position));

            // SelectedBlock is just a shell without PayItem data and all we have is the block name.
            Category selectedCategory = getCategory(SelectedBlock);

            if (selectedCategory == null)
            {
                return;
            }

            // Let's convert the payitems into blocks.
            foreach (var payItem in selectedCategory.PayItems)
            {
                // Pay items that have no block name come back as null and are left out of the
                // list.
                Block block = BlockUtility.BuildPIBlock(payItem, position);
                if (block != null)
                    comboCollection.Add(block);
            }
        } // end method

        /// <summary>
        /// Makes a placeholder that carries only a library and block name, with the path rooted in
        /// the state kit blocks folder the same way BuildPIBlock does it.
        /// </summary>
        public static Block CreateEmptyBlock(string library, string blockname, string position)
        {
            Block block = BlockUtility.CreateEmptyBlock(position);
            block.Name = blockname;
            block.LibraryFileName = library;
            block.LibraryFilePath = Path.Combine(Program.GetStateKitBlocksFolder, library);
            return block;
        } // end method

        public static Block CreateEmptyBlock(string position)
        {
            // Every string gets a non-null default and the scale defaults to 1, so later code can
            // read any field without null checks; Spacing and Offset are kept as the text "0.0",
            // not as numbers.
            Block emptyBlock = new Block
            {
                payitem = new PayItem { attributes = new Attributes() },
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
                Field = string.Empty,
                Placement = string.Empty
            };
            return emptyBlock;
        } // end method


        /// <summary>
        /// Returns true as soon as one live attribute reference is found; null and erased ids in
        /// the collection are skipped.
        /// </summary>
        public static bool HasAttributeReferences(BlockReference blockReference, Transaction tr)
        {
            if (blockReference == null)
                return false;

            foreach (ObjectId id in blockReference.AttributeCollection)
            {
                if (id.IsNull || id.IsErased)
                    continue;

                // The false argument means erased objects are not opened.
                AttributeReference attributeReference = tr.GetObject(id, OpenMode.ForRead, false) as AttributeReference;
                if (attributeReference != null)
                    return true;
            }

            return false;
        } // end method


        public static ObservableCollection<string> BlockNames { get; set; } = new ObservableCollection<string>();
        public static ObservableCollection<string> GetBlocksCollectionFromLibrary(string blockLibraryPath)
        {
            // The shared BlockNames property is replaced on every call, so anything still bound to
            // the old collection will not see the new names.
            BlockNames = new ObservableCollection<string> { };

            LoggerUtility.Log("PBG [BuildListBoxCollection]: Init");

            // An empty path returns the new empty collection without touching the file system.
            if (string.IsNullOrWhiteSpace(blockLibraryPath)) return BlockNames;

            // A side database built without a default drawing reads the library file without
            // opening it as a document.
            using (Database db = new Database(false, true))
            {
                // If the file is missing or cannot be read, ReadDwgFile throws, and that exception
                // is not caught here.
                db.ReadDwgFile(blockLibraryPath, FileShare.Read, true, "");
                using (Transaction tr = db.TransactionManager.StartOpenCloseTransaction())
                {
                    BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForWrite);
                    foreach (ObjectId id in bt)
                    {
                        using (BlockTableRecord record = (BlockTableRecord)tr.GetObject(id, OpenMode.ForRead))
                        {
                            // Names that start with "*" are anonymous or internal records, such as
                            // dynamic block variants and layouts.
                            if (record.Name.StartsWith("*")) //Filters out anonymous blocks
                            {
                                continue;
                            }
                            BlockNames.Add(record.Name);
                        }
                    }
                }
            }
            return BlockNames;
        }

        /// <summary>
        /// Returns a WPF Visibility so it can be bound straight to the UI. The result is Visible
        /// only when the current drawing already has the block and at least one placed instance of
        /// it in model space carries attributes. The library path is not read.
        /// </summary>
        public static Visibility HasAttributeReferencesByBlockName(string blockName, string blockLibraryPath)
        {
            if (string.IsNullOrWhiteSpace(blockName))
            {
                return Visibility.Collapsed;
            }

            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                BlockTable drawingBlockTable = (BlockTable)tr.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                // A block that is only in the library and not yet in the drawing always collapses.
                if (!drawingBlockTable.Has(blockName))
                {
                    return Visibility.Collapsed;
                }

                ObjectId targetBlockDefinitionId = drawingBlockTable[blockName];
                BlockTableRecord modelSpace = (BlockTableRecord)tr.GetObject(drawingBlockTable[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                foreach (ObjectId id in modelSpace)
                {
                    if (id.IsNull || id.IsErased)
                        continue;

                    BlockReference blockReference = tr.GetObject(id, OpenMode.ForRead, false) as BlockReference;
                    if (blockReference == null)
                        continue;

                    // Dynamic block instances point to an anonymous record, so they have to be
                    // matched through their dynamic definition as well.
                    if (!BlockReferenceMatchesDefinition(blockReference, targetBlockDefinitionId))
                        continue;

                    if (HasAttributeReferences(blockReference, tr))  
                    {
                        tr.Commit();
                        return Visibility.Visible;
                    }
                    
                }

                tr.Commit();
                return Visibility.Collapsed;
            }
        } // end method


        /// <summary>
        /// Compares both the direct definition and, for dynamic blocks, the base dynamic definition
        /// with the target id.
        /// </summary>
        private static bool BlockReferenceMatchesDefinition(BlockReference blockReference, ObjectId targetBlockDefinitionId)
        {
            if (blockReference.BlockTableRecord == targetBlockDefinitionId)
            {
                return true;
            }

            if (blockReference.IsDynamicBlock && blockReference.DynamicBlockTableRecord == targetBlockDefinitionId)
            {
                return true;
            }

            return false;
        } // end method

        /// <summary>
        /// Creates and appends attribute references for the non-constant attribute definitions in the block definition,
        /// using the given text.
        /// </summary>
        public static void SetBlockAttributeText(Transaction tr, BlockTableRecord blockDefinition, BlockReference blockReference, string fieldText)
        {
            // Blank text adds no attributes at all, so the reference is left with none.
            if (string.IsNullOrWhiteSpace(fieldText))
            {
                return;
            }

            foreach (ObjectId id in blockDefinition)
            {
                // Checking the class before opening avoids opening every entity in the definition.
                if (!id.ObjectClass.IsDerivedFrom(Autodesk.AutoCAD.Runtime.RXObject.GetClass(typeof(AttributeDefinition))))
                    continue;

                AttributeDefinition attributeDefinition = tr.GetObject(id, OpenMode.ForRead) as AttributeDefinition;
                // Constant attributes are left to the definition and are not copied onto the
                // reference.
                if (attributeDefinition == null || attributeDefinition.Constant)
                    continue;  

                using (AttributeReference attributeReference = new AttributeReference())
                {
                    // SetAttributeFromBlock has to run before the text is set so the new attribute
                    // takes its position and style from the reference's transform.
                    attributeReference.SetAttributeFromBlock(attributeDefinition, blockReference.BlockTransform);
                    attributeReference.TextString = fieldText;
                    blockReference.AttributeCollection.AppendAttribute(attributeReference);
                    // The reference has to be open for write and already in the database, or
                    // AppendAttribute fails.
                    tr.AddNewlyCreatedDBObject(attributeReference, true);
                }
            }
        } // end method


        /// <summary>
        /// Opens its own transaction on the active database. Exceptions are logged and swallowed,
        /// so on failure the caller gets an empty or partial dictionary, never an exception.
        /// </summary>
        public static Dictionary<string, string> GetXData(ObjectId blockReferenceId)
        {
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (blockReferenceId.IsNull)
            {
                return result;
            }

            try
            {
                using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                {
                    var blockReference = tr.GetObject(blockReferenceId, OpenMode.ForRead) as BlockReference;
                    if (blockReference == null)
                    {
                        return result;
                    }

                    result = GetXDataValues(blockReference);
                    tr.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Block.GetXData: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return result;
        } // end method


        /// <summary>
        /// Reads "Key=Value" records stored under the application name "PELTELINEntityManager".
        /// </summary>
        public static Dictionary<string, string> GetXDataValues(BlockReference blockReference)
        {
            // Keys are matched case-insensitively, so "groupnumber" and "GroupNumber" find the
            // same entry.
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (blockReference == null)
            {
                return result;
            }

            using (ResultBuffer xdata = blockReference.GetXDataForApplication(PeltelinEMX))
            {
                if (xdata == null)
                {
                    return result;
                }

                foreach (TypedValue value in xdata)
                {
                    // Only 1000 (ASCII string) items are read. The application-name item (1001)
                    // and other types are skipped.
                    if (value.TypeCode != 1000)
                        continue;

                    string raw = value.Value as string;
                    if (raw == null)
                        continue;

                    int equalsIndex = raw.IndexOf('=');
                    // Records with no '=' or an empty key (such as "=x") are skipped.
                    if (equalsIndex <= 0)
                    {
                        continue;
                    }

                    string key = raw.Substring(0, equalsIndex).Trim(); // Key
                    // "Offset= 2.0 " gives Offset → "2.0", and "Field=" gives Field → "" rather
                    // than being dropped.
                    string fieldValue = equalsIndex < raw.Length - 1   // Value
                        ? raw.Substring(equalsIndex + 1).Trim()
                        : string.Empty;

                    if (!string.IsNullOrWhiteSpace(key))
                    {
                        // If a key repeats, the last record wins.
                        result[key] = fieldValue;
                    }
                }

                return result;
            }
        } // end method

        /// <summary>
        /// Gather the PELTELIN blocks from Model Space by their GroupNumber
        /// </summary>
        /// <param name="groupNumberFromSelectedBlock"> The GroupNumber of the selected block. All blocks in the drawing with the same GroupNumber are gathered.</param>
        public static List<Block> FindAllBlocksInDrawing(string groupNumberFromSelectedBlock)
        {
            // Walks every layout (model space and paper spaces), not only model space.
            var result = new List<Block>();
            var uniqueIds = new List<ObjectId>();

            try
            {
                // The document is locked because this can be called from UI code outside a command
                // context.
                using (Active.Document.LockDocument())
                {
                    using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
                    {
                        BlockTable blockTable = (BlockTable)tr.GetObject(Active.Database.BlockTableId, OpenMode.ForRead);
                        foreach (ObjectId id in blockTable)
                        {
                            BlockTableRecord blockTableRecord = (BlockTableRecord)tr.GetObject(id, OpenMode.ForRead);
                            if (!blockTableRecord.IsLayout)
                            {
                                continue;
                            }

                            foreach (ObjectId btrId in blockTableRecord)
                            {
                                if (tr.GetObject(btrId, OpenMode.ForRead) is not BlockReference blockReference)
                                {
                                    continue;
                                }

                                // GetXData starts a nested transaction for each reference on the
                                // active database, inside this outer one.
                                Dictionary<string, string> xData = GetXData(blockReference.ObjectId);
                                if (xData.Count == 0)
                                {
                                    continue;
                                }

                                if (!xData.TryGetValue("GroupNumber", out string groupNumberValue))
                                {
                                    continue;
                                }

                                // Group numbers are compared as text, ignoring case, so "07" and
                                // "7" do not match.
                                if (!string.Equals(groupNumberValue, groupNumberFromSelectedBlock, StringComparison.OrdinalIgnoreCase))
                                {
                                    continue;
                                }

                                result.Add(CreateBlockFromXdata(blockReference, xData));
                            }
                        }

                        tr.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - FindAllBlocksInDrawing: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }

            return result;
        } // end method


        private static Block CreateBlockFromXdata(BlockReference blockReference, Dictionary<string, string> xdata)
        {
            // A null dictionary is treated as empty, so the block is built only from the
            // reference.
            xdata ??= new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            xdata.TryGetValue("PayItem", out string payItem);
            xdata.TryGetValue("Description", out string description);
            xdata.TryGetValue("Layer", out string layer);
            xdata.TryGetValue("Block", out string block);
            xdata.TryGetValue("ComputeMethod", out string computeMethod);
            xdata.TryGetValue("ComputeMethodType", out string computeMethodType);
            xdata.TryGetValue("QuantityFactor", out string quantityFactor);
            xdata.TryGetValue("BlockScale", out string blockScale);
            xdata.TryGetValue("BlockLibrary", out string blockLibrary);
            xdata.TryGetValue("CategoryPath", out string categoryPath);
            xdata.TryGetValue("AlignmentName", out string alignmentForXdata);
            xdata.TryGetValue("Position", out string position);
            xdata.TryGetValue("GroupNumber", out string groupNumberForXdata);
            xdata.TryGetValue("Offset", out string offset);
            xdata.TryGetValue("Spacing", out string spacing);
            xdata.TryGetValue("Field", out string field);
            xdata.TryGetValue("Placement", out string placement);
            xdata.TryGetValue("UnitOfMeasure", out string uom);
            xdata.TryGetValue("BlockType", out string blockType);
            bool isStandardBlock = true;
            if (!string.IsNullOrEmpty(blockType))
            {
                // The match is case-sensitive, so "Custom" is still treated as a standard block.
                if (blockType.Contains("custom"))
                {
                    isStandardBlock = false;
                }
            }

            if (string.IsNullOrWhiteSpace(block))
            {
                // When the stored Block name is blank, the reference's own name is used instead.
                block = !string.IsNullOrWhiteSpace(block) ? block : blockReference.Name;
            }

            string blockLibraryFileName = blockLibrary;
            string blockLibraryFilePath = blockLibrary;
            // A rooted library path is kept and only its file name is taken. A relative name is
            // resolved under the state kit blocks folder.
            if (Path.IsPathRooted(blockLibraryFilePath))
            {
                blockLibraryFileName = Path.GetFileName(blockLibrary);
            }
            else if (blockLibrary != null)
            {
                blockLibraryFilePath = Path.Combine(Program.GetStateKitBlocksFolder, blockLibrary);
            }

            Block resultBlock = new Block
            {
                Id = payItem ?? string.Empty,
                Name = block ?? string.Empty,
                Description = description ?? string.Empty,
                Layer = layer ?? blockReference.Layer,
                LibraryFileName = blockLibraryFileName ?? string.Empty,
                LibraryFilePath = blockLibraryFilePath ?? string.Empty,
                UnitOfMeasure = uom ?? string.Empty,
                Position = position ?? string.Empty,
                GroupNameForXData = groupNumberForXdata ?? string.Empty,
                Offset = offset ?? string.Empty,
                Spacing = spacing ?? string.Empty,
                Field = field ?? string.Empty,
                Placement = placement ?? string.Empty,
                IsStandardBlock = isStandardBlock,
                AlignmentForXData = alignmentForXdata ?? string.Empty,
                Scale = blockReference.ScaleFactors,
                payitem = new PayItem
                {
                    attributes = new Attributes
                    {
                        Id = payItem ?? string.Empty,
                        Description = description ?? string.Empty,
                        Layer = layer ?? blockReference.Layer,
                        Block = block ?? string.Empty,
                        BlockLibrary = blockLibraryFileName ?? string.Empty,
                    }
                }
            };


            // Only custom blocks try to fill in missing attributes.
            if (!isStandardBlock)
            {
                resultBlock.TryFillMissingBlockAttributes();
            }

            return resultBlock;
        } // end method


        public static bool IsBlockDrawable(Block block, bool isEnabled)
        {
            if (block == null)
                return false;

            if (!isEnabled)
                return false;

            if (string.IsNullOrWhiteSpace(block.Name))
                return false;

            // This dereferences block.payitem, so a block whose payitem is null throws instead of
            // returning false.
            if (block.payitem.attributes == null)
                return false;

            return true;
        } // end method


    } // end class

}
