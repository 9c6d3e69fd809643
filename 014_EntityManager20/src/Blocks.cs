/*
 * Locates block definitions in a folder of library DWG files and imports a named one into the
 * active AutoCAD drawing. GetLibraryBlocks opens every DWG in that folder and, through
 * GetLibraryBlocksFromFile, records each file's block table record names. GetLibraryBlock searches
 * that listing to find which file holds a given name. IsBlockInActiveDocument checks the active
 * drawing's block table, and ImportBlock reads a source DWG into a side database and clones the
 * named definition into the active drawing. Each library lookup reopens every DWG, so nothing is
 * cached between calls.
 */
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;
using System.Collections.Generic;
using PELTELIN.CADD.Common.Xml.Data;
using PELTELIN.CADD.Common;

namespace EntityManager20
{
    public class Blocks
    {
        /// <summary>
        /// Computed once, when the class is first used, as the Data\Blocks folder under
        /// PELTELIN2027C3DEnvironment.LocalDirectoryReg.
        /// </summary>
        static string  BlockLibraryPath = Path.Combine(PELTELIN2027C3DEnvironment.LocalDirectoryReg, @"Data\Blocks");

        /// <summary>
        /// Looks the name up in the active drawing's block table, opened read-only under a document
        /// lock, and returns false when the table does not have it.
        /// </summary>
        public static bool IsBlockInActiveDocument(string blockName)
        {
            Document doc = AcadApp.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            ObjectIdCollection ids = new ObjectIdCollection();

            using (doc.LockDocument())
            {
                using (Transaction acTrans = db.TransactionManager.StartTransaction())
                {
                    // Open the block table
                    BlockTable blocks = (BlockTable)acTrans.GetObject(db.BlockTableId, OpenMode.ForRead);

                    // Check to see if the block is already in the current drawing
                    if (blocks.Has(blockName))
                    {
                        // The block is already in the current drawing
                        return true;
                    }
                    else
                    {
                        // Otherwise we return false
                        acTrans.Commit();
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// The source DWG is read into a side database that is never opened as a document. If it
        /// lacks blockName, ids stays empty and the active drawing is left unchanged.
        /// </summary>
        public static void ImportBlock(string fileName, string blockName)
        {
            using (Database sourceDb = new Database(false, true))
            {
            ObjectIdCollection ids = new ObjectIdCollection();

            string foundName = HostApplicationServices.Current.FindFile(
            fileName,
            sourceDb,
            FindFileHint.Default
            );

            // Read/write sharing lets the file be read even when it is already open elsewhere.
            sourceDb.ReadDwgFile(fileName, FileShare.ReadWrite, true, "");

            using (Transaction acTrans = sourceDb.TransactionManager.StartTransaction())
            {
                // Open the block table
                BlockTable blocks = (BlockTable)acTrans.GetObject(sourceDb.BlockTableId, OpenMode.ForRead);

                // Check to see if the block is in the source drawing
                if (blocks.Has(blockName))
                {
                    // Only the record's id is kept, because cloning needs nothing else from this
                    // transaction.
                    ids.Add(blocks[blockName]);
                }                
            }

            Document doc = AcadApp.DocumentManager.MdiActiveDocument;
            Database destDb = doc.Database;
            IdMapping map = new IdMapping();
            using (doc.LockDocument())
            {
                using (Transaction acTrans = destDb.TransactionManager.StartTransaction())
                {
                    if (ids.Count > 0)
                    {
                        // Cloning into the destination block table adds the definition as a new
                        // record, along with the objects it depends on. With
                        // DuplicateRecordCloning.Ignore, a block of the same name already in the
                        // active drawing keeps its existing definition.
                        sourceDb.WblockCloneObjects(ids, destDb.BlockTableId, map, DuplicateRecordCloning.Ignore, false);
                        acTrans.Commit();
                    }
                }
            }
            }
        }

        /// <summary>
        /// Returns the first file, in the order GetLibraryBlocks lists them, that names blockName
        /// with case-sensitive string equality. For example, if both A.dwg and B.dwg list Door and
        /// A.dwg comes first, A.dwg's entry is returned.
        /// </summary>
        public static BlockFileXmlData GetLibraryBlock(string blockName) 
        {
            BlockXmlData blockData = GetLibraryBlocks();
            BlockFileXmlData blockFile = new BlockFileXmlData();

            bool found = false;

            foreach (BlockFileXmlData bf in blockData.BlockFiles) 
            {
                foreach (PELTELINBlock b in bf.BlockNames) 
                {
                    if (blockName == b.BlockName) 
                    {
                        blockFile = bf;
                        found = true;
                        // The flag lets the outer loop stop too, because break only leaves the
                        // inner loop.
                        break;
                    }                    
                }

                if (found)
                    break;
            }

            // When no library file lists the name, null is returned, so callers report the
            // block as not found.
            return found ? blockFile : null;
        }

        /// <summary>
        /// Builds one entry per .dwg file directly in the library folder, without searching
        /// subfolders. Every file is opened and read, so the cost grows with the size of the
        /// library.
        /// </summary>
        public static BlockXmlData GetLibraryBlocks() 
        {
            BlockXmlData blockXmlData = new BlockXmlData();

            var di = new DirectoryInfo(BlockLibraryPath);

            FileInfo[] Files = di.GetFiles("*.dwg");

            List<BlockXmlData> blocks = new List<BlockXmlData>();

            foreach (FileInfo file in Files)
            {
                BlockFileXmlData blockFile = GetLibraryBlocksFromFile(file.FullName);

                blockXmlData.BlockFiles.Add(blockFile);
            }

            return blockXmlData;
        }

        /// <summary>
        /// Records the name of every block table record in the file. Nothing is filtered, so the
        /// model space and layout records and any anonymous blocks appear alongside named blocks.
        /// </summary>
        public static BlockFileXmlData GetLibraryBlocksFromFile(string blockLibraryFile) 
        {
            BlockFileXmlData file = new BlockFileXmlData();
            file.FileName = blockLibraryFile;

            using (Database bDb = new Database(false, true))
            {
                using (Transaction trans = bDb.TransactionManager.StartTransaction())
                {
                    // The file is loaded inside the transaction started on the still-empty
                    // database, opened for reading with shared read access.
                    bDb.ReadDwgFile(blockLibraryFile,
                                FileOpenMode.OpenForReadAndReadShare, true, "");

                    // Open the Block table for read
                    BlockTable acBlkTbl;

                    acBlkTbl = trans.GetObject(bDb.BlockTableId,
                                                    OpenMode.ForRead) as BlockTable;

                    foreach (ObjectId btrId in acBlkTbl)
                    {
                        BlockTableRecord btr = trans.GetObject(btrId, OpenMode.ForRead) as BlockTableRecord;

                        PELTELINBlock b = new PELTELINBlock();
                        b.BlockName = btr.Name;
                        file.BlockNames.Add(b);
                    }
                }
            }

            return file;
        }

    }

}
