using System;
using SybeTraAppUtils.Objects;
using SybeTraAppUtils.Objects.Results;
using SybeTraAppUtils.Conversion;
using System.Windows;
using SybeTraAppUtils.Utility;
using BelviRen.SaGeometryBase;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;
using MideLia;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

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

    /// <summary>
    /// One geometry component (step) of a subassembly: its id, its type code, its hidden flag and
    /// the calls the subassembly makes on every step. A step that makes nothing keeps the empty
    /// defaults here.
    /// </summary>
    [Serializable]
    public abstract class GsaGeometryBase : TaggedItemBase
    {
        [NonSerialized]
        private Subassembly _ParentSubassembly;

        protected GsaGeometryBase()
        {
            GeometryId = -1;
            IsHidden = "No";
        }

        public Subassembly GetParentSubassembly()
        {
            return _ParentSubassembly;
        }

        public void SetParentSubassembly(Subassembly ParentSubassembly)
        {
            _ParentSubassembly = ParentSubassembly;
        }

        /// <summary>The step's position in the subassembly's geometry list.</summary>
        public int GeometryId { get; set; }

        [XmlIgnore]
        public GeometryTypeCodeEnum GeometryTypeCode
        {
            get { return GetMyGeometryTypeCode(); }
        }

        /// <summary>"Yes"/"True" (any case) hides what the step makes.</summary>
        public string IsHidden { get; set; }

        [XmlIgnore]
        public bool IsSelected { get; set; }

        public bool IsGeomObjectHidden()
        {
            string flag = (IsHidden ?? string.Empty).Trim().ToUpperInvariant();
            return flag.StartsWith("Y") || flag.StartsWith("T");
        }

        /// <summary>The code given by the class's GeometryTypeCode attribute.</summary>
        protected virtual GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            GeometryTypeCodeAttribute attr = GetType().GetCustomAttributes(typeof(GeometryTypeCodeAttribute), true).OfType<GeometryTypeCodeAttribute>().FirstOrDefault();
            return attr == null ? default(GeometryTypeCodeEnum) : attr.GeomTypeCode;
        }

        /// <summary>
        /// Sets the property called PropertyName from its text form (as QuickSerialize wrote it);
        /// an unknown name is ignored.
        /// </summary>
        public void ApplyPropertyValue(string PropertyName, string Value)
        {
            PropertyInfo prop = GetType().GetProperty(PropertyName, BindingFlags.Public | BindingFlags.Instance);
            if (prop == null || !prop.CanWrite) return;
            object converted = prop.PropertyType == typeof(string) ? Value
                : TypeDescriptor.GetConverter(prop.PropertyType).ConvertFromInvariantString(Value);
            prop.SetValue(this, converted, null);
        }

        public virtual bool IsGetGeometryImplemented()
        {
            return false;
        }

        /// <summary>
        /// Makes the step's points, links and shapes. The base makes none and succeeds; steps call
        /// it first to start from empty lists.
        /// </summary>
        public virtual bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            Points = new List<ISaPointBase>();
            Links = new List<ISaLinkBase>();
            Shapes = new List<ISaShapeBase>();
            return true;
        }

        [Obsolete()]
        public virtual Point[] GetLayoutGeometry(GetPointCoordsDelegate GetPointGeometryMethod)
        {
            return new Point[] { };
        }

        public virtual bool UseGetLabelText()
        {
            return false;
        }

        public virtual string GetNonGeometryLabelText()
        {
            return string.Empty;
        }

        public virtual string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            return string.Empty;
        }

        public virtual string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            return string.Empty;
        }

        public virtual string GetShapeLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            return string.Empty;
        }

        /// <summary>The problems that keep the step from running; none in the base.</summary>
        public virtual IEnumerable<string> FindErrors()
        {
            return new List<string>();
        }

        /// <summary>False (and no name) unless a step shows a property under another name.</summary>
        public virtual bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = null;
            return false;
        }

        public virtual IEnumerable<string> ValidatePlatform(string PlatformDescriptor)
        {
            return new List<string>();
        }

        public virtual IEnumerable<string> GetHiddenPropertyNames()
        {
            return new List<string>();
        }

        public virtual IEnumerable<string> GetLockedProperties(FeatureSetEnum featureSet)
        {
            return new List<string>();
        }

        protected virtual IEnumerable<string> GetModifiedVariablesImplement()
        {
            return new List<string>();
        }

        protected virtual IEnumerable<string> GetModifiedParamsImplement()
        {
            return new List<string>();
        }

        // The ids of the points, links and shapes the step makes, in the order new ids are given.
        public virtual List<string> GetMyPointIds()
        {
            return new List<string>();
        }

        public virtual List<string> GetMyLinkIds()
        {
            return new List<string>();
        }

        public virtual List<string> GetMyShapeIds()
        {
            return new List<string>();
        }

        public virtual void SetMyPointIds(int seed) { }

        public virtual void SetMyLinkIds(int seed) { }

        public virtual void SetMyShapeIds(int seed) { }

        public virtual void OffsetPointIds(int Offset, int StartAt) { }

        public virtual void OffsetLinkIds(int Offset, int StartAt) { }

        public virtual void OffsetShapeIds(int Offset, int StartAt) { }

        public virtual int NumPoints()
        {
            return GetMyPointIds().Count;
        }

        public virtual int NumLinks()
        {
            return GetMyLinkIds().Count;
        }

        public virtual int NumShapes()
        {
            return GetMyShapeIds().Count;
        }
    }
}
