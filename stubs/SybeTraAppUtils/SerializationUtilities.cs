// Stand-in for SybeTraAppUtils (outside library, not served by any registry): XML serialisation to and from streams,
// handed on to System.Xml.Serialization.XmlSerializer.
using System.IO;
using System.Xml.Serialization;

namespace SybeTraAppUtils.Serialization
{
    public static class SerializationUtilities
    {
        /// <summary>Writes value as XML (UTF-8) into a new stream, left positioned at its end.</summary>
        public static MemoryStream SerializeToMemoryStream<T>(T value)
        {
            MemoryStream stream = new MemoryStream();
            new XmlSerializer(typeof(T)).Serialize(stream, value);
            return stream;
        }

        /// <summary>Reads a T back from XML in stream.</summary>
        public static T Deserialize<T>(Stream stream)
        {
            return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
        }
    }
}
