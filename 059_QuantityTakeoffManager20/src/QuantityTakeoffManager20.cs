/*
 * Provides two AutoCAD commands and the data types behind a quantity takeoff tool. One command
 * opens the takeoff manager form without blocking the drawing, and hooks document activation so
 * that the form's alignment combo box is initialized again for each drawing that becomes active.
 * The other command prints named property set values of one picked object to the command line.
 * EntityManagerDataLoader turns the raw XData TypedValue list held on a QuantityTakeoffObjectData
 * into an EntityManagerData by reading "Key=value" and "adhoc=" strings, so a caller must fill
 * EntityManagerXDataList before calling either loader. The parsed data replaces the object's
 * EntityManagerData only when the application name read from the XData matches the one each loader
 * expects.
 */
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

namespace QuantityTakeoffManager20
{
    /// <summary>
    /// Holds both commands; the form field is shared between the command that opens the form and
    /// the activation handler that updates it.
    /// </summary>
    public class Civil3DTakeoffManager
    {
        /// <summary>
        /// Latest form opened by the command, replaced on each run and read by
        /// DocumentActivatedEventHandler, so activation always reaches the newest form.
        /// </summary>
        private QuantityTakeoffManagerForm quantityTakeoffManagerForm;

        /// <summary>
        /// Each run creates a new form rather than reusing one already open, then registers the
        /// activation handler for it.
        /// </summary>
        [CommandMethod("QuantityTakeoffManager20")]
        public void ShowQuantityTakeoffManager()
        {
            quantityTakeoffManagerForm = new QuantityTakeoffManagerForm();
            // Captures this particular form in a local so the closed handler below compares the
            // field against the form it was attached to, not whichever form the field holds later.
            QuantityTakeoffManagerForm form = quantityTakeoffManagerForm;
            form.FormClosed += (s, e) =>
            {
                // If the command ran again and a newer form replaced the field, closing the older
                // form leaves the activation handler in place for the newer one; only closing the
                // current form detaches it.
                if (quantityTakeoffManagerForm == form)
                {
                    Core.Application.DocumentManager.DocumentActivated -=
                        new DocumentCollectionEventHandler(DocumentActivatedEventHandler);
                }
            };
            // A modeless dialog returns at once and leaves the drawing usable, so the subscription
            // below is made while the form is already showing.
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(quantityTakeoffManagerForm);
            // Removing before adding keeps a single subscription: delegates built from the same
            // instance method on the same object compare equal, so running the command twice does
            // not register the handler twice.
            Core.Application.DocumentManager.DocumentActivated -=
                new DocumentCollectionEventHandler(DocumentActivatedEventHandler);
            Core.Application.DocumentManager.DocumentActivated +=
                new DocumentCollectionEventHandler(DocumentActivatedEventHandler);
        }

        /// <summary>
        /// Diagnostic command that reports the property set values of one selected object.
        /// </summary>
        [CommandMethod("GetPSetData")]
        public void GetPSetData()
        {

            EntityManagerDataLoader.GetPropertySetData();
        }

        /// <summary>
        /// Runs on every document activation so the form's alignment combo box reflects the drawing
        /// that just became active.
        /// </summary>
        public void DocumentActivatedEventHandler(Object senderObj, DocumentCollectionEventArgs args)
        {
            // Activation events that carry no document are ignored.
            if (args.Document != null)
            {
                quantityTakeoffManagerForm.InitializeAlignmentsComboBox();
            }
        }
    }

    //---------------------------------------------------------------------------------------------

    public class AlignmentData
    {
        /// <summary>
        /// Name starts as empty text rather than null; ObjectId keeps its default value until a
        /// caller sets it.
        /// </summary>
        public AlignmentData() 
        {
            this.Name = "";
        }
        /// <summary>
        /// Database id of the alignment, used to open it inside a transaction.
        /// </summary>
        public ObjectId ObjectId { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Station range as stored; nothing here checks that the start is below the end.
        /// </summary>
        public double StartingStation { get; set; }
        public double EndingStation { get; set; }
    }

    //---------------------------------------------------------------------------------------------

    public class EntityManagerData
    {
        /// <summary>
        /// Every text field starts as "", so a key missing from the XData reads as empty text,
        /// never null.
        /// </summary>
        public string AlignmentName { get; set; } = "";
        /// <summary>
        /// Defaults to "AutoCAD" and is overwritten by any 1001 entry the loaders read; the loaders
        /// attach the data only when this ends up equal to their expected name.
        /// </summary>
        public string ApplicationName { get; set; } = "AutoCAD";

        /// <summary>
        /// Block, layer, compute method and similar fields keep the raw text after the "Key="
        /// prefix; nothing is parsed into numbers, and QuantityFactor stays text as well.
        /// </summary>
        public string Block { get; set; } = "";
        public string BlockLibrary { get; set; } = "";
        public string BlockScale { get; set; } = "";
        public string CategoryPath { get; set; } = "";
        public string ComputeMethod { get; set; } = "";
        public string ComputeMethodType { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// BarrierWidth through LengthRestriction are filled from "adhoc=" entries, the other text
        /// fields from plain "Key=value" entries.
        /// </summary>
        public string BarrierWidth { get; set; } = "";
        public string ConstructionPhase { get; set; } = "";
        public string Cycles { get; set; } = "";
        public string Duration { get; set; } = "";
        public string DesignNotes { get; set; } = "";
        public string Function { get; set; } = "";
        public string Frequency { get; set; } = "";
        public string LengthRestriction { get; set; } = "";
        public string Layer { get; set; } = "";
        public string PayItem { get; set; } = "";
        public string QuantityFactor { get; set; } = "";
        public string Units { get; set; } = "";
        /// <summary>
        /// Holds the text of the last 1070 (16-bit integer) XData entry read, as a string.
        /// </summary>
        public string Value { get; set; } = "";
    }

    //---------------------------------------------------------------------------------------------

    public class EventViewerData
    {
        /// <summary>
        /// The message type is fixed by the caller at construction; the text starts empty.
        /// </summary>
        public EventViewerData(AeccEventMessageType messageType) 
        {  
            this.Message = "";
            this.MessageType = messageType;
        }

        public AeccEventMessageType MessageType { get; set; }
        public string Message { get; set; }
    }

    //---------------------------------------------------------------------------------------------

    public class PaletteData
    {
        /// <summary>
        /// Alignment whose stations the palette works against; it is not created here, so it is
        /// null until assigned.
        /// </summary>
        public AlignmentData BaselineAlignmentData { get; set; }
        /// <summary>
        /// All include and output options start off, so nothing optional is included until the user
        /// turns it on.
        /// </summary>
        public bool IncludeEntityManagerObjects { get; set; } = false;
        public bool IncludeDrainageObjects { get; set; } = false;
        public bool IncludeNonAlignmentAssociatedObjects { get; set; } = false;
        public bool IncludeXrefFiles { get; set; } = false;

        public bool OutputUpperCase { get; set; } = false;
    }

    //---------------------------------------------------------------------------------------------

    public class QuantityReportsPaletteData : PaletteData
    {
        /// <summary>
        /// ReportExtents is a text choice; the station range and the offsets below all start at
        /// zero.
        /// </summary>
        public string ReportExtents { get; set; } = "";
        public double StartingStation { get; set; } = 0.0;
        public double EndingStation { get; set; } = 0.0;

        /// <summary>
        /// Offset limits on each side, zero by default.
        /// </summary>
        public double OffsetLeft {  get; set; } = 0.0;
        public double OffsetRight { get; set; } = 0.0;
    }

    //---------------------------------------------------------------------------------------------

    public class SummaryTablesPaletteData : PaletteData
    {
        // Checkboxes
        public bool BarrierWallsChecked { get; set; } = false;
        /// <summary>
        /// One flag per summary table category; each starts unchecked.
        /// </summary>
        public bool CurbAndTrafficSeparatorsChecked { get; set; } = false;
        public bool DitchPavementChecked { get; set; } = false;
        public bool DrivewaysChecked { get; set; } = false;
        public bool EdgedrainChecked { get; set; } = false;
        public bool ErosionControlChecked { get; set; } = false;
        public bool FencingChecked { get; set; } = false;
        public bool FrenchDrainChecked { get; set; } = false;
        public bool GuardrailChecked { get; set; } = false;
        public bool MailboxesChecked { get; set; } = false;
        public bool MiscAsphaltChecked { get; set; } = false;
        public bool PavementChecked { get; set; } = false;
        public bool PedestrianLCDChecked { get; set; } = false;
        public bool PerformanceTurfChecked { get; set; } = false;
        public bool PermanentCrashCushionsChecked { get; set; } = false;
        public bool PermanentCrashCushions2019Checked { get; set; } = false;
        public bool RailingChecked { get; set; } = false;
        public bool SideWalkChecked { get; set; } = false;
        public bool TemporaryCrashCushionsChecked { get; set; } = false;
        public bool TrenchDrainChecked { get; set; } = false;
        public bool TurnoutsChecked { get; set; } = false;
        public bool UnderdrainChecked { get; set; } = false;
        public bool UtilityAdjustmentsChecked { get; set; } = false;

        // Output options
        public bool CreateCsvFiles { get; set; } = false;
        /// <summary>
        /// CSV output and opening the files both start off, and the output folder starts empty
        /// until chosen.
        /// </summary>
        public bool OpenOutputFiles { get; set; } = false;
        public string OutputFileDirectory { get; set; } = "";
    }

    //---------------------------------------------------------------------------------------------

    class CategoryDisplayData
    {
        /// <summary>
        /// Text fields and the pay item list start empty, so a category can be displayed before any
        /// pay items are added to it.
        /// </summary>
        public CategoryDisplayData()
        {
            this.PayItemId = "";
            this.Description = "";
            this.UnitOfMeasure = "";
            this.ComputeMethod = "";

            this.PayItemsList = new List<PayItemDisplayData>();
        }

        public string PayItemId { get; set; }
        public string Description { get; set; }
        public string UnitOfMeasure { get; set; }
        public string ComputeMethod { get; set; }

        /// <summary>
        /// Pay items shown under this category.
        /// </summary>
        internal List<PayItemDisplayData> PayItemsList { get; set; }
    }
    //---------------------------------------------------------------------------------------------

    class PayItemDisplayData
    {
        /// <summary>
        /// Text fields start empty so display code can use them without null checks.
        /// </summary>
        public PayItemDisplayData()
        {
            this.PayItemId = "";
            this.Description = "";
            this.UnitOfMeasure = "";
            this.ComputeMethod = "";
        }

        public string PayItemId { get; set; }
        public string Description { get; set; }
        public string UnitOfMeasure { get; set; }
        public string ComputeMethod { get; set; }
    }

    //---------------------------------------------------------------------------------------------

    public class QuantityTakeoffData
    {
        /// <summary>
        /// Both members are created up front, so callers can add objects and read the baseline's
        /// Name straight away.
        /// </summary>
        public QuantityTakeoffData() 
        {
            this.QuantityTakeoffObjectsList = new List<QuantityTakeoffObjectData>();
            this.BaselineAlignment = new AlignmentData();
        }

        /// <summary>
        /// Objects collected for takeoff against the baseline alignment.
        /// </summary>
        public List<QuantityTakeoffObjectData> QuantityTakeoffObjectsList { get; set; }
        public AlignmentData BaselineAlignment { get; set; }
    }

    //---------------------------------------------------------------------------------------------

    public class QuantityTakeoffObjectData
    {
        /// <summary>
        /// Database id of the drawing object; ObjectHandle keeps its handle as text.
        /// </summary>
        public ObjectId ObjectId { get; set; }
        public string ObjectHandle { get; set; } = "";
        /// <summary>
        /// Runtime type of the object, nullable because it is not set by default.
        /// </summary>
        public Type? ObjectType { get; set; } 
        public string ObjectTypeName { get; set; } = "";
        public string ObjectName { get; set; } = "";
        /// <summary>
        /// Measured quantities start at zero; Count is a double like Length and Area.
        /// </summary>
        public double Length { get; set; } =  0.0;
        public double Area { get; set; } = 0.0;
        public double Count { get; set; } = 0.0;
        /// <summary>
        /// Points gathered for the object, an empty collection by default.
        /// </summary>
        public Point3dCollection DataPoints { get; set; } = new Point3dCollection();
        /// <summary>
        /// Station values at each end are kept as text; SortStation holds a numeric station beside
        /// them.
        /// </summary>
        public string StartStation { get; set; } = "";
        public string EndStation { get; set; } = "";
        /// <summary>
        /// Smallest and largest offset, both zero by default.
        /// </summary>
        public double MinOffset { get; set; } = 0.0;
        public double MaxOffset { get; set; } = 0.0;
        public double SortStation { get; set; } = 0.0;

        /// <summary>
        /// Raw XData lists and the EntityManagerData parsed from them; the loaders read
        /// EntityManagerXData and replace EntityManagerData only on an application name match, so
        /// otherwise the default, empty object stays.
        /// </summary>
        internal EntityManagerXData EntityManagerXData { get; set; } = new EntityManagerXData();
        internal EntityManagerData EntityManagerData { get; set; } = new EntityManagerData();
        internal EntityPayItemXData PayItemXData { get; set; } = new EntityPayItemXData();
        internal PayItemFormulaParametersXData FormulaParameterXData { get; set; } = new PayItemFormulaParametersXData();
        /// <summary>
        /// Pay items linked to this object, empty by default.
        /// </summary>
        internal List<PayItemData> PayItemDataList { get; set; } = new List<PayItemData>();

    }

    //---------------------------------------------------------------------------------------------

    class EntityManagerXData
    {
        /// <summary>
        /// Raw TypedValue entries in stored order; the loaders walk the list from start to end, so
        /// a later entry for the same field overwrites an earlier one.
        /// </summary>
        public List<TypedValue> EntityManagerXDataList { get; set; } = new List<TypedValue>();
    }

    //---------------------------------------------------------------------------------------------

    class EntityPayItemXData
    {
        /// <summary>
        /// Raw pay item XData entries, empty by default.
        /// </summary>
        public List<TypedValue> EntityPayItemDataList { get; set; } = new List<TypedValue>();
    }

    //---------------------------------------------------------------------------------------------

    class PayItemFormulaParametersXData
    {
        /// <summary>
        /// Raw formula parameter XData entries, empty by default.
        /// </summary>
        public List<TypedValue> FormulaParametersList { get; set; } = new List<TypedValue>();
    }

    //---------------------------------------------------------------------------------------------

    class PayItemData
    {
        /// <summary>
        /// Category and pay item identifiers are kept as text; ComputedQuantity starts at zero.
        /// </summary>
        public string CategoryTitle { get; set; } = "";
        public string CategoryDescription { get; set; } = "";
        public string PayItemId { get; set; } = "";
        public string PayItemType { get; set; } = "";
        public string Description { get; set; } = "";
        public string GroupId { get; set; } = "";
        public string SpecBookVersion { get; set; } = "";
        public double ComputedQuantity { get; set; } = 0.0;

        /// <summary>
        /// Compute method settings for this pay item, created empty.
        /// </summary>
        internal PayItemComputeMethodData ComputeMethodData { get; set; } = new PayItemComputeMethodData();
    }

    //--------------------------------------------------------------------------------------------

    class PayItemComputeMethodData
    {
        /// <summary>
        /// Every compute method parameter is stored as text, empty by default, so callers must
        /// parse any numbers themselves.
        /// </summary>
        public string ComputeMethod { get; set; } = "";
        public string ComputeMethod3D { get; set; } = "";
        public string ComputeMethodDescription { get; set; } = "";
        public string UnitOfMeasure { get; set; } = "";

        public string QuantityFactor { get; set; } = "";
        public string QuantityValue { get; set; } = "";

        public string AddQty { get; set; } = "";
        public string Cycles { get; set; } = "";
        public string Duration { get; set; } = "";
        public string Frequency { get; set; } = "";

        public string ExtraLength { get; set; } = "";
        public string Layers { get; set; } = "";
        public string Pounds { get; set; } = "";
        public string Rate { get; set; } = "";
        public string Skip { get; set; } = "";
        public string Slope { get; set; } = "";
        public string Stripe { get; set; } = "";
        public string Thickness { get; set; } = "";
        public string Weight { get; set; } = "";
    }

    //--------------------------------------------------------------------------------------------

    class EntityManagerDataLoader
    {
        /// <summary>
        /// Prompts for one entity, opens it read-only, walks each attached property set, and prints
        /// the values whose definition names appear in the switch below.
        /// </summary>
        public static void GetPropertySetData()
        {
            var doc = Core.Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            var db = doc.Database;

            // A cancelled or failed pick ends the command before any transaction is started.
            PromptEntityResult per = ed.GetEntity("\nSelect object: ");
            if (per.Status != PromptStatus.OK)
                return;

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // The "as" cast gives null for an object that is not an Entity, which is handled
                // just below.
                var entity = tr.GetObject(per.ObjectId, OpenMode.ForRead) as Entity;

                if (entity == null)
                {
                    ed.WriteMessage("\nNot a valid entity.");
                    // Returning inside the using block disposes the transaction without a commit;
                    // nothing was changed, so nothing is lost.
                    return;
                }

                // Get attached property sets
                ObjectIdCollection psetIds =
                    PropertyDataServices.GetPropertySets(entity);

                // Each attached property set is opened read-only in the same transaction.
                foreach (ObjectId psetId in psetIds)
                {
                    var pset = tr.GetObject(psetId, OpenMode.ForRead)
                               as PropertySet;

                    if (pset == null)
                        continue;

                    ed.WriteMessage($"\n--- Property Set: {pset.PropertySetDefinitionName} ---");

                    // Get property set definition
                    var psetDef = tr.GetObject(pset.PropertySetDefinition, OpenMode.ForRead)
                                  as PropertySetDefinition;

                    // Property names live on the definition; without it the values cannot be
                    // named, so the set is skipped after its heading has already been printed.
                    if (psetDef == null)
                        continue;

                    // Each value carries only an id; its name comes from the definition entry with
                    // the same id, found in the next step.
                    foreach (PropertySetData data in pset.PropertySetData)
                    {
                        // Match property by ID
                        var propDef = psetDef.Definitions
                            .Cast<PropertyDefinition>()
                            .FirstOrDefault(d => d.Id == data.Id);

                        // A value whose id has no definition entry is skipped.
                        if (propDef == null)
                            continue;

                        // A new EntityManagerData is made for each property, so each case below
                        // fills a single field on its own object.
                        EntityManagerData entityManagerData = new EntityManagerData();
                        string propertyName = propDef.Name;
                        object propertyValue = data.GetData();


                        // Names are matched exactly and case-sensitively; properties with other
                        // names are skipped. The string casts expect text values: a value of
                        // another type throws, and with no catch here the command ends.
                        switch (propDef.Name)
                        {
                            // Item Name and Adhoc are only printed, not stored.
                            case "Item Name":
                                ed.WriteMessage($"\nItem Name = {data.GetData()}");
                                break;

                            case "PayItem Id":
                                entityManagerData.PayItem = (string)data.GetData();
                                ed.WriteMessage($"\nPayItem Id = {data.GetData()}");
                                break;

                            case "Compute Method":
                               entityManagerData.ComputeMethod = (string)data.GetData();
                                ed.WriteMessage($"\nCompute Method = {data.GetData()}");
                                break;

                            case "Unit Of Measure":
                                entityManagerData.Units = (string)data.GetData();
                                ed.WriteMessage($"\nUnit Of Measure = {data.GetData()}");
                                break;

                            case "Block":
                                entityManagerData.Block = (string)data.GetData();
                                ed.WriteMessage($"\nBlock = {data.GetData()}");
                                break;

                            case "Layer":
                                entityManagerData.Layer = (string)data.GetData();
                                ed.WriteMessage($"\nLayer = {data.GetData()}");
                                break;

                            case "Alignment Name":
                                entityManagerData.AlignmentName = (string)data.GetData();
                                ed.WriteMessage($"\nAlignment Name = {data.GetData()}");
                                break;

                            case "Adhoc":
                                ed.WriteMessage($"\nAdhoc = {data.GetData()}");
                                break;
                        }
                    }
                }

                // Commit ends the read-only transaction; nothing in the drawing was modified.
                tr.Commit();
            }
        }
        /// <summary>
        /// This reads the XData saved under the "PELTELINEntityManager" application into an
        /// EntityManagerData and attaches it to the takeoff object. It uses the same key scheme as
        /// LoadEntityManager20XData, but with a different set of keys and a different required
        /// application name.
        /// </summary>
        public static void LoadEntityManagerXData(QuantityTakeoffObjectData quantityTakeoffObjectData)
        {
            // Any exception during parsing, such as too few fields in a matching adhoc entry, is
            // caught below and reported, and the object's EntityManagerData is left unchanged.
            try
            {
                // Values are gathered into a new object and attached only at the end, so a
                // mismatch or failure leaves the object's existing data in place.
                EntityManagerData entityManagerData = new EntityManagerData();

                foreach (TypedValue value in quantityTakeoffObjectData.EntityManagerXData.EntityManagerXDataList)
                {
                    // TypeCode is a short, so its text is the decimal group code: in XData, 1001
                    // is the registered application name, 1070 a 16-bit integer and 1000 a string.
                    if (value.TypeCode.ToString() == "1001")
                    {
                        // Each 1001 entry overwrites the name, so when the list holds several
                        // applications the last name decides the check at the end, while strings
                        // from all of them are merged.
                        entityManagerData.ApplicationName = value.Value.ToString();
                    }

                    if (value.TypeCode.ToString() == "1070")
                    {
                        entityManagerData.Value = value.Value.ToString();
                    }

                    if (value.TypeCode.ToString() == "1000")
                    {
                        string tempValue = value.Value.ToString();

                        // Every key includes its "=", so "ComputeMethod=" does not match
                        // "ComputeMethodType=x" and "Block=" does not match "BlockScale=x"; the
                        // order of these tests does not change which branch runs.
                        if (tempValue.StartsWith("PayItem="))
                        {
                            // Replace strips each copy of the key from the text; for "PayItem=ABC"
                            // it leaves "ABC".
                            string tempPayItem = tempValue.Replace("PayItem=", "");

                            entityManagerData.PayItem = tempPayItem;
                        }

                        else if (tempValue.StartsWith("Description="))
                        {
                            string tempDescription = tempValue.Replace("Description=", "");

                            entityManagerData.Description = tempDescription;
                        }

                        else if (tempValue.StartsWith("Layer="))
                        {
                            string tempLayer = tempValue.Replace("Layer=", "");

                            entityManagerData.Layer = tempLayer;
                        }

                        else if (tempValue.StartsWith("Block="))
                        {
                            string tempBlock = tempValue.Replace("Block=", "");

                            entityManagerData.Block = tempBlock;
                        }

                        else if (tempValue.StartsWith("ComputeMethod="))
                        {
                            string tempComputeMethod = tempValue.Replace("ComputeMethod=", "");

                            entityManagerData.ComputeMethod = tempComputeMethod;
                        }

                        else if (tempValue.StartsWith("ComputeMethodType="))
                        {
                            string tempComputeMethodType = tempValue.Replace("ComputeMethodType=", "");

                            entityManagerData.ComputeMethodType = tempComputeMethodType;
                        }

                        else if (tempValue.StartsWith("QuantityFactor="))
                        {
                            string tempQuantityFactor = tempValue.Replace("QuantityFactor=", "");

                            entityManagerData.QuantityFactor = tempQuantityFactor;
                        }

                        else if (tempValue.StartsWith("BlockScale="))
                        {
                            string tempBlockScale = tempValue.Replace("BlockScale=", "");

                            entityManagerData.BlockScale = tempBlockScale;
                        }

                        else if (tempValue.StartsWith("BlockLibrary="))
                        {
                            string tempBlockLibrary = tempValue.Replace("BlockLibrary=", "");

                            entityManagerData.BlockLibrary = tempBlockLibrary;
                        }

                        else if (tempValue.StartsWith("CategoryPath="))
                        {
                            string tempCategoryPath = tempValue.Replace("CategoryPath=", "");

                            entityManagerData.CategoryPath = tempCategoryPath;
                        }

                        else if (tempValue.StartsWith("AlignmentName="))
                        {
                            string tempAlignmentName = tempValue.Replace("AlignmentName=", "");

                            entityManagerData.AlignmentName = tempAlignmentName;
                        }

                        else if (tempValue.StartsWith("adhoc="))
                        {
                            // The entry is split at every comma, with the quoted label in the
                            // first part and the value in the fourth. For adhoc="CYCLES",a,b,"3"
                            // the parts are adhoc="CYCLES", a, b and "3", so Cycles becomes 3 once
                            // the quotes are removed.
                            char[] charsToTrim = { ',' };
                            string[] result = tempValue.Split(charsToTrim);

                            // Labels are compared exactly, quotes included, and unlisted labels
                            // are ignored. A value containing a comma keeps only the text before
                            // that comma, and a matching label with fewer than four parts throws
                            // when result[3] is read.
                            if (result[0] == "adhoc=\"BARRIER WIDTH\"")
                            {
                                entityManagerData.BarrierWidth = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"CONST. PHASE\"")
                            {
                                entityManagerData.ConstructionPhase = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"CYCLES\"")
                            {
                                entityManagerData.Cycles = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"DURATION\"")
                            {
                                entityManagerData.Duration = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"FREQUENCY\"")
                            {
                                entityManagerData.Frequency = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"DESIGN NOTES\"")
                            {
                                entityManagerData.DesignNotes = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"FUNCTION\"")
                            {
                                entityManagerData.Function = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"LENGTH RESTRICTION\"")
                            {
                                entityManagerData.LengthRestriction = result[3].Replace("\"", "");
                            }
                        }
                    }
                }

                // The parsed data is attached only when the last application name read equals this
                // one; otherwise it is discarded.
                if (entityManagerData.ApplicationName == "PELTELINEntityManager")
                {
                    quantityTakeoffObjectData.EntityManagerData = entityManagerData;
                }
            }
            catch (System.Exception ex)
            {
                // The message box blocks until dismissed, then the method returns normally, so a
                // caller cannot tell a failure from a name mismatch by the result.
                MessageBox.Show("Unable to load Entity Manger Data!" +
                "\n\nMessage: " + ex.Message, "LoadEntityManagerData", MessageBoxButtons.OK, MessageBoxIcon.Error);

            }
        }

        /// <summary>
        /// Walks the same XData list as LoadEntityManagerXData with a different set of keys, takes
        /// the description from "PayItemDescription=", and requires a different application name at
        /// the end.
        /// </summary>
        public static void LoadEntityManager20XData(QuantityTakeoffObjectData quantityTakeoffObjectData)
        {
            try
            {
                EntityManagerData entityManagerData = new EntityManagerData();

                foreach (TypedValue value in quantityTakeoffObjectData.EntityManagerXData.EntityManagerXDataList)
                {
                    // Group codes are read as in the other loader: 1001 application name, 1070
                    // integer, 1000 string, with the last 1001 entry deciding the final check.
                    if (value.TypeCode.ToString() == "1001")
                    {
                        entityManagerData.ApplicationName = value.Value.ToString();
                    }

                    if (value.TypeCode.ToString() == "1070")
                    {
                        entityManagerData.Value = value.Value.ToString();
                    }

                    if (value.TypeCode.ToString() == "1000")
                    {
                        string tempValue = value.Value.ToString();

                        if (tempValue.StartsWith("ItemName="))
                        {
                            string tempItemName = tempValue.Replace("ItemName=", "");
                        }

                        else if (tempValue.StartsWith("ItemDescription="))
                        {
                            string tempItemDescription = tempValue.Replace("ItemDescription=", "");
                        }

                        else if (tempValue.StartsWith("PayItem="))
                        {
                            string tempPayItem = tempValue.Replace("PayItem=", "");

                            entityManagerData.PayItem = tempPayItem;
                        }

                        else if (tempValue.StartsWith("PayItemDescription="))
                        {
                            string tempPayItemDescription = tempValue.Replace("PayItemDescription=", "");

                            entityManagerData.Description = tempPayItemDescription;
                        }


                        else if (tempValue.StartsWith("ComputeMethod="))
                        {
                            string tempComputeMethod = tempValue.Replace("ComputeMethod=", "");

                            entityManagerData.ComputeMethod = tempComputeMethod;
                        }

                        else if (tempValue.StartsWith("ComputeMethode3D="))
                        {
                            string tempComputeMethod3D = tempValue.Replace("ComputeMethod3D=", "");
                        }

                        else if (tempValue.StartsWith("ComputeMethodDescription="))
                        {
                            string tempComputeMethodDescription = tempValue.Replace("ComputeMethodDescription=", "");
                        }

                        else if (tempValue.StartsWith("UnitOfMeasure="))
                        {
                            string tempUnitOfMeasure = tempValue.Replace("UnitOfMeasure=", "");
                        }

                        else if (tempValue.StartsWith("Block="))
                        {
                            string tempBlock = tempValue.Replace("Block=", "");

                            entityManagerData.Block = tempBlock;
                        }

                        else if (tempValue.StartsWith("Layer="))
                        {
                            string tempLayer = tempValue.Replace("Layer=", "");

                            entityManagerData.Layer = tempLayer;
                        }

                        else if (tempValue.StartsWith("Class="))
                        {
                            string tempClass = tempValue.Replace("Class=", "");
                        }

                        else if (tempValue.StartsWith("AlignmentName="))
                        {
                            string tempAlignmentName = tempValue.Replace("AlignmentName=", "");

                            entityManagerData.AlignmentName = tempAlignmentName;
                        }

                        else if (tempValue.StartsWith("adhoc="))
                        {
                            // Same adhoc parsing as the other loader: the quoted label is in the
                            // first comma-separated part and the value in the fourth, with its
                            // quotes removed.
                            char[] charsToTrim = { ',' };
                            string[] result = tempValue.Split(charsToTrim);

                            if (result[0] == "adhoc=\"BARRIER WIDTH\"")
                            {
                                entityManagerData.BarrierWidth = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"CONST. PHASE\"")
                            {
                                entityManagerData.ConstructionPhase = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"CYCLES\"")
                            {
                                entityManagerData.Cycles = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"DURATION\"")
                            {
                                entityManagerData.Duration = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"FREQUENCY\"")
                            {
                                entityManagerData.Frequency = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"DESIGN NOTES\"")
                            {
                                entityManagerData.DesignNotes = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"FUNCTION\"")
                            {
                                entityManagerData.Function = result[3].Replace("\"", "");
                            }

                            if (result[0] == "adhoc=\"LENGTH RESTRICTION\"")
                            {
                                entityManagerData.LengthRestriction = result[3].Replace("\"", "");
                            }
                        }
                    }
                }

                // The object keeps its previous EntityManagerData unless the last application name
                // read equals this one.
                if (entityManagerData.ApplicationName == "EntityManager20")
                {
                    quantityTakeoffObjectData.EntityManagerData = entityManagerData;
                }
            }
            catch (System.Exception ex)
            {
                // Uses the same text and caption as the other loader, so the message box does not
                // show which of the two loaders failed.
                MessageBox.Show("Unable to load Entity Manger Data!" +
                "\n\nMessage: " + ex.Message, "LoadEntityManagerData", MessageBoxButtons.OK, MessageBoxIcon.Error);

            }
        }
    }
}
