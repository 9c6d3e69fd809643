using System;
using System.Linq;

namespace Common
{
    /// <summary>
    /// Since the PayItem.Attributes.Adhoc and the GroupEdit.attributes.adhoc are the same.
    /// Everything in PayItem.Attributes.Adhoc and GroupEdit.attributes.adhoc have
    /// the corresponding name and values initialized from the database.
    /// Name[x] = Value[x] where x is the same adhoc[x] for PayItem.Attributes.Adhoc and GroupEdit.attributes.adhoc.
    /// The other properties of type, sType, and Locked are from the AEC_MERGE_ADHOC table.
    /// </summary>
    public class Adhoc
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string sType { get; set; }
        /// <summary>
        /// The values are the text "TRUE" or "FALSE", not a bool.
        /// </summary>
        public string Locked { get; set; } //a  "TRUE" is yes, locked, a "FALSE" is false, unlocked
        public string Value { get; set; }

        public Adhoc() { }
    }
}
