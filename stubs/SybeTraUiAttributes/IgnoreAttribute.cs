// Stand-in for SybeTraUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace SybeTraUiAttributes.PropertyGrid
{
    /// <summary>Hides the property from the property grid.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class IgnoreAttribute : Attribute
    {
    }
}
