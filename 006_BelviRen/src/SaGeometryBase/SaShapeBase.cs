/*
 * Holds a shape as a list of links, which it exposes as the live list and can replace wholesale.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelviRen.SaGeometryBase
{
    /// <summary>
    /// Represents a GSA Shape in a Sub-assembly
    /// </summary>
    [Serializable]
    public class SaShapeBase
        : SaGeometryBase, ISaShapeBase
    {
        public SaShapeBase() : base()
        {
        }

        public override string ToString()
        {
            return string.Format("ShapeId = {0}; Code = {1}; Exists = {2}; LinkCount = {3}",
                Id.ToString(),
                Codes.ToString(),
                Exists.ToString(),
                _SaLinks.Count());
        }

        /// <summary>
        /// GetSaLinks returns this same list object, and SetSaLinks swaps in the caller's list
        /// without copying it.
        /// </summary>
        private List<ISaLinkBase> _SaLinks = new List<ISaLinkBase>();

        public List<ISaLinkBase> GetSaLinks()
        {
            return _SaLinks;
        }

        public void SetSaLinks(List<ISaLinkBase> links)
        {
            _SaLinks = links;
        }
    }
}
