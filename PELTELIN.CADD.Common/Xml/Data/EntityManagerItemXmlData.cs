using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// The Entity Manager pay-item catalog (EntityManagerItemDatabase.xml) and the favorites files: a tree of categories,
    /// each with its items, written and read with XmlSerializer.
    /// </summary>
    [Serializable]
    public class EntityManagerItemXmlData
    {
        public List<CategoryXmlData> Categories { get; set; } = new List<CategoryXmlData>();

        public static EntityManagerItemXmlData DeserializeEntityManagerItemXmlData(string fileName)
        {
            var serializer = new XmlSerializer(typeof(EntityManagerItemXmlData));
            using (var reader = new StreamReader(fileName))
            {
                return (EntityManagerItemXmlData)serializer.Deserialize(reader);
            }
        }

        public static void SerializeEntityManagerItemXmlData(EntityManagerItemXmlData entityManagerItemXmlData, string fileName)
        {
            var serializer = new XmlSerializer(typeof(EntityManagerItemXmlData));
            using (var writer = new StreamWriter(fileName))
            {
                serializer.Serialize(writer, entityManagerItemXmlData);
            }
        }
    }
}
