/*
 * Holds an ordered set of conditions plus a free-text description, and gives each condition a
 * reference back to the list it sits in. The Conditions setter refills the one internal list in
 * place and points every incoming condition's parent at it, which is what Condition.HasSiblings
 * counts against. Each Condition carries two operand strings, a comparator, a tolerance, a
 * multiple-offset string and a logical operator, and prints itself as "[Value0] <Comparator>
 * [Value1]".
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry
{
    [global::System.Serializable()]
    public class ComplexCondition
    {
        /// <summary>
        /// Conditions are given this list object as their parent, so it is cleared and refilled in
        /// place rather than replaced; a new list would cut existing conditions off from their
        /// siblings.
        /// </summary>
        private List<Condition> MyConditionList = new List<Condition>();

        public ComplexCondition()
        {
            this.Description = string.Empty;
        }

        /// <summary>
        /// The getter hands back a copy array, so changing it does not touch the stored list; the
        /// setter clears the list, sets each new condition's parent, then adds them in the given
        /// order.
        /// </summary>
        public Condition[] Conditions
        {
            get
            {
                return MyConditionList.ToArray();
            }
            set
            {
                MyConditionList.Clear();
                foreach(Condition cond in value)
                {
                    cond.SetParent(MyConditionList);
                }
                MyConditionList.AddRange(value);
            }
        }

        /// <summary>
        /// Returns the live list, so additions or removals made through it change what HasSiblings
        /// sees for conditions parented to it.
        /// </summary>
        public List<Condition> GetConditionsSource()
        {
            return MyConditionList;
        }

        public string Description { get; set; }

        public override string ToString()
        {
            // A description of only whitespace, such as "   ", counts as blank and shows as
            // "{...}".
            return Description.Trim() != string.Empty ? Description : "{...}";
        }
    }

    [global::System.Serializable()]
    public class Condition
    {
        public enum OperatorEnum
        {
            And,
            Nand,
            Or,
            Nor,
            Xor
        }

        /// <summary>
        /// Null until SetParent is called, and HasSiblings needs it set.
        /// </summary>
        private IEnumerable<Condition> MyParent;

        public Condition()
        {
            this.Value0 = string.Empty;
            this.Value1 = string.Empty;
            this.Comparator = ConditionalComparatorEnum.EqualTo;
            this.Tolerance = "0.0";
            this.Operator = OperatorEnum.And;
            this.IsMultipleOffset = "0.0";
        }

        public string Value0 { get; set; }
        public string Value1 { get; set; }
        public ConditionalComparatorEnum Comparator { get; set; }
        public string Tolerance { get; set; }
        public string IsMultipleOffset { get; set; }
        public OperatorEnum Operator { get; set; }

        /// <summary>
        /// True only when the parent holds at least two items and includes this condition; in a
        /// parent list of one it returns false.
        /// </summary>
        public bool HasSiblings()
        {
            return this.MyParent.Count() > 1 && this.MyParent.Contains(this);
        }

        public void SetParent(IEnumerable<Condition> parent)
        {
            MyParent = parent;
        }

        public IEnumerable<Condition> GetParent()
        {
            return MyParent;
        }

        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.Append("[" + Value0 + "]");
            sb.Append(" <" + Comparator + "> ");
            sb.Append("[" + Value1 + "]");
            return sb.ToString();
        }
    }
}
