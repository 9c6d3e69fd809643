using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Methods to collect PELTELIN AUD entities
    /// </summary>
    public class EntityCollector
    {
        public static string APPLICATION_NAME = Resources.Application_XDATA_ApplicationName_Text;

        private static readonly Common.Logging.ILog _logger = Common.Logging.LogManager.GetLogger
          (typeof(EntityCollector));

        /// <summary>
        /// Queries all the PELTELIN AUD entities from the drawing that have been tagged with xdata and are of a certain type, then
        /// returns the object id collection.
        /// </summary>
        /// <param name="entityType">The DXF name of the entity type to collect</param>
        /// <returns></returns>
        public static ObjectIdCollection GetAllPeltelinEntities(string entityType)
        {
            var ids = new ObjectIdCollection();

            try
            {
                // Both ExtendedDataRegAppName and the DXF entity name must match, so untagged
                // entities of the same type are never returned. The nested and groups work the
                // same as a single one.
                var selectAllFilter = new[]
                {
                    new TypedValue((int) DxfCode.Operator, "<and"),
                    new TypedValue((int) DxfCode.Operator, "<and"),
                    new TypedValue((int) DxfCode.Start, entityType),
                    new TypedValue((int) DxfCode.ExtendedDataRegAppName, APPLICATION_NAME),
                    new TypedValue((int) DxfCode.Operator, "and>"),
                    new TypedValue((int) DxfCode.Operator, "and>")
                };
                var sf = new SelectionFilter(selectAllFilter);
                //select all geometry filtered based upon the filter conditions
                PromptSelectionResult psr = AcadUtils.Editor.SelectAll(sf);

                // A cancelled or empty SelectAll leaves the empty collection, so callers get zero
                // ids rather than null.
                if (psr.Status == PromptStatus.OK)
                    ids = new ObjectIdCollection(psr.Value.GetObjectIds());
            }
            catch (System.Exception e)
            {
                // The log text names GetAllAudEntities rather than this method, so searching the
                // log by method name will miss it.
                _logger.Error("Caught an error in EntityCollector.GetAllAudEntities", e);
                // The error is logged and rethrown, so the caller still sees the original
                // exception.
                throw;
            }

            return ids;
        }

        /// <summary>
        /// Given the selection set of AUD hatches, keeps only the hatches whose xdata holds an area id and returns
        /// that selection set. When no ids are given, all PELTELIN hatches in the drawing are checked.
        /// </summary>
        /// <param name="ids"></param>
        /// <returns></returns>
        public static ObjectIdCollection GetAllHatchesWithAreaIds(ObjectIdCollection ids)
        {
            try
            {

                ObjectIdCollection hatchIds = new ObjectIdCollection();

                ObjectIdCollection actualIds = null;

                // A null argument means scan the whole drawing. An empty collection is not the
                // same thing and returns no hatches.
                if (ids == null)
                {
                    actualIds = GetAllPeltelinHatchEntities();
                }
                else actualIds = ids;

                if (actualIds.Count > 0)
                {
                    using (var trans = AcadUtils.StartTransaction())
                    {
                        foreach (ObjectId oid in actualIds)
                        {
                            // The as cast gives null for non-entities, and those ids are skipped
                            // rather than throwing.
                            using (var ent = trans.GetObject(oid, OpenMode.ForRead) as Entity)
                            {
                                if (ent != null)
                                {
                                    var eed = ent.GetRegAppEED(APPLICATION_NAME);
                                    // Only the key "AreaId" is checked here; its value is not
                                    // read, so a present but empty entry still counts.
                                    if (eed.ContainsKey("AreaId"))
                                    {
                                        hatchIds.Add(oid);
                                    }
                                }
                            }
                        }

                        // The objects are only read, but committing ends the transaction cleanly
                        // rather than aborting it.
                        trans.Commit();
                    }
                }

                return hatchIds;

            }
            catch (System.Exception e)
            {
                _logger.Error("Caught an error in EntityCollector.GetAllHatchesWithAreaIds", e);
                throw;
            }
        }

        /// <summary>
        /// Prompts the user to select PELTELIN entities of a certain type that have been tagged with xdata
        /// </summary>
        /// <param name="entityType"></param>
        /// <returns></returns>
        public static ObjectIdCollection GetPeltelinEntities(string entityType)
        {
            // An empty array means a cancelled or failed prompt gives an empty collection, never
            // null.
            var myObjIdArray = new ObjectId[0];

            try
            {

                PromptSelectionOptions pso = new PromptSelectionOptions();

                var selectAllFilter = new[]
                {
                    new TypedValue((int) DxfCode.Operator, "<and"),
                    new TypedValue((int) DxfCode.Operator, "<and"),
                    new TypedValue((int) DxfCode.Start, entityType),
                    new TypedValue((int) DxfCode.ExtendedDataRegAppName, APPLICATION_NAME),
                    new TypedValue((int) DxfCode.Operator, "and>"),
                    new TypedValue((int) DxfCode.Operator, "and>")
                };
                var sf = new SelectionFilter(selectAllFilter);


                // With AllowDuplicates false, an entity picked twice shows up only once in the
                // result.
                pso.AllowDuplicates = false;

                // Entities from the other space, on locked layers and the paper space viewport are
                // dropped, so every id returned can be edited in the current space.
                pso.RejectObjectsFromNonCurrentSpace = true;
                pso.RejectObjectsOnLockedLayers = true;
                pso.RejectPaperspaceViewport = true;
                // SinglePickInSpace ends the prompt after one pick at a point, instead of waiting
                // for more picks.
                pso.SinglePickInSpace = true;


                //Gets a selection set from the user.
                PromptSelectionResult psr = AcadUtils.Editor.GetSelection(pso, sf);

                //Check that the promptselectionresult is okay, if so, return the objectId's within that selection set.
                if (psr.Status == PromptStatus.OK)
                    myObjIdArray = psr.Value.GetObjectIds();
            }
            catch (System.Exception e)
            {
                _logger.Error("Caught an error in EntityCollector.GetPeltelinEntities", e);
                throw;
            }

            return new ObjectIdCollection(myObjIdArray);
        }

        /// <summary>
        /// Query to get all PELTELIN Hatch Entities
        /// </summary>
        /// <returns></returns>
        public static ObjectIdCollection GetAllPeltelinHatchEntities()
        {
            // "HATCH" and "TEXT" are DXF entity names. Plain TEXT matches only single-line text,
            // not MTEXT.
            return GetAllPeltelinEntities("HATCH");
        }

        /// <summary>
        /// Query to get all PELTELIN Text Entities
        /// </summary>
        /// <returns></returns>
        public static ObjectIdCollection GetAllPeltelinTextEntities()
        {
            return GetAllPeltelinEntities("TEXT");
        }

        /// <summary>
        /// Prompts the user to select PELTELIN Hatch Entities
        /// </summary>
        /// <returns></returns>
        public static ObjectIdCollection GetPeltelinHatchEntities()
        {
            return GetPeltelinEntities("HATCH");
        }

        /// <summary>
        /// Prompts the user to select PELTELIN Text Entities
        /// </summary>
        /// <returns></returns>
        public static ObjectIdCollection GetPeltelinTextEntities()
        {
            return GetPeltelinEntities("TEXT");
        }
    }
}
