/*
 * Looks up a numeric handle in the active AutoCAD drawing's database and returns its ObjectId, or
 * ObjectId.Null for zero or a failed lookup.
 */
namespace NorbeNex
{
   using Autodesk.AutoCAD.ApplicationServices.Core;
   using Autodesk.AutoCAD.DatabaseServices;

   public static class IdUtilities
   {
      public static ObjectId GetOidFromHandle(long handleId)
      {
         var docMgr = Application.DocumentManager;
         var doc = docMgr.MdiActiveDocument;
         var db = doc.Database;
         var result = ObjectId.Null;
         try
         {
            // Zero skips the lookup.
            if (handleId == 0) return result;
            var handle = new Handle(handleId);
            // Passing false asks the database not to create an id for an unknown handle.
            result = db.GetObjectId(false, handle, 0);
         }
         catch
         {
            // Any exception from the lookup becomes ObjectId.Null.
            result = ObjectId.Null;
         }
         return result;
      }
   }
}
