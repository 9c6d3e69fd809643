// Stand-in for CdRtUiAttributes (outside library, not served by any registry): a property-grid marker attribute.
using System;

namespace CdRtUiAttributes.PropertyGrid
{
    /// <summary>Hides the property from the property grid.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class IgnoreAttribute : Attribute
    {
    }
}
