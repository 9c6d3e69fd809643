// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Xrecord (see stubs/AutoCAD): a list of TypedValues in a dictionary.
using System.Linq;
using System.Xml.Linq;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Xrecord : DBObject
    {
        public ResultBuffer Data { get; set; }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Data == null) return;
            foreach (TypedValue v in Data.AsArray())
                filer.Element.Add(new XElement("value", new XAttribute("code", v.TypeCode), DxfValue.Format(v)));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            TypedValue[] values = filer.Element.Elements("value")
                .Select(v => DxfValue.Parse((int)v.Attribute("code"), v.Value, Database)).ToArray();
            Data = values.Length == 0 ? null : new ResultBuffer(values);
        }
    }
}
