using System;
using System.Collections.Generic;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>One drawing file of the block library and the names of the blocks it defines.</summary>
    [Serializable]
    public class BlockFileXmlData
    {
        public string FileName { get; set; } = "";
        public List<PELTELINBlock> BlockNames { get; set; } = new List<PELTELINBlock>();
    }
}
