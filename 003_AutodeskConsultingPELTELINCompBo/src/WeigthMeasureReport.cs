/*
 * Configures a weight-or-volume quantity report on top of ReportItemBaseImpl, supplying fixed cell
 * locations, row ranges and the XPath used to find pay items. GetColumnIndexes picks a column set
 * from the group's unit of measure and also fills the list that UnitOfMesaure returns, so it must
 * run before that property is read. GetPayItems walks the Weight and Volume nodes of an XML
 * element and turns each into a "baseline;station;quantity" string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    class WeigthMeasureReport: ReportItemBaseImpl
    {
        #region Properties.



        /// <summary>
        /// Always includes column 2, then 11 for a weight unit or 12 for any other unit. For
        /// example, "kg" upper-cases to "KG", which matches, giving [2, 11]. A null unitOfMeasure
        /// throws on ToUpper.
        /// </summary>
        public override System.Collections.Generic.IList<int> GetColumnIndexes(PayItemGroup group)
        {
            List<int> int_l = new List<int>();
            // The list is rebuilt on every call, so UnitOfMesaure reflects only the most recent
            // group.
            _unitsOfMeasure = new List<string>();
            int_l.Add(2);
            if (WeightUnits.Contains(group.unitOfMeasure.ToUpper()))
            {
                int_l.Add(11);
                _unitsOfMeasure.Clear();
                _unitsOfMeasure.Add("13,11");
            }
            else
            {
                int_l.Add(12);
                _unitsOfMeasure.Clear();
                _unitsOfMeasure.Add("13, 12");
            }
            return int_l;
        }
        /// <summary>
        /// Stays null until GetColumnIndexes has been called at least once.
        /// </summary>
        private IList<string> _unitsOfMeasure = null;

        /// <summary>
        /// Matching is exact on the upper-cased unit, so "TONS" or "LB" fall to the non-weight
        /// column.
        /// </summary>
        IList<string> WeightUnits
        {
            get { return new List<string>() { "LBS", "TON", "KG", "T" }; }
        }

        public override int FirstPageStartingRow { get { return 14; } }
        public override int FirstPageEndingRow { get { return 32; } }
        /// <summary>
        /// Each call builds a new four-entry list, so callers can modify it without affecting later
        /// reads.
        /// </summary>
        public override IList<string> FirstPageTotalCells 
        { 
            get 
            { 
                List<string> list = new List<string>();
                list.Add("34,11");
                list.Add("34,12");
                list.Add("34,15");
                list.Add("34,16");
                return list;
            } 
        }

        public override IList<string> ProjectGrandTotalCells 
        { 
            get 
            {
                List<string> list = new List<string>();
                list.Add("35,11");
                list.Add("35,12");
                list.Add("35,15");
                list.Add("35,16");
                return list;
            } 
        }

        public override int PageStartingRow { get { return 14; } }
        public override int PageEndingRow { get { return 40; } }
        public override IList<string> PageTotalCells
        {
            get
            {
                List<string> list = new List<string>();
                list.Add("42,11");
                list.Add("42,12");
                list.Add("42,15");
                list.Add("42,16");
                return list;
            }
        }

        public override string PayItemId { get { return "7,18"; } }

        public override string PayItemDescription { get {   return "9,10"; } }

        /// <summary>
        /// The "|" makes GetPayItems run one XPath query per alternative, Weight nodes first, then
        /// Volume.
        /// </summary>
        public override string PayItemSelectNode { get { return "Items/Weight|Items/Volume"; } }

        public override IList<string> UnitOfMesaure
        {
            get { return _unitsOfMeasure; }
        }

        public override bool SupportsDualColumns
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Returns an empty list when the select string has no "|".
        /// </summary>
        public override IList<string> GetPayItems(XmlElement doc)
        {
            IList<string> locations = new List<string>();
            try
            {
                if (PayItemSelectNode.Contains("|"))
                {
                    string[] tags = PayItemSelectNode.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    foreach (string tag in tags)
                    {
                        // Reassigns the inherited node list for each tag, so after the loop it
                        // holds only the Volume matches.
                        _nodeList = doc.SelectNodes(tag);

                        foreach (XmlElement element in _nodeList)
                        {
                            var p = element.GetElementsByTagName("baselineName")[0].InnerText;
                            var s = element.GetElementsByTagName("StaToSta")[0].InnerText;
                            var a = element.GetElementsByTagName("side")[0].InnerText;
                            var q = element.GetElementsByTagName("quantity")[0].InnerText;
                            var w = element.GetElementsByTagName("remarks")[0].InnerText;
                            // Overwritten for every element, so only the last element's remarks
                            // remain afterwards.
                            FormulaUnits = w;
                            // Produces strings such as "B1;10+00;25.5"; the side value is read but
                            // not included.
                            var sb = new StringBuilder();
                            sb.Append(p);
                            sb.Append(";");
                            sb.Append(s);
                            sb.Append(";");
                            sb.Append(q);
                            locations.Add(sb.ToString());
                        }
                    }
                }

            }
            catch (Exception e)
            {
                // Any failure, such as an element missing one of the five tags, is rewrapped with
                // the original as the inner exception.
                throw new System.ApplicationException("Error reading XmlDocument for WeigthMeasureReport. Please verify the correct report type was selected.", e);
            }
            return locations;
        }

        #endregion Properties.
    }
}
