/*
 * Declares two internal classes, CompareValues_Simple and IsMatch, each with no fields, properties
 * or methods, so each only names a type.
 */
using SybeTraAppUtils.Objects;
using SybeTraAppUtils.Utility;
using SybeTraAppUtils.Conversion;
using System.Windows;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Objects.Results;
using BelviRen.SaUtils;
using BelviRen.Utilities;

namespace BelviRen.GsaGeometry.Logical.SimpleComparisons
{
    internal class CompareValues_Simple
    {
    }

    internal class IsMatch
    {
    }
}
