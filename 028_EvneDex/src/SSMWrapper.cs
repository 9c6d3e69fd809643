/*
 * Opens a sheet set database through the sheet set manager and collects its named subsets. Load
 * must run first: it replaces any open database and leaves db null on failure, so GetSubsets then
 * returns an empty list. GetSubsets locks the database around a walk of the sheet set's
 * enumerator.
 */
using ACSMCOMPONENTS25Lib;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EvneDex
{
    class SSMWrapper
    {
        public AcSmDatabase db = null;
        public AcSmSheetSetMgr mgr = null;
        public void Load(string db_path) {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            // The previous database is closed through the old manager before both fields are
            // replaced.
            if (mgr != null && db != null) mgr.Close(db);
            db = new AcSmDatabase();
            mgr = new AcSmSheetSetMgr();
            try
            {
                db = mgr.OpenDatabase(db_path, false);
            }catch (Exception e)
            {
                ed.WriteMessage(e.ToString());
                // A null db marks a failed open, which callers see as an empty subset list.
                db = null;
            }
        }
        public List<AcSmSubset> GetSubsets()
        {
            List<AcSmSubset> subsets = new List<AcSmSubset>();
            if (db == null) return subsets;
            db.LockDb(db);
            AcSmSheetSet ss = db.GetSheetSet();
            // Only components returned directly by this enumerator are examined; the loop does not
            // descend into a subset's own contents.
            ProcessEnumerator(ss.GetSheetEnumerator(), subsets);
            db.UnlockDb(db);
            return subsets;
        }
        private void ProcessEnumerator(IAcSmEnumComponent iter, List<AcSmSubset> subsets)
        {
            IAcSmComponent component;
            while ((component = iter.Next()) != null)
            {
                string typeName = component.GetTypeName();

                switch (typeName)
                {
                    case "AcSmSubset":
                        try
                        {
                            AcSmSubset subset = (AcSmSubset)component;
                            string name = subset.GetName();
                            if (!string.IsNullOrEmpty(name))
                            {
                                // Subsets with an empty or null name, and any whose cast or name
                                // lookup throws, are left out.
                                subsets.Add(subset);
                            }
                        }
                        catch { }
                        break;
                }
            }
        }
    }
}
