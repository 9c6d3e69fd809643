/*
 * Flattens a finished takeoff into report rows: each pay item of each takeoff object becomes one
 * SummaryTableData row. The row carries the pay item's number, description, unit and quantity
 * together with the object's entity manager attributes, length, stations, offset and side. Rows
 * can be upper-cased for output, and the final list is sorted by pay item number, alignment name
 * and begin station. A failure while building the rows shows a message box and returns the rows
 * made so far.
 */
using PELTELIN.CADD.Reports.Core.Report_Data_Classes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace QuantityTakeoffManager20
{
    /// <summary>
    /// Loads summary data.
    /// </summary>
    class SummaryTableDataLoader
    {
        /// <summary>
        /// Loads summary data.
        /// </summary>
        /// <param name="quantityTakeoffData"></param>
        /// <returns>List of SummaryTable Data Objects.</returns>
        public static List<SummaryTableData> GetSummaryTableData(QuantityTakeoffData quantityTakeoffData, bool outputUpperCase)
        {
            List<SummaryTableData> summaryTableDataList = new List<SummaryTableData>();
            SummaryTableData summaryTableData;

            try
            {
                // An object with several pay items yields one row per item, and all of those rows
                // share the object's location values.
                foreach (QuantityTakeoffObjectData quantityTakeoffObjectData in quantityTakeoffData.QuantityTakeoffObjectsList)
                {
                    foreach (PayItemData payItemData in quantityTakeoffObjectData.PayItemDataList)
                    {
                        summaryTableData = new SummaryTableData();

                        summaryTableData.PayItemNumber = payItemData.PayItemId;
                        summaryTableData.PayItemDescription = payItemData.Description;
                        summaryTableData.UnitOfMeasure = payItemData.ComputeMethodData.UnitOfMeasure;
                        summaryTableData.Duration = quantityTakeoffObjectData.EntityManagerData.Duration;
                        summaryTableData.Frequency = quantityTakeoffObjectData.EntityManagerData.Frequency;
                        // Length is rounded to one decimal place before it is formatted, so
                        // 123.456 becomes "123.5".
                        summaryTableData.Length = Math.Round(quantityTakeoffObjectData.Length, 1).ToString();
                        summaryTableData.LengthRestriction = quantityTakeoffObjectData.EntityManagerData.LengthRestriction;                 
                        summaryTableData.BarrierWidth = quantityTakeoffObjectData.EntityManagerData.BarrierWidth;
                        summaryTableData.Thickness = payItemData.ComputeMethodData.Thickness;
                        summaryTableData.Cycles = quantityTakeoffObjectData.EntityManagerData.Cycles;
                        summaryTableData.QuantityP = payItemData.ComputedQuantity;
                        summaryTableData.ConstructionPhase = quantityTakeoffObjectData.EntityManagerData.ConstructionPhase;
                        summaryTableData.AlignmentName = quantityTakeoffObjectData.EntityManagerData.AlignmentName;
                        summaryTableData.BeginStation = quantityTakeoffObjectData.StartStation;
                        summaryTableData.EndStation = quantityTakeoffObjectData.EndStation;
                        // Offset reports only the minimum offset; MaxOffset is used only to work
                        // out Side.
                        summaryTableData.Offset = quantityTakeoffObjectData.MinOffset.ToString();

                        // Side follows the offset range: min -3 and max -1 give LT, min 0 and max
                        // 4 give RT, and min -2 and max 5 give LT/RT. Both offsets at 0 match no
                        // branch and give "???".
                        if (quantityTakeoffObjectData.MinOffset < 0 && quantityTakeoffObjectData.MaxOffset <= 0)
                        {
                            summaryTableData.Side = "LT";
                        }
                        else if (quantityTakeoffObjectData.MinOffset >= 0 && quantityTakeoffObjectData.MaxOffset > 0)
                        {
                            summaryTableData.Side = "RT";
                        }
                        else if (quantityTakeoffObjectData.MinOffset < 0 && quantityTakeoffObjectData.MaxOffset > 0)
                        {
                            summaryTableData.Side = "LT/RT";
                        }
                        else
                        {
                            summaryTableData.Side = "???";
                        }

                        // ObjectId is filled with the handle string, the same value as
                        // ObjectHandle.
                        summaryTableData.ObjectId = quantityTakeoffObjectData.ObjectHandle;
                        summaryTableData.ObjectHandle = quantityTakeoffObjectData.ObjectHandle;
                        summaryTableData.DesignNotes = quantityTakeoffObjectData.EntityManagerData.DesignNotes;
                        summaryTableData.Function = quantityTakeoffObjectData.EntityManagerData.Function;
                        // SortValue is set from SortStation, but the sort below uses other keys.
                        summaryTableData.SortValue = quantityTakeoffObjectData.SortStation;

                        // Label, ConstructionRemarks and LocationDescription are not assigned in
                        // this method, so upper-casing them depends on SummaryTableData's own
                        // initial values. A null in any of these fields throws and ends the loop
                        // through the catch.
                        if (outputUpperCase)
                        {
                            summaryTableData.Label = summaryTableData.Label.ToUpper();
                            summaryTableData.AlignmentName = summaryTableData.AlignmentName.ToUpper();
                            summaryTableData.ConstructionPhase = summaryTableData.ConstructionPhase.ToUpper();
                            summaryTableData.ConstructionRemarks = summaryTableData.ConstructionRemarks.ToUpper();
                            summaryTableData.DesignNotes = summaryTableData.DesignNotes.ToUpper();
                            summaryTableData.Function = summaryTableData.Function.ToUpper();
                            summaryTableData.UnitOfMeasure = summaryTableData.UnitOfMeasure.ToUpper();
                            summaryTableData.LocationDescription = summaryTableData.LocationDescription.ToUpper();
                            summaryTableData.PayItemDescription = summaryTableData.PayItemDescription.ToUpper();
                        }

                        summaryTableDataList.Add(summaryTableData);
                    }
                }
            }
            catch (Exception ex)
            {
                // Rows built before the failure stay in the list and are still sorted and
                // returned.
                MessageBox.Show("Unable to load Summary Table Data!\n" + "\n" + "Message: " + ex.Message, "GetSummaryTableData", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // Sorting happens after the catch, so a partial list is ordered too; rows that tie on
            // all three keys keep their insertion order because OrderBy is stable.
            summaryTableDataList = summaryTableDataList.OrderBy(o => o.PayItemNumber).ThenBy(o => o.AlignmentName).ThenBy(o => o.BeginStation).ToList();
            return summaryTableDataList;
        } // End GetSummaryTableData method.
    } // End SummaryTableDataLoader class.
} // End QuantityTakeoffManager20 namespace.
