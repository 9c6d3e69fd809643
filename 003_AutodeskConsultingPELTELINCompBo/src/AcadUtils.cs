using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Access to the active drawing, its XDATA ("key=value" strings under a registered application), symbol tables,
    /// text creation, number formats and command-line prompts. Angles are shown and typed in degrees.
    /// </summary>
    public static class AcadUtils
    {
        public static Document Document
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; }
        }

        public static Editor Editor
        {
            get { return Document.Editor; }
        }

        public static Database Database
        {
            get { return Document.Database; }
        }

        /// <summary>
        /// Writes the message on a new line of the command line; with no drawing open (add-ins loaded at start) there is
        /// no command line and nothing is written.
        /// </summary>
        public static void WriteMessage(string message)
        {
            if (Document != null)
            {
                Editor.WriteMessage("\n" + message);
            }
        }

        public static Transaction StartTransaction()
        {
            return Database.TransactionManager.StartTransaction();
        }

        /// <summary>
        /// The application's XDATA strings of the form key=value, by key.
        /// </summary>
        public static Dictionary<string, string> GetRegAppEED(this DBObject obj, string appName)
        {
            Dictionary<string, string> values = new Dictionary<string, string>();
            ResultBuffer rb = obj.GetXDataForApplication(appName);
            if (rb != null)
            {
                foreach (TypedValue tv in rb)
                {
                    string text = tv.Value as string;
                    int at = text == null ? -1 : text.IndexOf('=');
                    if (tv.TypeCode == (short)DxfCode.ExtendedDataAsciiString && at > 0)
                    {
                        values[text.Substring(0, at)] = text.Substring(at + 1);
                    }
                }
            }
            return values;
        }

        /// <summary>
        /// Sets key=value in the application's XDATA on the object, replacing the key's earlier value; registers the
        /// application in the drawing when needed.
        /// </summary>
        public static void SetXData(DBObject obj, string appName, string key, string value)
        {
            Database db = obj.Database ?? Database;
            using (Transaction trans = db.TransactionManager.StartTransaction())
            {
                RegAppTable table = (RegAppTable)trans.GetObject(db.RegAppTableId, OpenMode.ForRead);
                if (!table.Has(appName))
                {
                    table.UpgradeOpen();
                    RegAppTableRecord record = new RegAppTableRecord();
                    record.Name = appName;
                    table.Add(record);
                    trans.AddNewlyCreatedDBObject(record, true);
                }
                trans.Commit();
            }

            List<TypedValue> values = new List<TypedValue>();
            ResultBuffer rb = obj.GetXDataForApplication(appName);
            if (rb != null)
            {
                values.AddRange(rb.AsArray());
            }
            else
            {
                values.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, appName));
            }
            TypedValue entry = new TypedValue((int)DxfCode.ExtendedDataAsciiString, key + "=" + value);
            int index = values.FindIndex(v => v.TypeCode == (short)DxfCode.ExtendedDataAsciiString &&
                                              ((v.Value as string) ?? "").StartsWith(key + "="));
            if (index >= 0)
            {
                values[index] = entry;
            }
            else
            {
                values.Add(entry);
            }
            obj.XData = new ResultBuffer(values.ToArray());
        }

        /// <summary>
        /// The middle of the hatch's extents.
        /// </summary>
        public static Point3d GetHatchMidPoint(Hatch hatch)
        {
            Extents3d extents = hatch.GeometricExtents;
            return new Point3d((extents.MinPoint.X + extents.MaxPoint.X) / 2,
                               (extents.MinPoint.Y + extents.MaxPoint.Y) / 2,
                               (extents.MinPoint.Z + extents.MaxPoint.Z) / 2);
        }

        public static string FormatAreaValue(double value)
        {
            return value.ToString("0.00", CultureInfo.InvariantCulture);
        }

        public static string FormatDistanceValue(double value)
        {
            return value.ToString("0.00", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// An angle in radians, shown in degrees.
        /// </summary>
        public static string FormatAngleValue(double value)
        {
            return (value * 180.0 / Math.PI).ToString("0.00", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Adds a text to the current space; the rotation is in degrees. Any alignment but Left places the text at its
        /// alignment point.
        /// </summary>
        public static ObjectId AddDBText(Transaction trans, Point3d position, string text, ObjectId layerId, ObjectId textStyleId,
                                         double height, double rotation, TextHorizontalMode horizontalMode)
        {
            DBText dbText = new DBText();
            dbText.SetDatabaseDefaults(Database);
            dbText.TextString = text;
            dbText.Position = position;
            dbText.Height = height;
            dbText.Rotation = rotation * Math.PI / 180.0;
            if (!layerId.IsNull)
            {
                dbText.LayerId = layerId;
            }
            if (!textStyleId.IsNull)
            {
                dbText.TextStyleId = textStyleId;
            }
            dbText.HorizontalMode = horizontalMode;
            if (horizontalMode != TextHorizontalMode.TextLeft)
            {
                dbText.AlignmentPoint = position;
            }
            BlockTableRecord space = (BlockTableRecord)trans.GetObject(Database.CurrentSpaceId, OpenMode.ForWrite);
            ObjectId id = space.AppendEntity(dbText);
            trans.AddNewlyCreatedDBObject(dbText, true);
            return id;
        }

        /// <summary>
        /// Layer names and ids; with excludeXrefLayers the layers of attached drawings (name with '|') are left out.
        /// </summary>
        public static IDictionary<string, ObjectId> GetLayers(bool excludeXrefLayers)
        {
            IDictionary<string, ObjectId> layers = GetSymbols(Database.LayerTableId);
            if (excludeXrefLayers)
            {
                foreach (string name in new List<string>(layers.Keys))
                {
                    if (name.Contains("|"))
                    {
                        layers.Remove(name);
                    }
                }
            }
            return layers;
        }

        public static IDictionary<string, ObjectId> GetTextStyles()
        {
            return GetSymbols(Database.TextStyleTableId);
        }

        private static IDictionary<string, ObjectId> GetSymbols(ObjectId tableId)
        {
            IDictionary<string, ObjectId> symbols = new Dictionary<string, ObjectId>();
            using (Transaction trans = StartTransaction())
            {
                SymbolTable table = (SymbolTable)trans.GetObject(tableId, OpenMode.ForRead);
                foreach (ObjectId id in table)
                {
                    SymbolTableRecord record = (SymbolTableRecord)trans.GetObject(id, OpenMode.ForRead);
                    symbols[record.Name] = id;
                }
                trans.Commit();
            }
            return symbols;
        }

        /// <summary>
        /// The layer's id, or a null id when the drawing has no such layer.
        /// </summary>
        public static ObjectId GetLayerId(string name)
        {
            ObjectId id;
            return GetLayers(false).TryGetValue(name, out id) ? id : ObjectId.Null;
        }

        /// <summary>
        /// The text style's id, or a null id when the drawing has no such style.
        /// </summary>
        public static ObjectId GetTextStyleId(string name)
        {
            ObjectId id;
            return GetTextStyles().TryGetValue(name, out id) ? id : ObjectId.Null;
        }

        /// <summary>
        /// The style's fixed text height (0: the height is chosen per text).
        /// </summary>
        public static double GetTextStyleHeight(ObjectId textStyleId)
        {
            using (Transaction trans = StartTransaction())
            {
                TextStyleTableRecord style = (TextStyleTableRecord)trans.GetObject(textStyleId, OpenMode.ForRead);
                trans.Commit();
                return style.TextSize;
            }
        }

        /// <summary>
        /// Asks for a positive distance; false when the user cancels.
        /// </summary>
        public static bool GetDistanceValue(ref double value, string prompt)
        {
            PromptDoubleOptions options = new PromptDoubleOptions("\n" + prompt);
            options.AllowNegative = false;
            options.AllowZero = false;
            PromptDoubleResult result = Editor.GetDouble(options);
            if (result.Status == PromptStatus.OK)
            {
                value = result.Value;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Asks for an angle in degrees and gives it in radians; false when the user cancels.
        /// </summary>
        public static bool GetRotationValue(ref double value)
        {
            PromptDoubleResult result = Editor.GetDouble(new PromptDoubleOptions("\nSpecify rotation angle in degrees: "));
            if (result.Status == PromptStatus.OK)
            {
                value = result.Value * Math.PI / 180.0;
                return true;
            }
            return false;
        }
    }
}
