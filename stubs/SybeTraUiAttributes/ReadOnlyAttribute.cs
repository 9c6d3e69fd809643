// Stand-in for SybeTraUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace SybeTraUiAttributes.PropertyGrid
{
    /// <summary>Shows the property in the property grid without letting it be edited.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class ReadOnlyAttribute : Attribute
    {
    }
}
