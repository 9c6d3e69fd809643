namespace BelneVel
{
    using BelneVel.Forms;
    using System;
    using System.Windows;

    /// <summary>
    /// Provides methods for adding and removing pay items on the current post.
    /// </summary>
    internal class PayItemSelectionEvents
    {
        /// <summary>
        /// Removes a Pay Item from the feature.
        /// </summary>
        public static void RemovePayItem(int index)
        {
            // Throws ArgumentOutOfRangeException if the index is negative or not below the item
            // count.
            PeltelinSigns.CurAssembly.Post.PayItems.RemoveAt(index);
        }

        /// <summary>
        /// Determines whether the pay item number or name is a duplicate.
        /// </summary>
        /// <param name="payItemNumber">The pay item name.</param>
        /// <returns>Whether the pay item name or number already exists.</returns>
        private static bool IsDuplicatePayItemNumber(string payItemNumber)
        {
            // The post's own pay name also counts as taken, so an added item matching it is
            // reported as a duplicate.
            if (string.Equals(payItemNumber, PeltelinSigns.CurAssembly.Post.PayName))
                return true;

            // Comparison is ordinal and case-sensitive, so "ab" and "AB" are treated as different
            // numbers.
            foreach (PayItemEntry i in PeltelinSigns.CurAssembly.Post.PayItems)
                if (string.Equals(i.PayItemNumber, payItemNumber))
                    return true;

            return false;
        }

        /// <summary>
        /// Appends a Pay Item.
        /// </summary>
        public static void AppendPayItem()
        {
            var winAppendPayItem = new AppendPayItem();
            // Blocks until the dialog closes; DialogResult is read only afterwards.
            winAppendPayItem.ShowDialog();

            // DialogResult is a nullable bool, so a closed or cancelled dialog (false or null)
            // adds nothing.
            if (winAppendPayItem.DialogResult == true)
            {

                // A duplicate is only a warning; answering Yes still appends it, so the list can
                // hold repeated numbers.
                if (IsDuplicatePayItemNumber(winAppendPayItem.PayItemName))
                {
                    var result = MessageBox.Show(@"PayItem Number " + winAppendPayItem.PayItemName + " already exists for this post.  Continue?", "Append Pay Item", MessageBoxButton.YesNo, MessageBoxImage.Warning);

                    if (result == MessageBoxResult.No)
                        return;
                }

                PayItemEntry payItemEntry = new PayItemEntry
                {
                    PayItemNumber = winAppendPayItem.PayItemName,
                    PayItemDescription = winAppendPayItem.PayItemDescription
                };

                // The new entry always goes at the end of the list, so existing indexes used by
                // RemovePayItem stay valid.
                PeltelinSigns.CurAssembly.Post.PayItems.Add(payItemEntry);
            }
        }
    }
}
