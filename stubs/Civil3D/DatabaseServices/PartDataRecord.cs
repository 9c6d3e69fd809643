// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartDataRecord (see stubs/Civil3D): a part's data fields; a
// field asked for and missing throws, as in Civil 3D.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil.DatabaseServices
{
    public class PartDataRecord
    {
        internal List<PartDataField> Fields { get; } = new List<PartDataField>();

        public PartDataField[] GetAllDataFields() => Fields.ToArray();

        public PartDataField GetDataFieldBy(PartContextType context) =>
            Fields.FirstOrDefault(f => f.Context == context) ?? throw new Exception(ErrorStatus.KeyNotFound, "no part data field " + context);

        /// <summary>By the field's name or its context string.</summary>
        public PartDataField GetDataFieldBy(string name) =>
            Fields.FirstOrDefault(f => f.Name == name || f.ContextString == name) ?? throw new Exception(ErrorStatus.KeyNotFound, "no part data field " + name);
    }
}
