using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace QuantityTakeoffManager20.Form_Files
{
    /// <summary>
    /// Reads the pay items of one object from the pay item file AEC_Merge.xml: categories of pay items, each with its
    /// compute method, e.g.
    /// <code>
    /// &lt;AEC_Merge&gt;
    ///   &lt;Category Title="0520" Description="CURB"&gt;
    ///     &lt;PayItem Id="0520 1 10" Description="CONCRETE CURB" UnitOfMeasure="LF" ComputeMethod="1,LF,ELEMENT_LENGTH*QF)" QuantityFactor="1" /&gt;
    /// </code>
    /// The other attributes of a PayItem carry the names of the compute method's variables (Thickness, Rate, ...).
    /// </summary>
    internal static class PayItemXmlDataLoader
    {
        /// <summary>
        /// Fills the object's pay item list from the file (the drawing's folder's AEC_Merge.xml when the path is empty).
        /// Returns true when the file can't be read; a pay item the file lacks is a warning.
        /// </summary>
        internal static bool LoadPayItemData(QuantityTakeoffObjectData quantityTakeoffObjectData, string aecMergeFilePath)
        {
            XDocument payItemFile;
            try
            {
                if (string.IsNullOrWhiteSpace(aecMergeFilePath))
                {
                    string drawing = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.Filename;
                    aecMergeFilePath = Path.Combine(Path.GetDirectoryName(drawing), "AEC_Merge.xml");
                }
                payItemFile = XDocument.Load(aecMergeFilePath);
            }
            catch (Exception)
            {
                return true;
            }

            quantityTakeoffObjectData.PayItemDataList.Clear();
            foreach (TypedValue value in quantityTakeoffObjectData.PayItemXData.EntityPayItemDataList.Where(v => v.TypeCode == (short)DxfCode.ExtendedDataAsciiString))
            {
                string payItemId = value.Value.ToString();
                XElement payItem = payItemFile.Descendants("PayItem").FirstOrDefault(p => (string)p.Attribute("Id") == payItemId);
                if (payItem == null)
                {
                    var warning = new EventViewerData(Autodesk.AECC.Interop.Land.AeccEventMessageType.aeccEventMessageTypeWarning);
                    warning.Message = $"Pay Item \"{payItemId}\" Not Found in {Path.GetFileName(aecMergeFilePath)}!";
                    QuantityTakeoffManager.EventViewerMessageList.Add(warning);
                    continue;
                }
                string Read(string name, string fallback = "") => (string)payItem.Attribute(name) ?? fallback;
                var payItemData = new PayItemData
                {
                    CategoryTitle = (string)payItem.Parent.Attribute("Title") ?? "",
                    CategoryDescription = (string)payItem.Parent.Attribute("Description") ?? "",
                    PayItemId = payItemId,
                    PayItemType = Read("Type"),
                    Description = Read("Description"),
                    GroupId = Read("GroupId"),
                    SpecBookVersion = Read("SpecBookVersion")
                };
                PayItemComputeMethodData method = payItemData.ComputeMethodData;
                method.ComputeMethod = Read("ComputeMethod");
                method.ComputeMethod3D = Read("ComputeMethod3D");
                method.ComputeMethodDescription = Read("ComputeMethodDescription");
                method.UnitOfMeasure = Read("UnitOfMeasure");
                method.QuantityFactor = Read("QuantityFactor", "1");
                method.QuantityValue = Read("QuantityValue", "0");
                method.AddQty = Read("AddQty");
                method.Cycles = Read("Cycles");
                method.Duration = Read("Duration");
                method.Frequency = Read("Frequency");
                method.ExtraLength = Read("ExtraLength");
                method.Layers = Read("Layers");
                method.Pounds = Read("Pounds");
                method.Rate = Read("Rate");
                method.Skip = Read("Skip");
                method.Slope = Read("Slope");
                method.Stripe = Read("Stripe");
                method.Thickness = Read("Thickness");
                method.Weight = Read("Weight");
                quantityTakeoffObjectData.PayItemDataList.Add(payItemData);
            }
            return false;
        }
    }
}
