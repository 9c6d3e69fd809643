/*
 * Provides static helpers that look up a named value in a geometry record and turn an
 * IntellassemblyDataRecord into a string and back. The string from
 * SerializeIntellassemblyDataRecord is read with StreamReader's default decoding, and
 * DeserializeIntellassemblyDataRecord encodes it back to UTF-8 bytes before handing it to the same
 * serialization library.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.Collections.Generic;

using SybeTraAppUtils.Serialization;



namespace TordaVel {
    public static class Utilities {
        /// <summary>
        /// Callback signature that takes the current station plus target and baseline handles and
        /// yields critical station data.
        /// </summary>
        public delegate IEnumerable<CriticalStationData> IntersectOffsetTargetDelegate(double CurrentStation, long TargetHandle, long BaselineHandle);

        public static object GetRecordDataValue(string name, GeometryRecord src) {
            object val = null;

            if (src != null) {
                // When several entries share the name, the first one wins; a null record or no
                // match returns null.
                IEnumerable<NameStringValuePair> recordData = from rd in src.RecordData
                                                                    where rd.Name == name
                                                                    select rd;

                if (recordData != null && recordData.Count() > 0) {
                    val = recordData.First().Value;
                }

            }

            return val;
        }

        public static string SerializeIntellassemblyDataRecord(IntellassemblyDataRecord value) {
            string  res = string.Empty;

            using (MemoryStream mStr = SerializationUtilities.SerializeToMemoryStream(value)) {
                using (StreamReader sr = new StreamReader(mStr)) {
                    // Rewinds so the read starts at the beginning wherever the serializer left the
                    // stream position.
                    sr.BaseStream.Position = 0;
                    res = sr.ReadToEnd();
                }
            }

            return res;
        }

        public static IntellassemblyDataRecord DeserializeIntellassemblyDataRecord(string SerializedData) {
            // UTF-8 matches the default decoding used when the string was produced.
            byte[] serializedBytes = Encoding.UTF8.GetBytes(SerializedData);

            IntellassemblyDataRecord res = SerializationUtilities.Deserialize<IntellassemblyDataRecord>(new MemoryStream(serializedBytes));

            return res;
        }

    }
}
