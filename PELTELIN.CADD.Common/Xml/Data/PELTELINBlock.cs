using System;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>A block of the block library, by name.</summary>
    [Serializable]
    public class PELTELINBlock
    {
        public string BlockName { get; set; } = "";
    }
}
