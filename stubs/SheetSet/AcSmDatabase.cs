// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmDatabase (see stubs/SheetSet): one sheet set file, in the stand-in's
// own XML: <SheetSet Name NewSheetLocation PromptForDwt> holding <Property Name Flags Value/>, <Subset Name> and
// <Sheet Title Number Layout File/> elements. Changes need the database locked; UnlockDb writes them to the file (or, with
// bCommit false, reads the file back).
using System;
using System.Linq;
using System.Xml.Linq;

namespace ACSMCOMPONENTS25Lib
{
    public class AcSmDatabase : IAcSmPersist
    {
        private string fileName = "";
        private AcSmSheetSet sheetSet;
        private AcSmLockStatus lockStatus = AcSmLockStatus.AcSmLockStatus_UnLocked;

        public AcSmDatabase GetDatabase() => this;
        public string GetFileName() => fileName;
        public AcSmSheetSet GetSheetSet() => sheetSet;
        public AcSmLockStatus GetLockStatus() => lockStatus;

        public void LockDb(object pObject)
        {
            if (lockStatus != AcSmLockStatus.AcSmLockStatus_UnLocked) throw new InvalidOperationException("The sheet set database is already locked.");
            lockStatus = AcSmLockStatus.AcSmLockStatus_Locked_Local;
        }

        public void UnlockDb(object pObject, bool bCommit = true)
        {
            if (lockStatus != AcSmLockStatus.AcSmLockStatus_Locked_Local) throw new InvalidOperationException("The sheet set database is not locked.");
            if (bCommit) Save();
            else Load(fileName);
            lockStatus = AcSmLockStatus.AcSmLockStatus_UnLocked;
        }

        internal void CheckLocked()
        {
            if (lockStatus != AcSmLockStatus.AcSmLockStatus_Locked_Local) throw new InvalidOperationException("The sheet set database must be locked to change it.");
        }

        internal void Load(string path)
        {
            XElement root = XDocument.Load(path).Root;
            if (root == null || root.Name != "SheetSet") throw new FormatException(path + " is not a sheet set file.");
            fileName = path;
            sheetSet = new AcSmSheetSet { Database = this, Name = (string)root.Attribute("Name") ?? "", PromptForDwt = (bool?)root.Attribute("PromptForDwt") ?? true };
            sheetSet.NewSheetLocation.SetFileName((string)root.Attribute("NewSheetLocation"));
            foreach (XElement p in root.Elements("Property"))
            {
                var value = new AcSmCustomPropertyValue();
                value.SetValue((string)p.Attribute("Value"));
                value.SetFlags((PropertyFlags)Enum.Parse(typeof(PropertyFlags), (string)p.Attribute("Flags") ?? "CUSTOM_SHEETSET_PROP"));
                value.Database = this;
                sheetSet.PropertyBag.Properties.Add(new System.Collections.Generic.KeyValuePair<string, AcSmCustomPropertyValue>((string)p.Attribute("Name"), value));
            }
            ReadComponents(root, sheetSet);
        }

        private void ReadComponents(XElement element, AcSmSubset owner)
        {
            foreach (XElement e in element.Elements())
            {
                if (e.Name == "Sheet")
                    owner.Components.Add(new AcSmSheet
                    {
                        Database = this, Title = (string)e.Attribute("Title") ?? "", Number = (string)e.Attribute("Number") ?? "",
                        LayoutName = (string)e.Attribute("Layout") ?? "", FileName = (string)e.Attribute("File") ?? ""
                    });
                else if (e.Name == "Subset")
                {
                    var subset = new AcSmSubset { Database = this, Name = (string)e.Attribute("Name") ?? "" };
                    ReadComponents(e, subset);
                    owner.Components.Add(subset);
                }
            }
        }

        private void Save()
        {
            var root = new XElement("SheetSet", new XAttribute("Name", sheetSet.Name),
                new XAttribute("NewSheetLocation", sheetSet.NewSheetLocation.GetFileName()), new XAttribute("PromptForDwt", sheetSet.PromptForDwt),
                sheetSet.PropertyBag.Properties.Select(p => new XElement("Property", new XAttribute("Name", p.Key),
                    new XAttribute("Flags", p.Value.GetFlags()), new XAttribute("Value", Convert.ToString(p.Value.GetValue())))),
                Components(sheetSet));
            new XDocument(root).Save(fileName);
        }

        private static XElement[] Components(AcSmSubset subset) => subset.Components.Select(c => c is AcSmSheet sheet
            ? new XElement("Sheet", new XAttribute("Title", sheet.Title), new XAttribute("Number", sheet.Number),
                new XAttribute("Layout", sheet.LayoutName), new XAttribute("File", sheet.FileName))
            : new XElement("Subset", new XAttribute("Name", c.GetName()), Components((AcSmSubset)c))).ToArray();
    }
}
