/*
 * Supports auto-connect wiring. AutoConnectAttribute marks a property with the output parameter it
 * targets, and extension methods on components either read those markings by reflection or forward
 * lookups to the component. A null component does not throw; the methods return -1, null or an
 * empty dictionary instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BelviRen.GsaGeometry
{
    /// <summary>
    /// Valid only on properties; since AllowMultiple is not set, a property carries at most one.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class AutoConnectAttribute : Attribute
    {
        public AutoConnectAttribute(AutoConnectOutputParameters TargetAcOutputParameter)
        {
            this.TargetAcOutputParameter = TargetAcOutputParameter;
        }

        public AutoConnectOutputParameters TargetAcOutputParameter { get; private set; }
    }

    public static class AutoConnectComponentExtensions
    {
        public static int GetAlternateReferencePointId(this IHasAutoConnectOutputs component, int primaryReferencePointId)
        {
            int retVal = -1;
            if (component != null)
            {
                // This overload always passes AutoConnectContext.None; a null component gives -1
                // instead.
                retVal = component.GetAlternateReferencePointId(primaryReferencePointId, AutoConnectContext.None);
            }
            
            return retVal;
        }

        public static string GetAutoConnectOutputValue(this IHasAutoConnectOutputs component, AutoConnectOutputParameters acOutParam)
        {
            var retval = (string)null;
            if (component != null)
            {
                var fullAcOutputSet = component.GetAutoConnectOutputs();
                if (fullAcOutputSet.ContainsKey(acOutParam))
                {
                }
            }
            return retval;
        }

        /// <summary>
        /// Helper method to identify all the properties on this component instance that are targeting the input AC Output Parameter
        /// </summary>
        /// <param name="component"></param>
        /// <returns>Dictionary of key = component property name, object = AutoConnectOutputParameter Enum</returns>
        public static Dictionary<string, AutoConnectOutputParameters> AutoConnectTargetedProperties(this GsaGeometryBase component)
        {
            var retval = new Dictionary<string, AutoConnectOutputParameters>();

            if (component != null)
            {
                // GetProperties() with no arguments returns only public properties, so non-public
                // ones are never reported even if marked.
                PropertyInfo[] propInfos = component.GetType().GetProperties();
                AutoConnectAttribute acProp = null;
                foreach (var propInfo in propInfos)
                {
                    acProp = propInfo.GetCustomAttributes(typeof(AutoConnectAttribute), true).FirstOrDefault() as AutoConnectAttribute;
                    if (acProp != null)
                    {
                        // Keyed by property name, so callers can see which property feeds each
                        // output parameter; several properties may map to the same parameter.
                        retval.Add(propInfo.Name, acProp.TargetAcOutputParameter);
                    }
                }
            }
            return retval;
        }

    }
}
