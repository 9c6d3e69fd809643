/*
 * Creates and manages a property set definition named "EMX20PropertySetDefinition", and attaches,
 * fills and removes its property sets on drawing objects. CreatePropertySetNameValueCollection
 * turns item records plus an alignment name into field-name/value pairs.
 * CreatePropertySetDefinition turns the keys of such a collection into text properties that apply
 * to the types in selectableObjectsList. AddPropertySetToObjects writes the values into those
 * fields, merging them with what each object already holds. The definition must exist before
 * adding or removing does anything; the CreatePropertySet command builds it from a one-item test
 * record.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Publishing;
using Autodesk.Aec.PropertyData.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD;
using DataType = Autodesk.Aec.PropertyData.DataType;
using PELTELIN.CADD.Common.Xml.Data;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20
{
    public class PropertySetManager
    {
        /// <summary>
        /// Object type names the definition applies to. They are the same thirteen names that open
        /// SelectionManager.SelectionFilter_Default, which also lists SOLID, 3DSOLID and
        /// AEC_MVBLOCK_REF.
        /// </summary>
        private static List<string> selectableObjectsList = new List<string>() { "LINE", "LWPOLYLINE", "POLYLINE", "MLINE",
        "ELLIPSE", "SPLINE", "CIRCLE", "HATCH", "ARC", "AECC_FEATURE_LINE", "AECC_AUTO_CORRIDOR_FEATURE_LINE", "INSERT",
        "AECC_STRUCTURE"};

        /// <summary>
        /// Prompts for a value and a point, then stores the value in the point's CustomTextProperty, in a
        /// set of each of the drawing's property set definitions that holds that property.
        /// </summary>
        [CommandMethod("AssignPropertySetToPoint")]
        public void AssignPropertySetToPoint()
        {
            //Validate and collect user input
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Database acCurDb = acDoc.Database;

            PromptStringOptions promptStringOptions = new PromptStringOptions("\nEnter a value for CustomTextProperty: ");
            promptStringOptions.AllowSpaces = true;
            PromptResult promptResult = acDoc.Editor.GetString(promptStringOptions);
            // Cancelling either prompt ends the command before a transaction starts, so nothing is
            // written.
            if (promptResult.Status != PromptStatus.OK) return;
            string propValue = promptResult.StringResult;

            PromptEntityOptions peo = new
            PromptEntityOptions("\nSelect a point object: ");
            peo.SetRejectMessage("\nSelected object must be a point.");
            // The Editor API requires SetRejectMessage to be called before AddAllowedClass.
            // Passing true limits the pick to DBPoint exactly, not to derived classes.
            peo.AddAllowedClass(typeof(DBPoint), true);

            PromptEntityResult per = acDoc.Editor.GetEntity(peo);
            if (per.Status != PromptStatus.OK) return;

            using (Transaction Tx = acCurDb.TransactionManager.StartTransaction())
            {
                DBPoint? pPoint = (DBPoint)Tx.GetObject(per.ObjectId, OpenMode.ForWrite);
                // Every property set definition in the drawing is checked; those without a
                // property named CustomTextProperty are skipped. If none has it, the point is left
                // unchanged, although the transaction still commits.
                foreach (ObjectId pPropSetObjectId in new DictionaryPropertySetDefinitions(acCurDb).Records)
                {
                    PropertySetDefinition pPropSetDefinition = (PropertySetDefinition)Tx.GetObject(pPropSetObjectId, OpenMode.ForRead);
                    if (!pPropSetDefinition.Definitions.Cast<PropertyDefinition>().Any(d => d.Name == "CustomTextProperty")) continue;

                    // The set must be attached before GetPropertySet can find it; this works
                    // because the point was opened for write above.
                    PropertyDataServices.AddPropertySet(pPoint, pPropSetObjectId);
                    PropertySet? pPropSet = (PropertySet)Tx.GetObject(PropertyDataServices.GetPropertySet(pPoint, pPropSetObjectId), OpenMode.ForWrite);
                    pPropSet.SetAt(pPropSet.PropertyNameToId("CustomTextProperty"), propValue);
                }
                Tx.Commit();
            }
        }

        /// <summary>
        /// Builds the definition from one record named TEST with an empty alignment name. Only the
        /// keys matter here, so the definition gets the same eight field names that any non-empty
        /// item list produces.
        /// </summary>
        [CommandMethod("CreatePropertySet")]
        public static void CreatePropertySet()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;

            List<ItemXmlData> itemXmlDataList = new List<ItemXmlData>();
            ItemXmlData itemXmlData = new ItemXmlData();
            itemXmlData.ItemName = "TEST";
            itemXmlDataList.Add(itemXmlData);

            NameValueCollection nameValueCollection = CreatePropertySetNameValueCollection(itemXmlDataList, "");
            
            CreatePropertySetDefinition(doc.Database, nameValueCollection);
        }

        public static bool AddPropertySetToObjects(List<ObjectId> selectedObjectIds, List<ItemXmlData> itemXmlDataList, string alignmentName)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;

            ObjectId pPropSetObjectId = ObjectId.Null;

            using (doc.LockDocument())
            using (var tr = doc.Database.TransactionManager.StartTransaction())
            {
                DictionaryPropertySetDefinitions myDict = new DictionaryPropertySetDefinitions(doc.Database);
                // The lookup goes through the transaction; if the name is absent, the id stays
                // Null and the check below ends the method.
                if (myDict.Has("EMX20PropertySetDefinition", tr))
                {
                    pPropSetObjectId = myDict.GetAt("EMX20PropertySetDefinition");
                }

                // Exit if property set definition not found
                if(pPropSetObjectId == ObjectId.Null)
                    return false;

                // The collection is built once and shared by every selected object, so each object
                // receives the same merged values.
                NameValueCollection csvRecord = CreatePropertySetNameValueCollection(itemXmlDataList, alignmentName);
                
                foreach (var objId in selectedObjectIds)
                {
                    // A failure on one object is reported, and the loop goes on with the next.
                    // Values already set on the failed object before the exception stay in the
                    // transaction and are committed with the rest.
                    try
                    {
                        DBObject myDBObject = tr.GetObject(objId, OpenMode.ForWrite);
                        // Attaching the set is what lets GetPropertySet on the next lines find it
                        // on this object.
                        PropertyDataServices.AddPropertySet(myDBObject, pPropSetObjectId);

                        ObjectId PropSetId = PropertyDataServices.GetPropertySet(myDBObject, pPropSetObjectId);
                        PropertySet? pPropSet = (PropertySet)tr.GetObject(PropSetId, OpenMode.ForWrite);

                        // Whenever the item list has at least one entry, the keys are Item Name,
                        // PayItem Id, Compute Method, Unit Of Measure, Block, Layer, Alignment
                        // Name and Adhoc. PropertyNameToId expects each of them to exist in the
                        // definition.
                        foreach (string key in csvRecord.AllKeys)
                        {
                            // Get new value
                            string? value = csvRecord[key];

                            // Find existing value in specified field
                            string? existingValue = (string)pPropSet.GetAt(pPropSet.PropertyNameToId(key));

                            // If there is an existing value, append the new value to the end
                            if (existingValue != null)
                            {
                                // The new value is looked for as whole comma separated entries, so a
                                // value that is only part of an entry (for example "12" in "123") is
                                // appended; an empty value adds nothing.
                                if (!string.IsNullOrEmpty(value) && !("," + existingValue + ",").Contains("," + value + ","))
                                {
                                    value = existingValue + "," + value;
                                }
                                else
                                {
                                    value = existingValue;
                                }                                   
                            }

                            // If the value starts with a comma, clear it from the beginning
                            if (value.StartsWith(","))
                            {
                                value = value.Substring(1);
                            }

                            // Set the value
                            pPropSet.SetAt(pPropSet.PropertyNameToId(key), value);
                        }

                        ed.WriteMessage("\nProperties Added.\n");
                    }
                    catch (System.Exception ex)
                    {
                        ed.WriteMessage("Unable to Add Properties. Error: " + ex.Message);
                    }
                }
                tr.Commit();
            }

            // Apart from a missing definition, the result is true, even when every object failed
            // inside the catch above.
            return true;
        }

        /// <summary>
        /// Detaches the EMX20 property set from each listed object in one transaction, which is
        /// committed only if the loop completes.
        /// </summary>
        public static void RemovePropertySetFromObjects(List<ObjectId> selectedObjectIds)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            var db = doc.Database;

            using (doc.LockDocument())
            using (var tr = db.TransactionManager.StartTransaction())
            {
                ObjectId pPropSetObjectId = ObjectId.Null;
                var myDict = new DictionaryPropertySetDefinitions(db);

                // Check for PropertySet existence and assign the ObjectID if it exists
                if (myDict.Has("EMX20PropertySetDefinition", tr))
                {
                    pPropSetObjectId = myDict.GetAt("EMX20PropertySetDefinition");
                }
                else
                {
                    ed.WriteMessage("\nPropertySet \"EMX20PropertySetDefinition\" Not Found!\n");
                    // Returning here disposes the transaction before any object is opened.
                    return;
                }

                // Iterate through the list of selected objects
                foreach (ObjectId objId in selectedObjectIds)
                {
                    DBObject? myDBObject = tr.GetObject(objId, OpenMode.ForWrite);
                    if (myDBObject == null)
                    {
                        ed.WriteMessage("\nSelected object is null.\n\nObjectId = " + objId.ToString() + "\n");
                        // This return skips the commit, so removals already done for earlier
                        // objects in the loop are discarded as well.
                        return;
                    }

                    // Remove the Property Set
                    PropertyDataServices.RemovePropertySet(myDBObject, pPropSetObjectId);

                    ed.WriteMessage("\nPropertySet \"EMX20PropertySetDefinition\" removed from ObjectId " + objId.ToString() + ".\n");
                }

                // Save changes to the database
                tr.Commit();
            }
        }

        /// <summary>
        /// Builds field names and values for the property set from the item records. Item Name and
        /// PayItem Id receive every item's value, repeats included, while the other fields keep
        /// each value once. Two items named "A" that both have Block "B1" give Item Name "A,A" but
        /// Block "B1".
        /// </summary>
        private static NameValueCollection CreatePropertySetNameValueCollection(List<ItemXmlData> itemXmlDataList, string alignmentName)
        {
            NameValueCollection nameValueCollection = new NameValueCollection();

            foreach (ItemXmlData itemXmlData in itemXmlDataList)
            {
                nameValueCollection.Add("Item Name", itemXmlData.ItemName);
                nameValueCollection.Add("PayItem Id", itemXmlData.PayItemId);

                // Each field is added when it has no value yet, or when the value is not empty and
                // its current values do not already include it; each value is compared whole.
                if (nameValueCollection.Get("Compute Method") == null || (!string.IsNullOrEmpty(itemXmlData.ComputeMethod) && !nameValueCollection.GetValues("Compute Method").Contains(itemXmlData.ComputeMethod)))
                {
                    nameValueCollection.Add("Compute Method", itemXmlData.ComputeMethod);
                }

                if (nameValueCollection.Get("Unit Of Measure") == null || (!string.IsNullOrEmpty(itemXmlData.UnitOfMeasure) && !nameValueCollection.GetValues("Unit Of Measure").Contains(itemXmlData.UnitOfMeasure)))
                {
                    nameValueCollection.Add("Unit Of Measure", itemXmlData.UnitOfMeasure);
                }

                if (nameValueCollection.Get("Block") == null || (!string.IsNullOrEmpty(itemXmlData.Block) && !nameValueCollection.GetValues("Block").Contains(itemXmlData.Block)))
                {
                    nameValueCollection.Add("Block", itemXmlData.Block);
                }

                if (nameValueCollection.Get("Layer") == null || (!string.IsNullOrEmpty(itemXmlData.Layer) && !nameValueCollection.GetValues("Layer").Contains(itemXmlData.Layer)))
                {
                    nameValueCollection.Add("Layer", itemXmlData.Layer);
                }

                // The alignment name is the same for every item, so it is added on the first pass
                // only; later passes find it already present.
                if (nameValueCollection.Get("Alignment Name") == null || !nameValueCollection.GetValues("Alignment Name").Contains(alignmentName))
                {
                    nameValueCollection.Add("Alignment Name", alignmentName);
                }

                // All adhoc entries of all items share one Adhoc key and become a single
                // comma-joined value when read back.
                foreach (var x in itemXmlData.Adhocs)
                {
                    if (nameValueCollection.Get("Adhoc") == null || (!string.IsNullOrEmpty(x.Adhoc) && !nameValueCollection.GetValues("Adhoc").Contains(x.Adhoc)))
                    {
                        nameValueCollection.Add("Adhoc", x.Adhoc);
                    }
                }
            }

            // Always add an adhoc column regardless of if an adhoc is specified
            if(nameValueCollection.Get("Adhoc") == null)
            {
                // Get is also null when only null adhocs were added. In that case this gives the
                // key one empty value, so the Adhoc field reads as "" rather than null.
                nameValueCollection.Add("Adhoc", "");
            }

            return nameValueCollection;
        }

        /// <summary>
        /// Adds the definition only when the name is not yet in the dictionary. An existing
        /// definition keeps its properties even if the collection has other keys, and the
        /// transaction then ends uncommitted with nothing changed.
        /// </summary>
        private static void CreatePropertySetDefinition(Database db, NameValueCollection nameValueCollection)
        {
            DictionaryPropertySetDefinitions myDict = new DictionaryPropertySetDefinitions(db);

            using (Transaction myT = db.TransactionManager.StartTransaction())
            {
                if (!myDict.Has("EMX20PropertySetDefinition", myT))
                {
                    PropertySetDefinition myPropSet = (PropertySetDefinition)myDict.NewEntry();
                    myPropSet.Description = "Property Set Definition for Entity Manager 2.0";

                    // Collection of filter
                    StringCollection sColl = new StringCollection();
                    foreach (string obj in selectableObjectsList)
                    {
                        sColl.Add(obj);
                    }
                    myPropSet.SetAppliesToFilter(sColl, false); // inclusive

                    foreach (string key in nameValueCollection.AllKeys)
                    {
                        // Create the definitions.
                        PropertyDefinition thisPropDef = new PropertyDefinition
                        {
                            Name = key
                        };
                        thisPropDef.Description = key;
                        thisPropDef.DataType = DataType.Text;
                        thisPropDef.DefaultData = "";
                        myPropSet.Definitions.Add(thisPropDef);
                    }

                    // Add the new propertyset.
                    myDict.AddNewRecord("EMX20PropertySetDefinition", myPropSet);
                    // Registering the new object with the transaction is what lets the commit
                    // below keep it in the database.
                    myT.AddNewlyCreatedDBObject(myPropSet, true);
                    myT.Commit();
                }
            }
        }
    }
}
