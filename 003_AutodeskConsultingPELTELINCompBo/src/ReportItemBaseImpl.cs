using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// The parts the computation-book reports share: reading the pay item file (QTOProject, each group's pay items by
    /// group description, each group's formula unit) and the layout of the Florida 700-050 forms: pay item id and
    /// description in the heading, rows 14-32 on the first sheet and 14-40 on each continuation sheet, the unit of
    /// measure above the quantity column, page totals below the rows and the project total below the first sheet's.
    /// A pay item is read from the elements PayItemSelectNode names under its group ('|' between several) into
    /// "field;field;..." from ItemFields; the first field is not written, the others go to GetColumnIndexes' columns.
    /// </summary>
    abstract class ReportItemBaseImpl : IPayItemSpreadSheet
    {
        protected XmlNodeList _nodeList;
        private QTOProject _qtoProject;
        private Dictionary<string, IList<string>> _groupPayItems;

        public virtual string PayItemSelectNode { get { return "Items/Item"; } }
        public virtual string GroupSelectNode { get { return "/QTOProject/PayityemGroups/PayityemGroup"; } }
        public virtual bool SupportsDualColumns { get { return false; } }
        public virtual int PageEndingRow { get { return 40; } }
        public virtual int PageStartingRow { get { return 14; } }
        public virtual int FirstPageEndingRow { get { return 32; } }
        public virtual int FirstPageStartingRow { get { return 14; } }
        public virtual int TotalRowsPerSheet { get { return PageEndingRow - PageStartingRow + 1; } }
        public virtual int FirstPageTotalRows { get { return FirstPageEndingRow - FirstPageStartingRow + 1; } }

        /// <summary>
        /// What the template holds without copies: the first sheet and one continuation sheet.
        /// </summary>
        public virtual int TotalRows { get { return FirstPageTotalRows + TotalRowsPerSheet; } }

        public virtual IList<string> PageTotalCells { get { return Cells(42, QuantityColumn); } }
        public virtual IList<string> FirstPageTotalCells { get { return Cells(34, QuantityColumn); } }
        public virtual IList<string> ProjectGrandTotalCells { get { return Cells(35, QuantityColumn); } }
        public virtual string PayItemId { get { return "7,18"; } }
        public virtual string PayItemDescription { get { return "9,10"; } }
        public virtual IList<string> UnitOfMesaure { get { return Cells(13, QuantityColumn); } }
        public string SourceFile { get; set; }
        public string FormulaUnits { get; set; }

        /// <summary>
        /// The column the quantities go to and are totalled in.
        /// </summary>
        protected virtual int QuantityColumn { get { return 11; } }

        /// <summary>
        /// The child elements of a pay item read into its entry, in order.
        /// </summary>
        protected virtual string[] ItemFields { get { return new[] { "baselineName", "StaToSta", "side", "quantity" }; } }

        public QTOProject QTOProject
        {
            get
            {
                if (_qtoProject == null)
                {
                    ReadXmlFile();
                }
                return _qtoProject;
            }
        }

        public Dictionary<string, IList<string>> GroupPayItems
        {
            get
            {
                if (_groupPayItems == null)
                {
                    ReadXmlFile();
                }
                return _groupPayItems;
            }
        }

        /// <summary>
        /// Station, side and quantity.
        /// </summary>
        public virtual IList<int> GetColumnIndexes(PayItemGroup group)
        {
            return new List<int> { 2, 5, QuantityColumn };
        }

        /// <summary>
        /// Each pay item's ItemFields joined by ';'. FormulaUnits takes the remarks of the last item read.
        /// </summary>
        public virtual IList<string> GetPayItems(XmlElement e)
        {
            IList<string> items = new List<string>();
            try
            {
                foreach (string tag in PayItemSelectNode.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
                {
                    _nodeList = e.SelectNodes(tag);
                    foreach (XmlElement element in _nodeList)
                    {
                        List<string> values = new List<string>();
                        foreach (string field in ItemFields)
                        {
                            values.Add(element.GetElementsByTagName(field)[0].InnerText);
                        }
                        FormulaUnits = element.GetElementsByTagName("remarks")[0].InnerText;
                        items.Add(string.Join(";", values));
                    }
                }
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Error reading XmlDocument for " + GetType().Name + ". Please verify the correct report type was selected.", ex);
            }
            return items;
        }

        /// <summary>
        /// Reads SourceFile: the project, each group's pay items (by group description) and each group's formula unit.
        /// </summary>
        public virtual QTOProject ReadXmlFile()
        {
            QTOProject project;
            using (StreamReader reader = new StreamReader(SourceFile))
            {
                project = (QTOProject)new XmlSerializer(typeof(QTOProject)).Deserialize(reader);
            }
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(SourceFile);

            Dictionary<string, IList<string>> groupPayItems = new Dictionary<string, IList<string>>();
            int index = 0;
            foreach (XmlElement groupElement in doc.SelectNodes(GroupSelectNode))
            {
                PayItemGroup group = project.PayItemGroups[index++];
                FormulaUnits = null;
                groupPayItems[group.itemGroupDescription] = GetPayItems(groupElement);
                group.FormulaUnit = FormulaUnits;
            }
            _qtoProject = project;
            _groupPayItems = groupPayItems;
            return project;
        }

        protected static IList<string> Cells(int row, params int[] columns)
        {
            List<string> cells = new List<string>();
            foreach (int column in columns)
            {
                cells.Add(row + "," + column);
            }
            return cells;
        }
    }
}
