/*
 * Reads and changes layer assignments in the active drawing. It checks whether a layer name
 * exists, moves entities onto a layer that is named directly or taken from a source entity, and
 * makes a layer current. Each method opens the layer table from the active document's database in
 * its own transaction. IsLayerInActiveDocument and SetActiveLayer lock the document first.
 * ChangeObjectLayer and SetObjectLayer open entities for write without taking a lock themselves.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Publishing;
using System.Collections.Generic;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20
{
    public class Layers
    {
        public static bool IsLayerInActiveDocument(string layerName)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;
            ObjectIdCollection selectedObjectIds = new ObjectIdCollection();
            using (acDoc.LockDocument())
            {
                using (Transaction Tx = acCurDb.TransactionManager.StartTransaction())
                {
                    LayerTable? acLyrTbl;
                    acLyrTbl = (LayerTable)Tx.GetObject(acCurDb.LayerTableId, OpenMode.ForRead);
                    // Has is a plain name lookup in the layer table, so no layer record is opened
                    // to answer the question.
                    if (acLyrTbl.Has(layerName))
                    {
                        // Returning from inside both using blocks disposes the transaction
                        // uncommitted and releases the lock; since the table was only read,
                        // nothing is lost.
                        return true;
                    }

                    Tx.Commit();
                }
            }

            return false;
        }

        /// <summary>
        /// Copies the layer name of the source entity onto every target entity, all within one
        /// transaction.
        /// </summary>
        public static void ChangeObjectLayer(ObjectId sourceObjectId, List<ObjectId> targetObjectIds)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor acDocEd = acDoc.Editor;
            Database acCurDb = acDoc.Database;
            using (Transaction Tx = acCurDb.TransactionManager.StartTransaction())
            {
                LayerTable? acLyrTbl;
                acLyrTbl = Tx.GetObject(acCurDb.LayerTableId, OpenMode.ForRead) as LayerTable;

                Entity ent = Tx.GetObject(sourceObjectId, OpenMode.ForRead) as Entity;

                string tmpLayerName = ent.Layer; // save the new layername to a variable so we don't have to constantly check for it

                // A missing layer is only reported here; unlike SetObjectLayer, the method does
                // not return, and the loop below still assigns the name.
                if (!acLyrTbl.Has(tmpLayerName))
                {
                    acDocEd.WriteMessage("\nLayer Not Found: " + tmpLayerName);
                }

                foreach (ObjectId targetObjectId in targetObjectIds)
                {
                    // Ids whose objects are not entities give null from the cast and are skipped;
                    // one message is written per entity actually changed.
                    Entity? entity = Tx.GetObject(targetObjectId, OpenMode.ForWrite) as Entity;

                    if (entity != null)
                    {

                        entity.Layer = tmpLayerName;
                        acDocEd.WriteMessage("\nLayer changed to " + tmpLayerName + ".");
                    }
                }
                // All layer changes are committed together; an exception before this point
                // disposes the transaction and discards every change made in the loop.
                Tx.Commit();
            }
        }

        /// <summary>
        /// Puts each entity in the list on the named layer, but only after checking that the layer
        /// exists in the drawing.
        /// </summary>
        public static void SetObjectLayer(List<ObjectId> objectIds, string layerName)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor acDocEd = acDoc.Editor;
            Database acCurDb = acDoc.Database;
            using (Transaction Tx = acCurDb.TransactionManager.StartTransaction())
            {
                LayerTable? acLyrTbl;
                acLyrTbl = Tx.GetObject(acCurDb.LayerTableId, OpenMode.ForRead) as LayerTable;

                // A missing layer name is reported and no entity is changed.
                if (!acLyrTbl.Has(layerName))
                {
                    acDocEd.WriteMessage("\nLayer Not Found: " + layerName);
                    // Returning disposes the transaction before any entity is opened for write.
                    return;
                }

                foreach (ObjectId objectId in objectIds)
                {
                    // Non-entity objects give null here and are skipped without a message.
                    Entity? entity = Tx.GetObject(objectId, OpenMode.ForWrite) as Entity;

                    if (entity != null)
                    {

                        entity.Layer = layerName;
                        acDocEd.WriteMessage("\nLayer changed to " + layerName + ".");
                    }
                }

                // One commit covers every entity, so either all the assignments made in the loop
                // are kept or, on an exception, none are.
                Tx.Commit();
            }

        }

        /// <summary>
        /// Makes the named layer the drawing's current layer; the name is expected to exist, which
        /// callers can check first with IsLayerInActiveDocument.
        /// </summary>
        public static void SetActiveLayer(string layerName)
        {
            Document acDoc = Application.DocumentManager.MdiActiveDocument;

            Database acCurDb = acDoc.Database;

            // Start a transaction
            using (acDoc.LockDocument())
            {
                using (Transaction Tx = acCurDb.TransactionManager.StartTransaction())
                {
                    LayerTable? acLyrTbl;
                    acLyrTbl = Tx.GetObject(acCurDb.LayerTableId, OpenMode.ForRead) as LayerTable;
                    // The LayerTable indexer turns the name into the layer record's ObjectId, and
                    // Clayer takes that id rather than the name.
                    acCurDb.Clayer = acLyrTbl[layerName];
                    Tx.Commit();
                }
            }

        }
    }
}
