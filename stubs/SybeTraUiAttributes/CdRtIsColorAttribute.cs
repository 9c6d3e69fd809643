// Stand-in for CdRtUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace CdRtUiAttributes.PropertyGrid
{
    /// <summary>Marks a property whose value is a colour, so the property grid edits it as one.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class IsColorAttribute : Attribute
    {
    }
}
