/*
 * Registers AutoCAD commands that inspect and exercise Civil 3D structure part families and part
 * data. JuncStrucsOnly prunes the "Full Catalog" parts list down to junction structures and
 * families described as null structures. AddAllStructures places one structure of every family in
 * a row in a new network and draws reference lines beside each, and MeasureStructure draws the
 * same lines for one picked structure. PrintPartFields compares and prints the data fields of two
 * picked parts. Each command does its database work in a single transaction committed at its end,
 * and the protected helpers test structures and compute slab and floor elevations from part data.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using AC = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class TestingCommands : PipeNetworkRule.RuleTemplate
    {
        /// <summary>
        /// Lists the junction-type structure families of the "Full Catalog" parts list on the
        /// command line. It removes every other structure family except those whose description,
        /// upper-cased, equals "NULL STRUCTURE".
        /// </summary>
        [CommandMethod("JuncStrucsOnly")]
        public void JuncStrucsOnly()
        {
            CivilDocument doc = CivilApplication.ActiveDocument;
            Editor ed = AC.DocumentManager.MdiActiveDocument.Editor;
            using (Transaction TR = ed.Document.Database.TransactionManager.StartTransaction())
            {
                ObjectId FCatId = doc.Styles.PartsListSet["Full Catalog"];
                // The parts list is opened for write because families are removed from it later in
                // the same transaction.
                PartsList oPartsList = TR.GetObject(FCatId, OpenMode.ForWrite) as PartsList;
                //Get all of the Structure Part Family List
                ObjectIdCollection idCollection = oPartsList.GetPartFamilyIdsByDomain(DomainType.Structure);
                ObjectIdCollection idDelCollection = new ObjectIdCollection();
                StringBuilder strDel = new StringBuilder();

                // Report message in command line - report type
                ed.WriteMessage("\nThe following structures have a part type of Junction Structure: \n");

                // Non-junction families are only collected in this loop. Removal waits until every
                // family has been inspected and the list of deletions has been printed.
                foreach (ObjectId partFamId in idCollection)
                {
                    PartFamily partFam = TR.GetObject(partFamId, OpenMode.ForRead) as PartFamily;
                    if ( partFam.PartType == PartType.Junction)
                    {
                        ed.WriteMessage("\n" + partFam.Description);
                    }
                    else if (partFam.Description.ToUpper() != "NULL STRUCTURE")
                    {
                        strDel.AppendLine(partFam.Description);
                        idDelCollection.Add(partFamId);
                    }
                    partFam.Dispose();
                }
                ed.WriteMessage("\nDeleting the following part families: \n" + strDel.ToString());
                // Each collected family is removed from the parts list, and the removals take
                // effect only when the transaction commits.
                foreach ( ObjectId partFamId in idDelCollection)
                {
                    oPartsList.RemovePartFamily(partFamId);
                }
                oPartsList.Dispose();

                TR.Commit();
            }
        }

        /// <summary>
        /// Creates a network named "JunctionStructures" and adds the first size of every structure
        /// family in the "Full Catalog" parts list, spaced along X at Y 100 and Z 0. It then draws
        /// up to three vertical reference lines beside each structure.
        /// </summary>
        [CommandMethod("AddAllStructures")]
        public void AddAllStructures()
        {
            CivilDocument doc = CivilApplication.ActiveDocument;
            Editor ed = AC.DocumentManager.MdiActiveDocument.Editor;
            using (Transaction TR = ed.Document.Database.TransactionManager.StartTransaction())
            {
                ObjectId FCatId = doc.Styles.PartsListSet["Full Catalog"];
                PartsList oPartsList = TR.GetObject(FCatId, OpenMode.ForRead) as PartsList;
                //Get all of the Structure Part Family List
                ObjectIdCollection idCollection = oPartsList.GetPartFamilyIdsByDomain(DomainType.Structure);
                ObjectIdCollection idSizeCollection = oPartsList.GetPartFamilyIdsByDomain(DomainType.Structure);

                string DN = "JunctionStructures";
                ObjectId id = Network.Create(doc, ref DN);

                Network oNetwork = TR.GetObject(id, OpenMode.ForWrite) as Network;

                if (oNetwork == null)
                    return;

                // X starts at 90 and is increased before each add, so structures land at X 115,
                // 140, 165 and so on.
                double x = 90;
                double y = 100;
                double z = 0;

                double xoffset = 25;
                ObjectId structId = ObjectId.Null;
                foreach (ObjectId partFamId in idCollection)
                {
                    PartFamily partFam = TR.GetObject(partFamId, OpenMode.ForRead) as PartFamily;
                    // Only the family's first size, at index 0, is used for each structure.
                    ObjectId partsize = partFam[0];
                    idSizeCollection.Add(partsize);
                    try
                    {
                        // The increment happens before AddStructure, so a family that fails to add
                        // still uses up its X slot and leaves a gap in the row.
                        x += xoffset;

                        // AddStructure writes the new structure's id into structId, which is
                        // reused for every family.
                        oNetwork.AddStructure(partFamId, partsize,
                                                                    new Point3d(x, y, z),
                                                                    0,
                                                                    ref structId,
                                                                    false);

                        Structure oStructure = TR.GetObject(structId, OpenMode.ForRead) as Structure;
                        // DrawStuff
                        Point3d strLoc = oStructure.Position;
                        // The lines are offset from the structure position. A red line at X - 0.5
                        // runs from the position's Z down by Height. A cyan line at X + 0.5 runs
                        // down to the sump elevation. A magenta line at X + 1 runs down to the
                        // slab bottom.
                        Point3d rimleft = new Point3d(strLoc.X - 0.5, strLoc.Y, strLoc.Z);
                        Point3d wallleft = new Point3d(strLoc.X + 0.5, strLoc.Y, strLoc.Z);

                        Point3d floorleft = new Point3d(strLoc.X + 1, strLoc.Y, strLoc.Z);

                        Point3d botleft = new Point3d(rimleft.X, strLoc.Y, strLoc.Z - oStructure.Height);
                        Point3d botright = new Point3d(wallleft.X, strLoc.Y, oStructure.SumpElevation);
                        // GetBottomOfSlab runs before any line is drawn. If it throws, the outer
                        // catch reports an error for this family and adds no lines, although the
                        // structure has already been added to the network.
                        double slabBottom = GetBottomOfSlab(oStructure);
                        Point3d slabtopleft = new Point3d(floorleft.X, strLoc.Y, slabBottom);
                        BlockTable idBlkTbl = TR.GetObject(ed.Document.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord idBlkTblRec = TR.GetObject(idBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        Line ln = new Line();
                        ln.SetDatabaseDefaults();
                        ln.StartPoint = rimleft;
                        ln.EndPoint = botleft;
                        ln.ColorIndex = 1; //Red
                        idBlkTblRec.AppendEntity(ln);
                        TR.AddNewlyCreatedDBObject(ln, true);

                        Line ln2 = new Line();
                        ln2.SetDatabaseDefaults();
                        ln2.StartPoint = wallleft;
                        ln2.EndPoint = botright;
                        ln2.ColorIndex = 4;
                        idBlkTblRec.AppendEntity(ln2);
                        TR.AddNewlyCreatedDBObject(ln2, true);


                        // The magenta line is drawn only when the BarrelHeight field exists and is
                        // nonzero. An exception from the lookup or from the cast to double is
                        // reported but keeps the structure and the other two lines.
                        try
                        {
                            PartDataField field = oStructure.PartData.GetDataFieldBy(PartContextType.BarrelHeight);
                            if (field != null)
                            {
                                double fieldval = (double)field.Value;
                                if (fieldval != 0)
                                {
                                    Line ln3 = new Line();
                                    ln3.SetDatabaseDefaults();
                                    ln3.StartPoint = floorleft;
                                    ln3.EndPoint = slabtopleft;
                                    ln3.ColorIndex = 6;
                                    idBlkTblRec.AppendEntity(ln3);
                                    TR.AddNewlyCreatedDBObject(ln3, true);
                                }
                            }
                        }
                        catch (System.Exception)
                        {
                            ed.WriteMessage("\nStructBarrelHeight not found for partfamily: " + partFam.Description);
                        }

                        
                    }
                    catch (System.Exception)
                    {
                        ed.WriteMessage("\nError creating structure for partfamily: " + partFam.Description);
                    }
                    partFam.Dispose();

                }
                oPartsList.Dispose();
                // The commit keeps the network, the structures and the lines even when some
                // families reported errors.
                TR.Commit();
            }
        }

        /// <summary>
        /// Draws the three reference lines of AddAllStructures for one picked structure, and here
        /// the slab line is drawn whatever the barrel height.
        /// </summary>
        [CommandMethod("MeasureStructure")]
        public void MeasureStructure()
        {
            CivilDocument doc = CivilApplication.ActiveDocument;
            Editor ed = AC.DocumentManager.MdiActiveDocument.Editor;

            PromptEntityResult prInputEntity = ed.GetEntity("\nSelect first network part:");
            if (prInputEntity.Status != PromptStatus.OK)
                return;
            using (Transaction TR = ed.Document.Database.TransactionManager.StartTransaction())
            {
                Structure oStructure = TR.GetObject(prInputEntity.ObjectId, OpenMode.ForRead) as Structure;
                // Returning inside the using block disposes the transaction without committing, so
                // nothing changes when the picked entity is not a Structure.
                if (oStructure == null)
                    return;
                DBText text = new DBText();
                text.TextString = oStructure.Description;

                PromptPointResult pr = ed.GetPoint("Specify text poistion:");

                // DrawStuff
                Point3d strLoc = oStructure.Position;
                Point3d rimleft = new Point3d(strLoc.X - 0.5, strLoc.Y, strLoc.Z);
                Point3d wallleft = new Point3d(strLoc.X + 0.5, strLoc.Y, strLoc.Z);

                Point3d floorleft = new Point3d(strLoc.X + 1, strLoc.Y, strLoc.Z);

                Point3d botleft = new Point3d(rimleft.X, strLoc.Y, strLoc.Z - oStructure.Height);
                Point3d botright = new Point3d(wallleft.X, strLoc.Y, oStructure.SumpElevation);
                // No handler surrounds this call. If either the BarrelHeight or the
                // StructFloorThickness field is missing, GetBottomOfSlab throws, and the command
                // ends before any line is added.
                double slabHeight = GetBottomOfSlab(oStructure);
                Point3d slabtopleft = new Point3d(floorleft.X, strLoc.Y, slabHeight);

                Line ln = new Line();
                ln.SetDatabaseDefaults();
                ln.StartPoint = rimleft;
                ln.EndPoint = botleft;
                ln.ColorIndex = 1; //Red

                Line ln2 = new Line();
                ln2.SetDatabaseDefaults();
                ln2.StartPoint = wallleft;
                ln2.EndPoint = botright;
                ln2.ColorIndex = 4;

                Line ln3 = new Line();
                ln3.SetDatabaseDefaults();
                ln3.StartPoint = floorleft;
                ln3.EndPoint = slabtopleft;
                ln3.ColorIndex = 6;

                BlockTable blkTbl = TR.GetObject(ed.Document.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord idBlkTblRec = TR.GetObject(blkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                idBlkTblRec.AppendEntity(ln);
                TR.AddNewlyCreatedDBObject(ln, true);

                idBlkTblRec.AppendEntity(ln2);
                TR.AddNewlyCreatedDBObject(ln2, true);

                idBlkTblRec.AppendEntity(ln3);
                TR.AddNewlyCreatedDBObject(ln3, true);

                TR.Commit();
            }
        }

        /// <summary>
        /// Prompts for two parts and then goes through each data field of the second part, keyed by
        /// ContextString. For each field it prints whether the first part has the same value, a
        /// different value, or none. Fields found only on the first part are never printed.
        /// </summary>
        [CommandMethod("PrintPartFields")]
        public void PrintPartFields()
        {
            CivilDocument doc = CivilApplication.ActiveDocument;
            Editor ed = AC.DocumentManager.MdiActiveDocument.Editor;

            PromptEntityResult prInputEntity1 = ed.GetEntity("\nSelect first network part:");
            if (prInputEntity1.Status != PromptStatus.OK)
                return;
            PromptEntityResult prInputEntity2 = ed.GetEntity("\nSelect second network part:");
            if (prInputEntity2.Status != PromptStatus.OK)
                return;
            Transaction TR = ed.Document.Database.TransactionManager.StartTransaction();
            using (TR)
            {
                Part Part1 = TR.GetObject(prInputEntity1.ObjectId, OpenMode.ForRead) as Part;
                Part Part2 = TR.GetObject(prInputEntity2.ObjectId, OpenMode.ForRead) as Part;
                if (Part1 == null || Part2 == null)
                    return;

                // PartVals1 maps each context string to its value text, with null values stored as
                // an empty string. Dictionary.Add throws if a part repeats a context string, which
                // ends the command without a commit.
                IDictionary<string, string> PartVals1 = new Dictionary<string, string>();
                IDictionary<string, string> PartVals2 = new Dictionary<string, string>();
                foreach ( PartDataField field in Part1.PartData.GetAllDataFields())
                {
                    string fieldVal = field.Value == null ? null : field.Value.ToString();

                    if (fieldVal != null)
                    {
                        PartVals1.Add(field.ContextString, fieldVal);
                    }
                    else
                    {
                        PartVals1.Add(field.ContextString, string.Empty);
                    }
                }

                foreach (PartDataField field in Part2.PartData.GetAllDataFields())
                {
                    string fieldVal = field.Value == null ? null : field.Value.ToString();

                    if ( PartVals1.ContainsKey(field.ContextString) )
                    {
                        string val1 = PartVals1[field.ContextString];
                        // String CompareTo ranks any string above null, so a field that is null on
                        // the second part is always reported as differing. This holds even when
                        // the first part's value was also null and was stored as empty.
                        if (val1.CompareTo(fieldVal) != 0)
                        {
                            PartVals2.Add(field.ContextString, "Part one value: " + val1 + ", Part 2 value:" + fieldVal);
                        }
                        else
                        {
                            PartVals2.Add(field.ContextString, "Values are the same: " + fieldVal);
                        }
                    }
                    else
                    {
                        PartVals2.Add(field.ContextString, "Part one value missing -  Part 2 value:" + fieldVal);
                    }
                }
 
                foreach ( string part2key in PartVals2.Keys)
                {
                    ed.WriteMessage("\n " + part2key);
                    ed.WriteMessage(" - " + PartVals2[part2key]);
                }

                TR.Commit();
            }
        }

        /// <summary>
        /// Accepts a structure only if it is non-null, of junction part type, box- or
        /// cylinder-shaped, connected to at least one pipe, and its BarrelHeight field is either
        /// absent or nonzero. An exception while reading that field also rejects it. For example, a
        /// cylindrical junction with two pipes and a barrel height of 0 returns false.
        /// </summary>
        protected bool IsStructureValid(Structure structure)
        {
            bool retVal = true;
            if (structure == null)
                return false;

            if (structure.PartType != PartType.Junction)
                return false;

            if (structure.BoundingShape != BoundingShapeType.Box && structure.BoundingShape != BoundingShapeType.Cylinder)
                return false;

            if (structure.ConnectedPipesCount == 0)
                return false;

            try
            {
                PartDataField BarrelHeight = structure.PartData.GetDataFieldBy(PartContextType.BarrelHeight);
                if (BarrelHeight != null )
                {
                    if ((double)BarrelHeight.Value == 0.0)
                        return false;
                }
            }
            catch (System.Exception)
            {
                return false;
            }

            return retVal;
        }

        /// <summary>
        /// Takes the slab thickness from the StructFloorThickness field only when that field is
        /// neither list- nor range-driven. Otherwise, or when that value is 0, it uses the
        /// structure's FloorThickness. The result is Location.Z - RimToSumpHeight + BarrelHeight /
        /// 12 - thickness. Example: Z 100, rim-to-sump 8, barrel 48 and slab 0.5 give 100 - 8 + 4 -
        /// 0.5 = 95.5. Both fields must be present, or a null dereference throws.
        /// </summary>
        protected double GetBottomOfSlab(Structure structure)
        {
            PartDataField BarrelHeight = structure.PartData.GetDataFieldBy(PartContextType.BarrelHeight);
            PartDataField FloorThickness = structure.PartData.GetDataFieldBy(PartContextType.StructFloorThickness);
            double slabthickness = 0;
            if ( !FloorThickness.IsFromList && !FloorThickness.IsFromRange)
            { 
                slabthickness = (double)FloorThickness.Value;
            }

            if ( slabthickness == 0)
            {
                slabthickness = structure.FloorThickness;
            }

            return structure.Location.Z - structure.RimToSumpHeight + ((double)BarrelHeight.Value/12) - (slabthickness);
        }

        /// <summary>
        /// Computes rim elevation minus total height plus floor thickness. For example, rim 100,
        /// height 8 and floor 0.5 give 92.5.
        /// </summary>
        protected double GetTopOfFloor(Structure structure)
        {
            return structure.RimElevation - structure.Height + (structure.FloorThickness);
        }
    }
}
