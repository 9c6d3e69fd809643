/*
 * An XML-serialized tree of pay item categories, with a lazily loaded copy of the database and
 * lookups over the tree. Instance reads the path from the registry through PayItemDBUtility, asks
 * the user for a file when that path does not exist, then deserializes the file and caches the
 * result. MasterListOfCategories flattens the nested categories, and the Find methods search that
 * flat list for the first category holding a matching pay item. GetPayItem walks the tree
 * recursively, and GetMarkers looks up one named branch.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Windows;
using Microsoft.Win32;

using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;



using Autodesk.Windows;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;


namespace BelneVel
{
    [Serializable()]
    [XmlRoot("PayitemDatabase")]
    public class PayitemDatabase
    {
        public PayitemDatabase() { }

        /// <summary>
        /// XmlSerializer ignores private fields, so this cache is never written to or read from the
        /// XML; a deserialized PayitemDatabase starts with its own instance field null.
        /// </summary>
        private PayitemDatabase instance;

        public PayitemDatabase Instance
        {
            get
            {
                // The load runs only while nothing is cached, so after one success every later
                // call returns the same object.
                if (instance == null)
                {
                    string path = PayItemDBUtility.GetPIDDatabaseLocation();

                    // The setting receives the registry value, which is empty when none is set,
                    // before any dialog; a file chosen in the dialog is used for this load but is
                    // not stored here.
                    Properties.Settings.Default.userPayItemDatabaseLocation = path;

                    if (!File.Exists(path))
                    {
                        PayItemDBUtility.Status status = PayItemDBUtility.BrowseForXmlPath("Payitem Database", out path);
                        // On cancel nothing is cached, so the next access asks again.
                        if (status == PayItemDBUtility.Status.Canceled)
                        {
                            Active.InfoMessage("Pay item database unavailable or not selected. " + "\n" + "Use entity manager to create a new pay item database.");
                            return null;
                        }
                    }

                    // Reader and deserialization errors, such as a malformed file, propagate to
                    // the caller and leave the cache empty.
                    using (TextReader pidreader = new StreamReader(path))
                    {
                        var serializer = new XmlSerializer(typeof(PayitemDatabase));
                        instance = (PayitemDatabase)serializer.Deserialize(pidreader);
                    }
                }

                return instance;
            }
        }

        /// <summary>
        /// Each Category element directly under the root maps to one entry, with no wrapper element
        /// around them.
        /// </summary>
        [XmlElement("Category")]
        public List<Common.Category> Categories { get; set; }

        /// <summary>
        /// Gets the lsit of all categories and their sub-categories.
        /// </summary>
        public List<Common.Category> MasterListOfCategories
        {
            get
            {
                // A new list is built on every get, so each Find call flattens the whole tree
                // again.
                List<Common.Category> listOfCategories = new List<Common.Category>();
                AddCategories(Categories, listOfCategories);
                return listOfCategories;
            }
        }

        /// <summary>
        /// Adds categories depth-first, each parent before its children: roots A and C, with A
        /// holding B and B holding D, give A, B, D, C. Null lists and null entries are skipped.
        /// </summary>
        private static void AddCategories(List<Common.Category> sourceCategories, List<Common.Category> masterCategories)
        {
            if (sourceCategories == null)
            {
                return;
            }

            foreach (var childCategory in sourceCategories)
            {
                if (childCategory == null) continue;

                masterCategories.Add(childCategory);
                AddCategories(childCategory.Categories, masterCategories);
            }
        }

        /// <summary>
        /// Gets the Category of the Payitem from  all Category list
        /// </summary>
        /// <param name="payitem"></param>
        /// <returns></returns>
        public Common.Category FindCategoryFromPayItem(Common.PayItem payitem)
        {
            if (payitem == null)
            {
                return null;
            }

            // payitem.attributes must be set, since its Id and Block are read inside the lambda,
            // and an empty Id or Block makes PayItemMatchesBlock throw. The first category in
            // flattened order with a match wins, and a category with null PayItems counts as no
            // match through == true.
            return MasterListOfCategories.FirstOrDefault(category =>
                category.PayItems?.Any(payItem => PayItemMatchesBlock(payItem, payitem.attributes.Id, payitem.attributes.Block)) == true
            );
        }

        public Common.Category FindCategoryFromPIdAndBlockName(string payitemId, string blockName)
        {
            if (string.IsNullOrEmpty(payitemId) || string.IsNullOrEmpty(blockName))
            {
                return null;
            }

            return MasterListOfCategories.FirstOrDefault(category =>
                category.PayItems?.Any(payItem => PayItemMatchesBlock(payItem, payitemId, blockName)) == true
            );
        }

        // Helper method to handle the comparison logic
        private static bool PayItemMatchesBlock(Common.PayItem payItem, string payitemId, string blockName)
        {
            // This throws rather than skipping, so any pay item without attributes reached before
            // the match ends the whole search with an exception.
            if (payItem?.attributes == null)
            {
                throw new ArgumentNullException(nameof(payItem), "PayItem or its attributes cannot be null.");
            }

            if (string.IsNullOrEmpty(payitemId) || string.IsNullOrEmpty(blockName))
            {
                throw new ArgumentNullException(nameof(payItem), "payitemId and blockName cannot be empty or null.");
            }

            // Block and ID both compare ordinally and case-insensitively.
            return string.Equals(payItem.attributes.Block, blockName, StringComparison.OrdinalIgnoreCase) &&
                   string.Equals(payItem.attributes.Id, payitemId, StringComparison.OrdinalIgnoreCase);
        }

        public Common.Category FindCategoryFromBlock(Common.Block block)
        {
            // The null checks cover block, its pay item and that pay item's attributes; block.Name
            // is then compared as it is.
            if (block?.payitem?.attributes == null)
            {
                return null;
            }

            return MasterListOfCategories.FirstOrDefault(category =>
                category.PayItems?.Any(payItem => PayItemMatchesBlock(payItem, block)) == true
            );
        }

        // Helper method to handle the comparison logic
        private static bool PayItemMatchesBlock(Common.PayItem payItem, Common.Block block)
        {
            if (payItem?.attributes == null)
            {
                throw new ArgumentNullException(nameof(payItem), "PayItem or its attributes cannot be null.");
            }

            return string.Equals(payItem.attributes.Block, block.Name, StringComparison.OrdinalIgnoreCase) &&
                   string.Equals(payItem.attributes.Id, block.payitem.attributes.Id, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Unlike the Find methods, number and description compare case-sensitively, and a
        /// category's own pay items are tried before its subcategories, so a match higher up wins.
        /// PayItems and Categories are enumerated without null checks, so both must be non-null.
        /// </summary>
        private Common.PayItem GetPayItem(Common.Category category, string payItemNumber, string payItemDescription)
        {
            foreach (var payitem in category.PayItems)
            {
                if (string.Equals(payitem.attributes.Id, payItemNumber) && string.Equals(payitem.attributes.Description, payItemDescription))
                    return payitem;
            }

            foreach (var childCategory in category.Categories)
            {
                var payitem = GetPayItem(childCategory, payItemNumber, payItemDescription);
                if (payitem != null)
                    return payitem;
            }

            return null;
        }

        public Common.PayItem GetPayItem(string payItemNumber, string payItemDescription)
        {
            // Top-level categories are searched in order, each one depth-first, and the first hit
            // is returned, or null when nothing matches.
            foreach (var parentCategory in Categories)
            {
                var payItem = GetPayItem(parentCategory, payItemNumber, payItemDescription);
                if (payItem != null)
                    return payItem;
            }

            return null;
        }

        /// <summary>
        /// Same search as the overload above but by ID only, so with duplicate IDs the first one in
        /// that order is returned.
        /// </summary>
        private Common.PayItem GetPayItem(Common.Category category, string payItemNumber)
        {
            foreach (var payitem in category.PayItems)
            {
                if (string.Equals(payitem.attributes.Id, payItemNumber))
                    return payitem;
            }

            foreach (var childCategory in category.Categories)
            {
                var payitem = GetPayItem(childCategory, payItemNumber);
                if (payitem != null)
                    return payitem;
            }

            return null;
        }

        public Common.PayItem GetPayItem(string payItemNumber)
        {
            foreach (var parentCategory in Categories)
            {
                var payItem = GetPayItem(parentCategory, payItemNumber);
                if (payItem != null)
                    return payItem;
            }

            return null;
        }

       

        /// <summary>
        /// Looks only at subcategories directly under a top-level Pavement Markings category,
        /// matching titles exactly and case-sensitively. The first Pavement Markers subcategory
        /// found supplies its PayItems; otherwise an empty list is returned.
        /// </summary>
        public List<Common.PayItem> GetMarkers()
        {
            foreach (var trafficMarking in Categories)
            {
                if (string.Equals(trafficMarking.Title, "Pavement Markings"))
                {
                    foreach (var markings in trafficMarking.Categories)
                    {
                        if (string.Equals(markings.Title, "Pavement Markers"))
                        {
                            return markings.PayItems;
                        }
                    }
                }

            }
            return new List<Common.PayItem>();
        }

    }   
}
