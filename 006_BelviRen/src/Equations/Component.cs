/*
 * Turns pipe-delimited equation text into an ordered list of typed components and back. Each piece
 * is typed by its form: operator symbols declared through EnumDisplayValueOverrideAttribute on
 * OperatorTypeEnum fields are checked first, then numbers, then reference prefixes. Equation keeps
 * the list, and Push and Pop work on its end like a stack. Its EquationText property joins the
 * components with " | " when read and reparses them when written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Interfaces;
using BelviRen.Parameters;
using BelviRen.GsaGeometry;

namespace BelviRen.Equations
{
    public class ComponentTypeHelper
    {
        /// <summary>
        /// Makes the component for one piece of an equation's text, kept as written, typed by its
        /// form: an operator symbol (+ - * / % ^), a number, a point (\\PT), parameter (\\XP)
        /// or variable (\\UV) reference, or else a function name.
        /// </summary>
        public static Component GetComponent(string text)
        {
            // The type is decided from the trimmed text, while the component keeps the original
            // untrimmed text.
            string t = (text ?? string.Empty).Trim();
            double number;
            ComponentTypeEnum type;
            // A piece is an operator when it is contained in any override text on any
            // OperatorTypeEnum field; this runs before the number test.
            if (typeof(OperatorTypeEnum).GetFields().Any(f => f.GetCustomAttributes(typeof(EnumDisplayValueOverrideAttribute), false)
                    .Cast<EnumDisplayValueOverrideAttribute>().Any(a => a.GetOverrideText().Contains(t))))
                type = ComponentTypeEnum.Operator;
            else if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(t, out number))
                type = ComponentTypeEnum.Value;
            else if (t.StartsWith(@"\\PT", StringComparison.OrdinalIgnoreCase))
                type = ComponentTypeEnum.PointRef;
            else if (t.StartsWith(@"\\XP", StringComparison.OrdinalIgnoreCase))
                type = ComponentTypeEnum.ParamRef;
            else if (t.StartsWith(@"\\UV", StringComparison.OrdinalIgnoreCase))
                type = ComponentTypeEnum.VarRef;
            else
                type = ComponentTypeEnum.Function;
            // Anything not matched above is treated as a function name.
            return new Component { Text = text, ComponentType = type };
        }
    }

    [AttributeUsage(AttributeTargets.Field)]
    public class EnumDisplayValueOverrideAttribute : Attribute
    {
        /// <summary>
        /// Holds one text or a list of texts, so one enum field can be recognised under several
        /// spellings.
        /// </summary>
        System.Collections.Generic.List<string> MyOverrideTexts = new List<string>();
        public EnumDisplayValueOverrideAttribute(string OverrideText)
        {
            MyOverrideTexts.Add(OverrideText);
        }
        public EnumDisplayValueOverrideAttribute(IEnumerable<string> OverrideTexts)
        {
            MyOverrideTexts.AddRange(OverrideTexts);
        }

        public IEnumerable<string> GetOverrideText()
        {
            return MyOverrideTexts;
        }
    }


    [Serializable]
    public class Equation
    {
        private System.Collections.Generic.List<Component> MyComponents = new List<Component>();

        public void Push(string val)
        {
            MyComponents.Add(ComponentTypeHelper.GetComponent(val));
        }

        public Component Pop()
        {
            Component retval = null;
            if (MyComponents.Count > 0)
            {
                retval = MyComponents.Last();
                // Removes the last element, pairing with Push, which appends; an empty list yields
                // null.
                MyComponents.Remove(retval);
            }

            return retval;
        }

        public void Parse(string val)
        {
            // The old components are always discarded, so parsing blank text leaves the equation
            // empty.
            MyComponents.Clear();
            if (!val.Trim().Equals(String.Empty))
            {
                // Pieces are not trimmed, so reading EquationText and writing it back turns "A|B"
                // into "A | B" and then into the texts "A " and " B", with their types unchanged.
                MyComponents.AddRange(val.Split("|".ToCharArray()).Select(c => ComponentTypeHelper.GetComponent(c)));
            }
        }

        public Stack<Component> GetComponentFifoStack()
        {
            // Building a Stack from a list pushes in list order, leaving the last component on
            // top.
            var myCompponents = new Stack<Component>(MyComponents);

            //first-in first-out order
            return new Stack<Component>(myCompponents);
        }

        public double Eval(Subassembly ActiveSubassembly, GsaGeometryHelper.GetParamValueDelegate GetParamValueMethod)
        {
            return double.NaN;
        }

        public String EquationText
        {
            get
            {
                var textSeparator = new System.Text.StringBuilder();
                try
                {
                    var first = true;
                    foreach (var s in this.MyComponents.Select(c=>c.Text))
                    {
                        if (first)
                        {
                            first = false;
                        }
                        else
                        {
                            textSeparator.Append(" | ");
                        }
                        textSeparator.Append(s);
                    }
                    return textSeparator.ToString();
                }
                finally
                {
                    // This cleanup runs after the joined string has been taken, so the returned
                    // value is unaffected.
                    textSeparator.Length = 0;
                    textSeparator = null;
                }
            }
            set { Parse(value); }
        }
    }

    [Serializable]
    public class Component
    {
        public String Text
        {
            get;
            set;
        }

        public ComponentTypeEnum ComponentType { get; set; }
    }
}
