// Stand-in for CdRtUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace CdRtUiAttributes.PropertyGrid
{
    /// <summary>Shows the property in the property grid without letting it be edited.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class ReadOnlyAttribute : Attribute
    {
    }
}
