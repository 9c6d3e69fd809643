// Stand-in for AutoCAD's COM object Autodesk.AutoCAD.Interop.AcadApplication (see stubs/AutoCAD; there is no COM here):
// GetInterfaceObject makes the class of a loaded assembly whose ProgId attribute is the ProgId asked for, or that ProgId
// without its version ("X.Y.11.0" finds "X.Y"); none: the COM error AutoCAD gives.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Autodesk.AutoCAD.Interop
{
    public class AcadApplication
    {
        public object GetInterfaceObject(string progId)
        {
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try { types = assembly.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
                foreach (Type type in types)
                {
                    var attribute = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute));
                    if (attribute != null && (progId == attribute.Value || progId.StartsWith(attribute.Value + ".") &&
                        progId.Substring(attribute.Value.Length + 1).Split('.').All(p => p.Length > 0 && p.All(char.IsDigit))))
                        return Activator.CreateInstance(type, true);
                }
            }
            throw new COMException("Problem in loading application", unchecked((int)0x800401F3));
        }
    }
}
