using BelviRen.GsaGeometry;
using System;

namespace BelviRen
{
    /// <summary>
    /// Marker with no data. It may be applied more than once and is inherited by derived classes.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
    public class SuppressBaseGeometrySubcategoriesAttribute : System.Attribute
    {
        // Attribute specific fields and methods.
        public SuppressBaseGeometrySubcategoriesAttribute()
        {
        }
    }

    /// <summary>
    /// Classes that wish to trigger a dynamic property refresh of the property window based on a call to RefreshPropertyTab in the GsaGeometryBase class.
    /// Add the Refresh attribute and derive from GsaGeometryBase.
    /// </summary>
    public class TriggerDynamicPropertyRefreshAttribute : System.Attribute
    {
        // Attribute specific fields and methods.
        public TriggerDynamicPropertyRefreshAttribute()
        {
        }
    }
}


namespace BelviRen.SaUtils
{
    /// <summary>
    ///  event argument for when a dynamically declared output parameter changes
    /// </summary>
    public class UpdateOutputParamEventArgs : EventArgs
    {
        public string Name { get; set; }

        /// <summary>
        /// Typed as IConvertible so values of different primitive types can be carried.
        /// </summary>
        public IConvertible val { get; set; }
    }
}


namespace BelviRen
{
    /// <summary>
    /// BelviRen specific attribute for when a geometry ID property value is changed by the property grid.
    /// </summary>
    [AttributeUsageAttribute(AttributeTargets.Property)]
    public class TriggerUpdateGeomComponentIdsAttribute : System.Attribute
    {
        // Attribute specific fields and methods.
        public TriggerUpdateGeomComponentIdsAttribute()
        {
        }
    }


    #region UpdateProjectNameEventArgs

    /// <summary>
    /// Carries the new name. SubassemblyCatalog raises it with a null sender.
    /// </summary>
    public class UpdateProjectNameEventArgs : EventArgs
    {
        public UpdateProjectNameEventArgs(string NewProjectName) :base()
        {
            MyProjectName = NewProjectName;    
        }

        public string GetProjectName() 
        {
            return MyProjectName;
        }

        private string MyProjectName = string.Empty;

    }

    #endregion UpdateProjectNameEventArgs

}
