using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows;
using System.Xml;
using System.Xml.Serialization;

namespace BelviRen.Utilities
{
    /// <summary>
    /// XML serialisation of objects to text and to files. The owner window and filter are for a
    /// file dialog, which is shown only when no file name is given; here no dialog can open, so a
    /// blank name means nothing is read or written.
    /// </summary>
    public static class Serialization
    {
        public static string SerializeToString<T>(this T value, bool indent)
        {
            XmlWriterSettings settings = new XmlWriterSettings { Indent = indent, OmitXmlDeclaration = !indent };
            StringBuilder sb = new StringBuilder();
            using (XmlWriter writer = XmlWriter.Create(sb, settings))
            {
                new XmlSerializer(value == null ? typeof(T) : value.GetType()).Serialize(writer, value);
            }
            return sb.ToString();
        }

        /// <summary>Writes value to fileName; false when there is no name, or the file exists and overwrite is off.</summary>
        public static bool Serialize<T>(T value, ref string fileName, Window owner, string filter, bool promptForFileName, bool overwrite)
        {
            if (string.IsNullOrWhiteSpace(fileName)) return false;
            if (File.Exists(fileName) && !overwrite) return false;
            using (FileStream stream = File.Create(fileName))
            {
                new XmlSerializer(typeof(T)).Serialize(stream, value);
            }
            return true;
        }

        /// <summary>The object read from fileName, or the type's default when the file is missing or not a T.</summary>
        public static T Deserialize<T>(ref string fileName, Window owner, string filter, bool fileMustExist, IEnumerable<string> recentFileNames)
        {
            if (string.IsNullOrWhiteSpace(fileName) || !File.Exists(fileName)) return default(T);
            try
            {
                using (FileStream stream = File.OpenRead(fileName))
                {
                    return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
                }
            }
            catch (InvalidOperationException)
            {
                return default(T);
            }
        }
    }
}
