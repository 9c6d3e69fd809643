/*
 * Collects the names of every layer and every text style in the active drawing's database as
 * string lists. Each method reads its symbol table inside a transaction and logs any failure
 * instead of throwing.
 */
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.Collections.Generic;

namespace BelneVel {
    public static class LabelUtility {
        public static List<string> GetLayerList() {
            List<string> output = new List<string>();
            try {
                // Objects are only opened for reading, so the transaction changes nothing in the
                // drawing.
                Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction();
                SymbolTable layers = (SymbolTable)trans.GetObject(Active.Database.LayerTableId, OpenMode.ForRead);

                foreach (ObjectId id in layers) {
                    LayerTableRecord layer = (LayerTableRecord)trans.GetObject(id, OpenMode.ForRead);
                    output.Add(layer.Name);
                }
                trans.Commit();
            } catch (Exception ex) {
                LoggerUtility.Log("LabelUtility.GetLayerList(): " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return output;
        }

        /// <summary>
        /// Uses the same pattern as GetLayerList but reads the text style table, with the same
        /// partial-result behaviour on failure.
        /// </summary>
        public static List<string> GetTextStylesList() {
            List<string> output = new List<string>();
            try {
                Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction();
                SymbolTable styles = (SymbolTable)trans.GetObject(Active.Database.TextStyleTableId, OpenMode.ForRead);

                foreach (ObjectId id in styles) {
                    TextStyleTableRecord style = (TextStyleTableRecord)trans.GetObject(id, OpenMode.ForRead);
                    output.Add(style.Name);
                }
                trans.Commit();
            } catch (Exception ex) {
                LoggerUtility.Log("LabelUtility.GetTextStylesList(): " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return output;
        }
    }
}
