/*
 * String holder for one custom attribute; Block.SetXData joins its Name, Type, Locked and Value
 * and leaves sType out.
 */
using System;

namespace Common
{
    public class Adhoc
    {

        public string Name { get; set; }
        public string Type { get; set; }
        public string sType { get; set; }
        public string Locked { get; set; }
        public string Value { get; set; }

        public Adhoc()
        { }

    }
}
