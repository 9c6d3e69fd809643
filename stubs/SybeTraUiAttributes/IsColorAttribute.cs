// Stand-in for SybeTraUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace SybeTraUiAttributes.PropertyGrid
{
    /// <summary>Marks a property whose value is a colour, so the property grid edits it as one.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class IsColorAttribute : Attribute
    {
    }
}
