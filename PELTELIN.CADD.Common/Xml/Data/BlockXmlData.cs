using System;
using System.Collections.Generic;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>The block library: the drawing files that hold library blocks.</summary>
    [Serializable]
    public class BlockXmlData
    {
        public List<BlockFileXmlData> BlockFiles { get; set; } = new List<BlockFileXmlData>();
    }
}
