/*
 * Provides static helpers over two databases: a pay item database reached through PID, and an AEC
 * merge database deserialized from XML. InitializeControls loads the merge file and then flattens
 * the pay item category tree once into masterListOfCategories, which the private lookups scan.
 * Those lookups match pay items by block name and description. The remaining helpers show a file
 * picker, look up units of measure with an "EA" fallback, and read a custom database path from the
 * current user's registry.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Common;
using Common.AECObjects;
                    using Microsoft.Win32;
using System.Xml.Serialization;
using System.Text.RegularExpressions;
using OpenFileDialog = System.Windows.Forms.OpenFileDialog;

namespace PavementMarkingToolsCore
{
    public class PayItemDBUtility

    {

        public static PayitemDatabase PID { get; set; }

        /// <summary>
        /// PID must be assigned before this is read, otherwise the access throws a
        /// NullReferenceException.
        /// </summary>
        public static PayitemDatabase pid => PID.Instance;

        /// <summary>
        /// Every category from the tree, with parents listed before their children. It is shared by
        /// all callers and filled only once.
        /// </summary>
        public static List<Category> masterListOfCategories = new List<Category>();

        public static void InitializeControls()

        {
            InitializeAECMergeDatabase();
            InitializeCategories();
        }

        /// <summary>
        /// Opens a modal picker for a single XML file and returns an empty string when the user
        /// cancels.
        /// </summary>
        public static string BrowseForDbPath(string title)

        {

            OpenFileDialog openFileDialog1 = new OpenFileDialog();

            openFileDialog1.Filter = "Xml file (*.xml)|*.xml|All files (*.*)|*.*";

            openFileDialog1.Multiselect = false;

            openFileDialog1.Title = title;

            DialogResult result = openFileDialog1.ShowDialog(); // Show the dialog.

            if (result == DialogResult.OK) // Test result.
            {

                return openFileDialog1.FileName;

            }

            return string.Empty;

        }

        private static void InitializeCategories()

        {
            // The emptiness check prevents repeated InitializeControls calls from appending the
            // whole tree again.
            if (masterListOfCategories.Count == 0)

            {

                GetCategories(pid.Categories);

            }

        }


        /// <summary>
        /// Returns the first category, in flattened order, whose items include one with exactly
        /// this block name and description. The comparison is case-sensitive, and the result is
        /// null when nothing matches.
        /// </summary>
        private static Category FindCategoryFromBlockMemberDisplay(string memberDisplay, string cellName)
        {
            var number = PiNumberFromMemberDisplay(memberDisplay);

            foreach (var category in masterListOfCategories)
            {
                foreach (Common.PayItem payItem in category.PayItems)
                {
                    if (string.Equals(payItem.attributes.Block, cellName) &&
                        string.Equals(payItem.attributes.Description, memberDisplay))
                        return category;
                }
            }
            return null;
        }

        private static Common.PayItem FindPayItemFromCellNameAndCategory(Category cat, string cellName, string memberDisplay)
        {
            if (cat == null) return null;
            foreach (Common.PayItem payItem in cat.PayItems)
                if (string.Equals(payItem.attributes.Block, cellName) && string.Equals(payItem.attributes.Description, memberDisplay))
                    return payItem;
            return null;
        }

        private static string PiNumberFromMemberDisplay(string description) //pull out the text between the last pair of parentheses
        {
            // RightToLeft makes the first match the last parenthesized group. For "Line (A) (B)"
            // the result is "B". With no parentheses the match fails and the group value is an
            // empty string.
            var regex = new Regex(@"\((.*?)\)", RegexOptions.RightToLeft);
            var regexresult = regex.Match(description);

            return regexresult.Groups[1].Value;
        }

        /// <summary>
        /// Depth-first, pre-order recursion: each category is added before its subcategories.
        /// </summary>
        private static void GetCategories(List<Category> cats)

        {

            foreach (Category cat in cats)

            {

                masterListOfCategories.Add(cat);

                GetCategories(cat.Categories);

            }

        }


        /// <summary>
        /// Matches on the exact pay item ID. It returns "EA" both when no item matches and when any
        /// exception occurs, such as an unloaded database.
        /// </summary>
        public static string GetUnitOfMeasureFromAECMerge(string payitemnumber)
        {
            Common.AECObjects.PayItem payitem;
            try
            {
                payitem = Program.aecdb.payItems.FirstOrDefault(pitem => pitem.payItemID.ID == payitemnumber);
                if (payitem is null)
                    return "EA";

                 return payitem.unitOfMeasure.units; 
            }
            catch (Exception)
            {
                return "EA";
            }
        }
        /// <summary>
        /// Exceptions are not caught here. A missing or malformed file stops InitializeControls
        /// before the categories are built.
        /// </summary>
        public static AECMergeDatabase InitializeAECMergeDatabase()
        {

            using (TextReader reader = new StreamReader(Program.GetAECMergePathAndFileName))
            {
                var serializer = new XmlSerializer(typeof(AECMergeDatabase));
                return (AECMergeDatabase)serializer.Deserialize(reader);
            }
        }

        public static string GetPIDDatabaseLocation()

        {

            // Opens the subkey read-only. A missing key, a missing "Custom" value, a non-string
            // value or a blank string all yield an empty string.
            RegistryKey rk1 = Registry.CurrentUser.OpenSubKey(Program.PIDHiveKeyPath, false);

            var result = rk1?.GetValue("Custom") as string;

            if (string.IsNullOrWhiteSpace(result)) return string.Empty;

            return result;

        }

    }

}
