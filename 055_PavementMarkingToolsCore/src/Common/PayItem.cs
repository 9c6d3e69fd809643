/*
 * PayItem pairs an icon with the Attributes element read from XML, and NonePayItem shows as an
 * empty string. PayitemDatabase is the XML root holding a tree of categories. Its Instance
 * property loads the database file on first access and keeps the result, and its lookup methods
 * search that tree. The cache is a per-object field, so each new PayitemDatabase reads the file
 * again when first asked.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Common
{
    public class PayItem
    {
        [XmlAttribute]
        public string Icon { get; set; }

        [XmlElement("Attributes")]
        public Attributes attributes { get; set; }

        /// <summary>
        /// Empty when attributes is null, a case in which ToString throws instead.
        /// </summary>
        public string Description { get { return attributes == null ? string.Empty : attributes.Description; } }



        public override string ToString()
        {

            return attributes.Description;

        }


    }
    /// <summary>
    /// Shows as an empty string wherever ToString is used for display.
    /// </summary>
    public class NonePayItem : PayItem
    {
        public override string ToString()
        {
            return string.Empty;

        }


    }

    [Serializable]
    [XmlRoot("PayitemDatabase")]
    public class PayitemDatabase
    {
        /// <summary>
        /// A private field, so XmlSerializer neither reads nor writes it.
        /// </summary>
        PayitemDatabase instance;

        public PayitemDatabase()
        { }

        /// <summary>
        /// On first access, finds the configured file, lets the user browse for one when it does
        /// not exist, and deserializes it. On cancel, a message is written and null is returned
        /// with nothing cached, so the next access tries again.
        /// </summary>
        public PayitemDatabase Instance
        {
            get
            {
                if (instance == null)
                {
                    string payitemdatabaselocation = PavementMarkingToolsCore.PayItemDBUtility.GetPIDDatabaseLocation();
                    // The configured location is saved to the user setting before its existence is
                    // checked.
                    PavementMarkingToolsCore.Properties.Settings.Default.userPayItemDatabaseLocation = payitemdatabaselocation;


                    if (!System.IO.File.Exists(payitemdatabaselocation))
                    {

                        // The chosen path replaces the configured one through the out parameter;
                        // only Canceled stops the load.
                        PavementMarkingToolsCore.UIUtility.Status status = PavementMarkingToolsCore.UIUtility.BrowseForXmlPath("Payitem Database", out payitemdatabaselocation);

                        if (status == PavementMarkingToolsCore.UIUtility.Status.Canceled)
                        {
                            Active.InfoMessage("Pay item database unavailable or not selected. \nUse entity manager to create a new pay item database.");
                            return null;
                        }

                    }
                    using (System.IO.TextReader reader = new System.IO.StreamReader(payitemdatabaselocation))
                    {
                        // Malformed XML makes Deserialize throw, and this getter does not catch
                        // it.
                        System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(PayitemDatabase));
                        instance = (PayitemDatabase)serializer.Deserialize(reader);
                    }
                }
                return instance;
            }
        }

        [XmlElement("Category")]
        public List<Category> Categories { get; set; }

        /// <summary>
        /// Depth-first: items directly in category are checked before any subcategory. The first
        /// item whose Id and Description both match by ordinal comparison wins.
        /// </summary>
        private PayItem GetPayItem(Category category, string payItemNumber, string payItemDescription)
        {
            foreach (PayItem tmppayItem in category.PayItems)
            {

                if (string.Equals(tmppayItem.attributes.Id, payItemNumber) && string.Equals(tmppayItem.attributes.Description, payItemDescription))
                    return tmppayItem;

            }

            foreach (Category tmpCategory in category.Categories)
            {

                PayItem payItem = GetPayItem(tmpCategory, payItemNumber, payItemDescription);
                if (payItem != null)
                    return payItem;

            }

            return null;

        }
        public PayItem GetPayItem(string payItemNumber, string payItemDescription)
        {

            foreach (Category category in Categories)
            {
                PayItem payItem = GetPayItem(category, payItemNumber, payItemDescription);
                if (payItem != null)
                    return payItem;
            }

            return null;

        }

        /// <summary>
        /// Same search order as above, matching on Id alone, so when Ids repeat the first one in
        /// that order is returned.
        /// </summary>
        private PayItem GetPayItem(Category category, string payItemNumber)
        {

            foreach (PayItem tmppayItem in category.PayItems)
            {

                if (string.Equals(tmppayItem.attributes.Id, payItemNumber))
                    return tmppayItem;

            }

            foreach (Category tmpCategory in category.Categories)
            {

                PayItem payItem = GetPayItem(tmpCategory, payItemNumber);
                if (payItem != null)
                    return payItem;

            }

            return null;


        }
        public PayItem GetPayItem(string payItemNumber)
        {
            foreach (Category category in Categories)
            {
                PayItem payItem = GetPayItem(category, payItemNumber);
                if (payItem != null)
                    return payItem;
            }

            return null;

        }

        /// <summary>
        /// Returns the PayItems list of the Pavement Markers category under the top-level Pavement
        /// Markings category, with both titles matched exactly. That list is the database's own,
        /// not a copy. When either category is missing, a new empty list is returned.
        /// </summary>
        public List<PayItem> GetMarkers()
        {

            foreach (Category tmp in Categories)
            {
                if (string.Equals(tmp.Title, @"Pavement Markings"))
                {
                    foreach (Category pavementMarkerscategory in tmp.Categories)
                    {
                        if (string.Equals(pavementMarkerscategory.Title, @"Pavement Markers"))
                        {
                            return pavementMarkerscategory.PayItems;
                        }
                    }
                }
            }

            return new List<PayItem>();
        }




    }
}
