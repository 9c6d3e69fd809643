using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AutoCADApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using PavementMarkingToolsCore;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using Exception = System.Exception;

namespace Common
{
    /// <summary>
    /// Static helpers that read alignments from the active drawing, keep a name cache shared
    /// between dialogs, and parse and compare station strings.
    /// </summary>
    public static class AlignmentUtility
    {
        /// <summary>
        /// When true, AlignmentNames holds the drawing's names; when false the list is kept empty.
        /// </summary>
        private static bool _useCache = false;

        /// <summary>
        /// List of alignment names for working between different dialog boxes.
        /// </summary>
        public static List<string> AlignmentNames { get; private set; } = new List<string>();

        /// <summary>
        /// Cache alignment names.
        /// </summary>
        /// <param name="value"></param>
        public static void UseCache(bool value)
        {
            // Turning the cache on reloads it from the drawing, and turning it off empties it, so
            // the list never survives a toggle.
            _useCache = value;
            if (_useCache)
                LoadAlignmentNames();
            else
                AlignmentNames.Clear();
        }

        /// <summary>
        /// Loads alignment names into internal list.
        /// </summary>
        public static void LoadAlignmentNames()
        {
            AlignmentNames.Clear();
            // The list is replaced, not refilled, so any caller holding the previous list instance
            // keeps the stale one.
            AlignmentNames = AlignmentUtility.GetAlignmentNames(true);
        }

        /// <summary>
        /// Adds an alignmaent name to internal cache.  Duplicates not added.
        /// </summary>
        /// <param name="name"></param>
        public static void AddAlignmentName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                return;

            // The match is case-sensitive, so names differing only in case are both kept.
            if (AlignmentNames.Contains(name))
                return;

            AlignmentNames.Add(name);
            // Sorting after each add keeps the list ordered, but it also moves the leading empty
            // entry that LoadAlignmentNames puts first.
            AlignmentNames.Sort();
        }

        /// <summary>
        /// Resolved on every access, so it always follows whichever drawing is active at the time.
        /// </summary>
        public static Document Document => AutoCADApp.DocumentManager.MdiActiveDocument;

        public static Database Database => Document.Database;

        /// <summary>
        /// Converts a station number to flat index.
        /// </summary>
        /// <param name="station"></param>
        /// <returns></returns>
        private static double ConvertStationToDistance(string station)
        {
            // Only "major+minor" is understood, for example "12+34.5" gives 12 * 100 + 34.5 =
            // 1234.5.
            var l = station.Split('+');

            // A string with no '+' or with several gives 0, so it cannot be told apart from
            // station 0+00.
            if (l.Length != 2)
                return 0d;

            double a;
            double b;

            // Parse results are ignored; a part that fails to parse counts as 0, and parsing
            // uses the invariant culture, as ParseStation does.
            double.TryParse(l[0], System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands,
                System.Globalization.CultureInfo.InvariantCulture, out a);
            double.TryParse(l[1], System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands,
                System.Globalization.CultureInfo.InvariantCulture, out b);

            return (a * 100.0) + b;
        }

        /// <summary>
        /// Calculates the distance between two stations.
        /// </summary>
        /// <param name="fromStation"></param>
        /// <param name="toStation"></param>
        /// <returns></returns>
        public static double DistanceBetweenStations(string fromStation, string toStation)
        {
            // The order of the two stations does not matter; the result is never negative.
            return Math.Abs(ConvertStationToDistance(fromStation) - ConvertStationToDistance(toStation));
        }

        /// <summary>
        /// With userPointOffset set, the start offset is added before the absolute value is taken.
        /// For example, from 1+00 to 2+00 with offset 5 gives |100 - 200 + 5| = 95, but swapping
        /// the stations gives 105.
        /// </summary>
        public static double DistanceBetweenStationsStart(string fromStation, string toStation)
        {
            if (PavementMarkingToolsCore.Properties.Settings.Default.userPointOffset)
                return Math.Abs(ConvertStationToDistance(fromStation) - ConvertStationToDistance(toStation)
                    + PavementMarkingToolsCore.Properties.Settings.Default.userStripeStartOffset);
            else
                return Math.Abs(ConvertStationToDistance(fromStation) - ConvertStationToDistance(toStation));
        }

        /// <summary>
        /// Same as DistanceBetweenStationsStart but adds userStripeEndOffset, with the same
        /// dependence on argument order.
        /// </summary>
        public static double DistanceBetweenStationsEnd(string fromStation, string toStation)
        {
            if (PavementMarkingToolsCore.Properties.Settings.Default.userPointOffset)
                return Math.Abs(ConvertStationToDistance(fromStation) - ConvertStationToDistance(toStation)
                    + PavementMarkingToolsCore.Properties.Settings.Default.userStripeEndOffset);
            else
                return Math.Abs(ConvertStationToDistance(fromStation) - ConvertStationToDistance(toStation));
        }

        /// <summary>
        /// Checks that the alignment exists and has a name.
        /// </summary>
        /// <param name="alignment"></param>
        /// <returns></returns>
        private static bool IsValidAlignment(Alignment alignment)
        {
            if (alignment == null)
                return false;

            if (string.IsNullOrWhiteSpace(alignment.Name))
                return false;

            return true;
        }

        /// <summary>
        /// Selects the combobox entry matching the alignment name.
        /// </summary>
        /// <param name="cb"></param>
        /// <param name="name"></param>
        public static void SetAlignmentComboboxSelection(ComboBox cb, string name)
        {
            // An empty combobox or an empty name leaves the current selection untouched.
            if (cb.Items.Count == 0 || string.IsNullOrEmpty(name))
                return;

            var entries = new List<string>();

            foreach (var item in cb.Items)
                entries.Add(item.ToString());

            // Matching is exact and case-sensitive; when no item matches, FindIndex returns -1,
            // which clears the selection.
            cb.SelectedIndex = entries.FindIndex((string x) => x.Equals(name));
        }

        /// <summary>
        /// Fills the collection with the alignments of the active drawing.
        /// </summary>
        /// <param name="alignments"></param>
        public static void SetAlignmentNames(ObservableCollection<Alignment> alignments)
        {
            alignments.Clear();

            // Names are compared ignoring case, so only the first of two alignments whose names
            // differ only in case is listed.
            var addedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Reads Active.Database, not the Database property of this class.
            AddAlignmentsFromDatabase(Active.Database, alignments, addedNames);
        }

        private static void AddAlignmentsFromDatabase(
            Database database,
            ObservableCollection<Alignment> alignments,
            HashSet<string> addedNames)
        {
            // The transaction is never committed, so the Alignment objects added to the collection
            // come from a transaction that has already ended.
            using (var trans = database.TransactionManager.StartTransaction())
            {
                var alignmentIds = database.GetCivilAlignmentIds();

                foreach (ObjectId id in alignmentIds)
                {
                    var alignment = trans.GetObject(id, OpenMode.ForRead) as Alignment;

                    if (!IsValidAlignment(alignment))
                        continue;

                    if (!addedNames.Add(alignment.Name))
                        continue;

                    alignments.Add(alignment);
                }
            }
        }

        /// <summary>
        /// Returns 0 both for an empty collection and for a name that is not found, so index 0 does
        /// not prove a match.
        /// </summary>
        public static int GetSelectedAlignmentIndex(
            ObservableCollection<Alignment> alignments,
            string name)
        {
            var index = (alignments.Count == 0) ? 0 :
                alignments
                .Select(a => a.Name)
                .ToList()
                .FindIndex((string x) => x.Equals(name));

            return (index == -1) ? 0 : index;
        }

        /// <summary>
        /// Used primarily by the PaintCellGroup so that we can set the internal starting alignment.
        /// </summary>
        /// <param name="name">name of alignment to check.</param>
        /// <param name="result">Alignment</param>
        /// <returns>Returns true if the alignment is found, false otherwise.</returns>
        public static bool SetCurrentAlignmentFromName(string name, ref Alignment result)
        {
            // result is cleared first, so on a false return it is always null.
            result = null;

            // An empty or null name counts as success, with result left null, meaning no starting
            // alignment.
            if (string.IsNullOrEmpty(name))
                return true;

            using (var trans = Database.TransactionManager.StartTransaction())
            { 
                var alignmentIds = Database.GetCivilAlignmentIds();
            
                foreach (ObjectId id in alignmentIds)
                {
                    var alignment = trans.GetObject(id, OpenMode.ForRead) as Alignment;

                    // Exact, case-sensitive comparison; the first match wins.
                    if (alignment.Name == name)
                    {
                        result = alignment;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Gets the list of alignment names in the current drawing.
        /// </summary>
        /// <param name="includeEmptyName">Add an empty row as the first row.</param>
        /// <returns></returns>
        public static List<string> GetAlignmentNames(bool includeEmptyName = false)
        {
            var _names = new List<string>();

            // The empty first entry gives combo boxes a "no selection" row.
            if (includeEmptyName)
                _names.Add(string.Empty);

            using (var trans = Database.TransactionManager.StartTransaction())
            { 
                var alignmentIds = Database.GetCivilAlignmentIds();
            
                foreach (ObjectId id in alignmentIds)
                {
                    var alignment = trans.GetObject(id, OpenMode.ForRead) as Alignment;

                    // Unlike SetAlignmentNames, this duplicate check is case-sensitive and does
                    // not skip blank names.
                    if (!_names.Contains(alignment.Name))
                        _names.Add(alignment.Name);
                }
            }

            return _names;
        }

        /// <summary>
        /// Check existance of alignment by name.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public static bool AlignmentExists(string name)
        {
            // Each call opens a transaction and reads every alignment in the drawing.
            var names = AlignmentUtility.GetAlignmentNames(false);
            return names.Contains(name);
        }

        public static string GetStartStation(Alignment alignment)
        {
            // The string includes any station equations, so it may not parse back to
            // StartingStation through ConvertStationToDistance.
            return alignment.GetStationStringWithEquations(alignment.StartingStation);
        }

        public static string GetEndStation(Alignment alignment)
        {
            return alignment.GetStationStringWithEquations(alignment.EndingStation);
        }

        /// <summary>
        /// Validates the station format is correct.
        /// For example, "0+0.0" is still valid but will get formatted to 0+00.00 by
        /// Autodesk when evaluated.
        /// </summary>
        /// <param name="station"></param>
        /// <returns></returns>
        public static bool ValidStation(string station)
        {
            if (string.IsNullOrEmpty(station))
                return false;

            var l = station.Split('+');

            if (l.Length != 2)
                return false;

            // Only checks that both parts parse as numbers in the current culture; range is
            // checked by the alignment overload.
            if (!double.TryParse(l[0], out double a))
                return false;
            if (!double.TryParse(l[1], out double _))
                return false;

            return true;
        }

        /// <summary>
        /// Returns true and sets out parameter to true if station value is valid.
        /// </summary>
        /// <param name="alignment"></param>
        /// <param name="station"></param>
        /// <returns></returns>
        public static bool ValidStation(Alignment alignment, string station, out bool bIsValidFormat)
        {
            // check for valid x+y string format
            if (!ValidStation(station))
            {
                // The out value is false here both for a bad format and, further down, for a
                // station outside the alignment range.
                bIsValidFormat = false;
                return bIsValidFormat;
            }

            double startingStation = alignment.StartingStation;
            double endingStation = alignment.EndingStation;

            // convert user station string to flat format
            double userStation = ConvertStationToDistance(station);

            // round station values for display comparison
            userStation = Math.Round(userStation, 2);
            // All three values are rounded to 2 decimals, so 100.004 counts as inside an alignment
            // ending at 100.00.
            startingStation = Math.Round(startingStation, 2);
            endingStation = Math.Round(endingStation, 2);

            // determine if it's within start/end stations

            bIsValidFormat = userStation >= startingStation && userStation <= endingStation;
            return bIsValidFormat;
        }

        /// <summary>
        /// Prompts for entity and sets output to an alignment object if everything
        /// is good.  Explains the problem if something isn't and returns false.
        /// </summary>
        /// <param name="alignment"></param>
        /// <returns></returns>
        public static bool PromptUserForAlignment(out Alignment alignment)
        {
            alignment = null;

            try
            {

                var curDoc = Active.Document;
                // The document must be locked while entities are read or highlighted from a
                // modeless dialog.
                using (curDoc.LockDocument())
                {
                    using (var trans = Active.Document.TransactionManager.StartTransaction())
                    {

                        string prompt = "Select an object";
                        var result = PromptForEntityEndingEventHandler.GetEntity(curDoc, trans, prompt);

                        if (result == null)
                        {
                            var verboseDetails = "No entity selected, or selected entity could not be processed.";
                            Active.InfoMessage(verboseDetails);
                            LoggerUtility.Log($"PromptUserForAlignment: {verboseDetails} - User did not select an entity. Clicked in open space?");
                            trans.Dispose();
                            return false;
                        }

                        var curve = result.SelectedObject as Autodesk.AutoCAD.DatabaseServices.Curve;

                        if (curve == null)
                        {
                            var verboseDetails = "Selected entity could not be converted to curve.";
                            Active.InfoMessage(verboseDetails);
                            LoggerUtility.Log($"PromptUserForAlignment: {verboseDetails} - User did not select an curve entity. Click something other than a line, arc, etc.");
                            trans.Dispose();
                            return false;
                        }

                        // The class name is checked as text, so any type whose name contains
                        // ".alignment" gets past this test.
                        if(!curve.GetType().ToString().ToLower().Contains(".alignment"))
                        {
                            var verboseDetails = "Selected entity is not alignment, use the select Alignment controls.";
                            Active.InfoMessage(verboseDetails);
                            LoggerUtility.Log($"PromptUserForAlignment: {verboseDetails} - User did not select a type of .alignment.");
                            trans.Dispose();
                            return false;
                        }

                        alignment = curve as Alignment;

                        // A true return also requires that BaseCurve is not null.
                        if (alignment == null || alignment.BaseCurve == null)
                        {
                            LoggerUtility.Log($"PromptUserForAlignment: Aligment assigned but was still null.");
                            trans.Dispose();
                            return false;
                        }

                        alignment.Highlight();

                        // Commit is reached only on the success path; every early return disposes
                        // the transaction without committing.
                        trans.Commit();
                    }
                }

                return true;


            }
            catch (Exception ex)
            {
                var trying = $"Exception - PromptUserForAlignment: Unable to select alignment... {ex.Message}";
                Active.InfoMessage(trying);
                LoggerUtility.Log(trying);
                LoggerUtility.LogEx(ex);
            }

            return false;
        }

        public static void PromptUserForAlignmentALT(ref Curve curve, ref Alignment selAlignment, ref string entMessage)
        {

            try
            {

                var curDoc = Active.Document;
                using (curDoc.LockDocument())
                {
                    using (var trans = Active.Document.TransactionManager.StartTransaction())
                    {

                        string prompt = "Select an alignment";
                        var result = PromptForEntityEndingEventHandler.GetEntity(curDoc, trans, prompt);

                        if (result == null)
                        {
                            Active.InfoMessage($"No entity selected, or selected entity could not be processed.");
                            // On this and the other early returns, the ref arguments keep whatever
                            // values were already assigned up to that point.
                            return;
                        }

                        entMessage = result.Message;
                        // This is a direct cast, so a selected object that is not a Curve throws
                        // and lands in the catch block, not in the null check below.
                        curve = (Curve)result.SelectedObject;

                        if (curve == null)
                        {
                            Active.InfoMessage($"Selected entity could not be converted to curve.");
                            return;
                        }

                        Active.InfoMessage($"Curve Type = {curve.GetType().ToString()}");

                        if (curve.GetType().ToString().ToLower().Contains(".alignment"))
                            selAlignment = (Alignment)curve;
                        else
                        {
                            Active.InfoMessage($"Selected entity was not an alignment.");
                            return;
                        }


                        Active.InfoMessage($"Selected {entMessage}");

                        curve.Highlight();

                        trans.Commit();
                    }
                }

            }
            catch (Exception ex)
            {
                Active.InfoMessage($"Could not select a reference entity.  - {ex.Message}");
                LoggerUtility.LogEx(ex);
            }
        }

        public static string FormatStationPoint(
            Alignment alignment,
            double alignmentStation)
        {
            return alignment.GetStationStringWithEquations(alignmentStation);
        }

        /// <summary>
        /// Parses a station string in format "123+45" or "123+4.56" or just "123" into a station value.
        /// Returns true if parsing succeeds and sets the station parameter.
        /// </summary>
        /// <param name="stationString">The station string to parse (e.g., "123+45")</param>
        /// <param name="station">The parsed station value as total distance (e.g., 12345)</param>
        /// <returns>True if parsing succeeded, false otherwise</returns>
        public static bool ParseStation(string stationString, out double station)
        {
            // station stays 0 on every false return.
            station = 0.0;

            if (string.IsNullOrWhiteSpace(stationString))
            {
                return false;
            }

            // Trim whitespace
            stationString = stationString.Trim();

            // Remove any commas or spaces that might come from localized builds
            // (where "450,0" might incorrectly represent station 450+00)
            stationString = stationString.Replace(",", "").Replace(" ", "");

            // Check for negative sign (some alignments extend behind 0+00)
            bool isNegative = stationString.StartsWith("-");
            if (isNegative)
            {
                // Only one leading '-' is stripped; a second one is left to make the number parse
                // fail.
                stationString = stationString.Substring(1);
            }

            // Check if we have anything left after sign removal
            if (string.IsNullOrWhiteSpace(stationString))
            {
                return false;
            }

            // Split by '+' to get major and minor parts
            string[] parts = stationString.Split('+');

            // Handle more than one '+' sign
            if (parts.Length > 2)
            {
                LoggerUtility.Log($"Invalid station format: {stationString}");
                return false;
            }

            double major = 0.0;
            double minor = 0.0;

            // Parse major part
            if (parts.Length == 1)
            {
                // Only total station number (e.g., "123")
                if (!double.TryParse(parts[0], System.Globalization.NumberStyles.Number,
                    System.Globalization.CultureInfo.InvariantCulture, out major))
                {
                    LoggerUtility.Log($"Invalid station major value: {parts[0]}");
                    return false;
                }
            }
            else
            {
                // Has '+', could be "123+45" or "+45" (missing major when partial stationing)
                
                // Only parse major if it's not empty
                if (!string.IsNullOrWhiteSpace(parts[0]))
                {
                    if (!double.TryParse(parts[0], System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture, out major))
                    {
                        LoggerUtility.Log($"Invalid station major value: {parts[0]}");
                        return false;
                    }
                }
                
                // Parse minor part
                // If present, the minor part must be a valid double
                if (!string.IsNullOrWhiteSpace(parts[1]) && !double.TryParse(parts[1], System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture, out minor))
                {
                    LoggerUtility.Log($"Invalid station minor value: {parts[1]}");
                    return false;
                }
            }

            // Validate minor part is in valid range [0.00, 99.99]
            if (minor < 0.0 || minor >= 100.0)
            {
                LoggerUtility.Log($"Station minor value must be between 0 and 99.99: {minor}");
                return false;
            }

            // Calculate total distance: (major * 100) + minor
            double totalDistance = (major * 100.0) + minor;

            // Apply sign
            station = isNegative ? -totalDistance : totalDistance;

            return true;
        }
    }
}
