// Stand-in for SybeTraAppUtils (outside library, not served by any registry): copies of objects.
// Alpha and CopyAll make a deep copy through XML serialisation; PublicFieldsAndProperties copies the public members
// one level deep into a new instance.
using System;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;

namespace SybeTraAppUtils.Cloning
{
    public static class ObjectCloner
    {
        public enum CloneOptionEnum { Alpha, PublicFieldsAndProperties, CopyAll }

        public static T Clone<T>(T source, CloneOptionEnum option)
        {
            return (T)CloneObject(source, option);
        }

        public static object CloneObject(object source, CloneOptionEnum option)
        {
            if (source == null) return null;
            Type type = source.GetType();
            if (option == CloneOptionEnum.PublicFieldsAndProperties)
            {
                object copy = Activator.CreateInstance(type, true);
                foreach (FieldInfo f in type.GetFields(BindingFlags.Public | BindingFlags.Instance))
                    f.SetValue(copy, f.GetValue(source));
                foreach (PropertyInfo p in type.GetProperties(BindingFlags.Public | BindingFlags.Instance))
                    if (p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0)
                        p.SetValue(copy, p.GetValue(source, null), null);
                return copy;
            }
            XmlSerializer serializer = new XmlSerializer(type);
            using (MemoryStream stream = new MemoryStream())
            {
                serializer.Serialize(stream, source);
                stream.Position = 0;
                return serializer.Deserialize(stream);
            }
        }
    }
}
