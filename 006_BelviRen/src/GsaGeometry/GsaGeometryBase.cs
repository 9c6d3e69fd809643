using System;
using SybeTraAppUtils.Objects;
using SybeTraAppUtils.Objects.Results;
using SybeTraAppUtils.Conversion;
using System.Windows;
using SybeTraAppUtils.Utility;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// Sets the lowest feature set needed to use the geometry class; the field default is
    /// overridden by the required constructor argument.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class MinimumFeatureSetAttribute : Attribute
    {
        private readonly Enumerations.FeatureSetEnum _MinimumFeatureSet = Enumerations.FeatureSetEnum.UltimateEdition;
        public MinimumFeatureSetAttribute(Enumerations.FeatureSetEnum minimumFeatureSet)
        {
            this._MinimumFeatureSet = minimumFeatureSet;
        }

        public Enumerations.FeatureSetEnum MinimumFeatureSet
        {
            get { return this._MinimumFeatureSet; }
        }
    }

    /// <summary>
    /// Ties a geometry class to its type code.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class GeometryTypeCodeAttribute : Attribute
    {
        private readonly Enumerations.GeometryTypeCodeEnum _geomTypeCode;
        public GeometryTypeCodeAttribute(Enumerations.GeometryTypeCodeEnum geomTypeCode)
        {
            this._geomTypeCode = geomTypeCode;
        }

        public Enumerations.GeometryTypeCodeEnum GeomTypeCode
        {
            get { return this._geomTypeCode; }
        }
    }
}
