/*
 * Holds a pay item catalogue deserialized from XML as a tree of categories, each with its own pay
 * items and subcategories, and answers lookups against that tree. Instance loads the file once per
 * object, from the configured location or from a path the user browses to, and then caches the
 * result. The category lookups flatten the tree into a fresh list on every call and match on pay
 * item id and block name, ignoring case. The GetPayItem family walks the tree depth first and
 * returns the first hit, and each overload uses its own matching rule.
 */
using Common.AECObjects;
using PlaceBlockGroupCore;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace Common
{
    [Serializable]
    [XmlRoot("PayitemDatabase")]
    public class PayitemDatabase
    {
        /// <summary>
        /// Cached result of Instance; stays null until a load succeeds, so a cancelled browse
        /// leaves it null and the next read prompts again.
        /// </summary>
        private PayitemDatabase instance;

        public PayitemDatabase Instance
        {
            get
            {
                // DO NOT USE DOCUMENT.DATABASE as of right now we HAVE NOT LOADED any DWGs to start the plugin so there is no active document.
                if (instance == null)
                {
                    // Get the payitem location from the office location or local location in this order:
                    string plDatabasePath = PayItemDBUtility.GetPIDDatabaseLocation();
                    // Always save the location of the PL for the UI
                    PlaceBlockGroupCore.Properties.Settings.Default.userPayItemDatabaseLocation = plDatabasePath;    // Always update the PL for the UI.
                    // if the pay item database is not found/configured then ask the user for the path.
                    if (!File.Exists(plDatabasePath))
                    {
                        // Reached only when the configured path is missing; the browsed path
                        // replaces plDatabasePath and the stored setting, and if it still does not
                        // exist the StreamReader constructor below throws FileNotFoundException.
                        var status = UIUtility.BrowseForXmlPath("Payitem Database", out plDatabasePath);
                        if (status == UIUtility.Status.Canceled) // This prevents infinite looping on a cancel
                        {
                            Active.InfoMessage("Pay item database unavailable or not selected. \nUse entity manager to create a new pay item database.");
                            return null;
                        }
                        PlaceBlockGroupCore.Properties.Settings.Default.userPayItemDatabaseLocation = plDatabasePath;
                    }

                    // The file becomes a new PayitemDatabase that is cached here; XmlSerializer
                    // does not fill its private instance field, so that field starts null.
                    using (TextReader reader = new StreamReader(plDatabasePath))
                    {
                        XmlSerializer deserializer = new XmlSerializer(typeof(PayitemDatabase));
                        instance = (PayitemDatabase)deserializer.Deserialize(reader);
                    }
                }
                return instance;
            }
        }



        [XmlElement("Category")]
        public List<Category> Categories { get; set; }

        /// <summary>
        /// Rebuilt on each read, so every Find call walks the whole tree; order is depth first,
        /// parent before children, e.g. root A with child B and sibling C gives A, B, C, and that
        /// order decides which category FirstOrDefault returns.
        /// </summary>
        public List<Category> MasterListOfCategories
        {
            get
            {
                List<Category> masterListOfCategories = new List<Category>();
                AddCategories(Categories, masterListOfCategories);
                return masterListOfCategories;
            }
        }

        /// <summary>
        /// Null lists and null entries are skipped, so a category whose Categories is null simply
        /// ends that branch.
        /// </summary>
        private static void AddCategories(List<Category> sourceCategories, List<Category> masterCategories)
        {
            if (sourceCategories == null)
                return;

            foreach (Category category in sourceCategories)
            {
                if (category == null)
                    continue;

                // Recursion
                masterCategories.Add(category);
                AddCategories(category.Categories, masterCategories);
            }
        }

        /// <summary>
        /// This will check this Database for the existence of a Category object that is a container for this payitem.
        /// </summary>
        /// <param name="payitem"></param>
        /// <returns></returns>
        public Category FindCategoryFromPayItem(PayItem payitem)
        {
            // Uses the id and block stored on the given pay item, so it returns the first category
            // holding any entry with the same id and block, not necessarily the same object.
            if (payitem?.attributes == null) return null;
            else return MasterListOfCategories.FirstOrDefault(category => category.PayItems?.Any(
                       payItem => PayItemMatchesBlock(payItem, payitem.attributes.Id, payitem.attributes.Block)) == true);
        }

        public Category FindCategoryFromPIdAndBlockName(string payitemId, string blockName)
        {
            // Both arguments are checked here because the matcher below throws on empty ones
            // instead of returning false.
            if (string.IsNullOrEmpty(payitemId) || string.IsNullOrEmpty(blockName))
                return null;
            else
                return MasterListOfCategories.FirstOrDefault(category =>
                        category.PayItems?.Any(payItem =>
                            PayItemMatchesBlock(payItem, payitemId, blockName)) == true);
        }

        /// <summary>
        /// Both block name and id must match, ignoring case, e.g. id 0700-1 with block sign matches
        /// a stored 0700-1 / SIGN; a null entry or null attributes in any category's list throws
        /// and ends the whole lookup rather than being skipped.
        /// </summary>
        private static bool PayItemMatchesBlock(PayItem payItem, string payitemId, string blockName)
        {
            if (payItem?.attributes == null)
            {
                throw new ArgumentNullException(nameof(payItem), "PayItem or its attributes cannot be null.");
            }
            if (string.IsNullOrEmpty(payitemId) || string.IsNullOrEmpty(blockName))
            {
                throw new ArgumentNullException(nameof(payItem), "payitemId and blockName cannot be empty or null.");
            }
            return string.Equals(payItem?.attributes.Block, blockName, StringComparison.OrdinalIgnoreCase) &&
                   string.Equals(payItem.attributes.Id, payitemId, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The block's pay item attributes supply the id and the block's own Name supplies the
        /// block name.
        /// </summary>
        public Category FindCategoryFromBlock(Block block)
        {
            if (block?.payitem?.attributes == null) return null;

            return MasterListOfCategories.FirstOrDefault(category => category.PayItems?.Any(payItem => PayItemMatchesBlock(payItem, block)) == true);
        }

        /// <summary>
        /// Same rule as the id and name overload, but reads the id from block.payitem and the name
        /// from block.Name, which the caller has already checked.
        /// </summary>
        private static bool PayItemMatchesBlock(PayItem payItem, Block block)
        {
            if (payItem?.attributes == null)
            {
                throw new ArgumentNullException(nameof(payItem), "PayItem or its attributes cannot be null.");
            }
            return string.Equals(payItem?.attributes.Block, block.Name, StringComparison.OrdinalIgnoreCase) &&
                   string.Equals(payItem.attributes.Id, block.payitem.attributes.Id, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The stored id is trimmed, but the comparison is case-sensitive; the block test is a
        /// case-sensitive substring, so SIGN matches a stored SIGN_LARGE. A category's own pay
        /// items are checked before its subcategories, and PayItems, Categories, Id and Block must
        /// all be non-null.
        /// </summary>
        private PayItem GetPayItemFromIdAndBlockName(Category category, string payItemNumber, string blockName)
        {
            // Start with the first payitem and search through all sub payitems.
            foreach (PayItem payItem in category.PayItems)
            {
                if (payItem.attributes.Id.Trim().Equals(payItemNumber) &&
                    payItem.attributes.Block.Contains(blockName))
                    return payItem;
            }

            foreach (Category cat in category.Categories)
            {
                PayItem payItem2 = GetPayItemFromIdAndBlockName(cat, payItemNumber, blockName);
                if (payItem2 != null)
                    return payItem2;
            }
            return null;
        }

        /// <summary>
        /// Returns the first match across top-level categories in list order, or null when none
        /// match.
        /// </summary>
        public PayItem GetPayItemFromIdAndBlockName(string payItemNumber, string blockName)
        {
            // start searching here
            foreach (Category category in Categories)
            {
                PayItem payItem = GetPayItemFromIdAndBlockName(category, payItemNumber, blockName);
                if (payItem != null)
                    return payItem;
            }

            return null;
        }

        /// <summary>
        /// Both id and description are case-insensitive substring tests, so 0700 matches id
        /// 0700-1-1, and an empty description matches every description.
        /// </summary>
        private PayItem GetPayItem(Category category, string payItemNumber, string payItemDescription)
        {
            // Start with the first payitem and search through all sub payitems.
            foreach (PayItem payItem in category.PayItems)
            {
                if (payItem.attributes.Id.Contains(payItemNumber, StringComparison.InvariantCultureIgnoreCase) &&
                    payItem.attributes.Description.Contains(payItemDescription, StringComparison.InvariantCultureIgnoreCase))
                    return payItem;
            }

            foreach (Category cat in category.Categories)
            {
                PayItem payItem2 = GetPayItem(cat, payItemNumber, payItemDescription);
                if (payItem2 != null)
                    return payItem2;
            }
            return null;
        }

        public PayItem GetPayItem(string payItemNumber, string payItemDescription)
        {
            // start searching here
            foreach (Category category in Categories)
            {
                PayItem payItem = GetPayItem(category, payItemNumber, payItemDescription);
                if (payItem != null)
                    return payItem;
            }

            return null;
        }

        /// <summary>
        /// The id must match exactly, by ordinal case-sensitive comparison with no trimming, so
        /// 0700 does not match a stored value of 0700 followed by a space.
        /// </summary>
        private PayItem GetPayItem(Category category, string payItemNumber)
        {
            // Start with the first payitem and search through all sub payitems.
            foreach (PayItem payItem in category.PayItems)
            {
                if (String.Equals(payItem.attributes.Id, payItemNumber))
                    return payItem;
            }

            foreach (Category cat in category.Categories)
            {
                PayItem payItem2 = GetPayItem(cat, payItemNumber);
                if (payItem2 != null)
                    return payItem2;
            }
            return null;
        }

        /// <summary>
        /// Categories is enumerated directly here, so it must be non-null.
        /// </summary>
        public PayItem GetPayItem(string payItemNumber)
        {
            // start searching here
            foreach (Category category in Categories)
            {
                PayItem payItem = GetPayItem(category, payItemNumber);
                if (payItem != null)
                    return payItem;
            }

            return null;
        }
    }
}
