using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using PlaceBlockGroupCore;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Exception = System.Exception;
using Color = Autodesk.AutoCAD.Colors.Color;

namespace Common
{
    public static class AlignmentUtility
    {
        private static bool _useCache = false;

        public static List<string> AlignmentNames { get; private set; } = new List<string>();

        public static void UseCache(bool value)
        {
            _useCache = value;
            if (_useCache)
                LoadAlignmentNames();
            else
                AlignmentNames.Clear();
        }

        public static void LoadAlignmentNames()
        {
            AlignmentNames.Clear();
            // Populate the cache with all alignment names, including the empty entry
            AlignmentNames = GetAlignmentNames(true);
        }

        public static void AddAlignmentName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                return;
            if (AlignmentNames.Contains(name))
                return;
            AlignmentNames.Add(name);
            // Keep the names sorted to maintain a consistent order  
            AlignmentNames.Sort();
        }

        /// <summary>
        ///     Formats a double station value using Civil 3D's GetStationStringWithEquations().
        /// </summary>
        public static string FormatStationPoint(Alignment alignment, double alignmentStation)
        {
            return alignment.GetStationStringWithEquations(alignmentStation);
        }

        public static bool ParseStation(string stationString, out double station)
        {
            station = 0.0; // Default value

            if (string.IsNullOrWhiteSpace(stationString))
            {
                return false; // Invalid input
            }

            stationString = stationString.Trim();
            stationString = stationString.Replace(",", "").Replace(" ", "");

            // Check for leading "-"
            var isNegative = stationString.StartsWith("-");
            if (isNegative)
            {
                stationString =
                    stationString.Substring(1); // Temporarily remove the "-" for processing
            }

            if (string.IsNullOrWhiteSpace(stationString))
            {
                return false; // Invalid input (just "-")
            }

            var parts = stationString.Split('+');

            if (parts.Length > 2)
            {
                LoggerUtility.Log("Invalid station format: " + stationString);
                return false; // Too many "+" symbols
            }

            var major = 0.0;
            var minor = 0.0;

            if (parts.Length == 1)
            {
                // No "+" symbol, assume major station only
                if (!double.TryParse(parts[0], NumberStyles.Number,
                        CultureInfo.InvariantCulture, out major))
                {
                    LoggerUtility.Log("Invalid station major value: " + parts[0]);
                    return false; // Could not parse the major station value
                }
            }
            else
            {
                // "+" symbol present
                if (!string.IsNullOrWhiteSpace(parts[0]) &&
                    !double.TryParse(parts[0], NumberStyles.Number,
                        CultureInfo.InvariantCulture, out major))
                {
                    LoggerUtility.Log("Invalid station major value: " + parts[0]);
                    return false; // Could not parse the major station value
                }

                if (!string.IsNullOrWhiteSpace(parts[1]) &&
                    !double.TryParse(parts[1], NumberStyles.Number,
                        CultureInfo.InvariantCulture, out minor))
                {
                    LoggerUtility.Log("Invalid station minor value: " + parts[1]);
                    return false; // Could not parse the minor station value
                }
            }

            // Validate minor value range (0.00 to 99.99)
            if (minor < 0 || minor >= 100)
            {
                LoggerUtility.Log($"Station minor value must be between 0 and 99.99: {minor}");
                return false; // Minor value out of range
            }


            // Combine major and minor stations
            var combinedStation = (major * 100) + minor;

            // Apply the negative sign to the combined station
            station = isNegative ? -combinedStation : combinedStation;

            return true; // Parsing and validation successful
        }


        private static bool IsValidAlignment(Alignment alignment)
        {
            if (alignment == null)
                return false;

            if (string.IsNullOrWhiteSpace(
                    alignment.Name)) // Added check for\null or empty
                return false;

            return true;
        }


        public static int GetSelectedAlignmentIndex(ObservableCollection<Alignment> alignments,
            string name)
        {
            if (alignments.Count == 0)
            {
                // use none
                return 0;
            }

            var names = new List<string>();
            foreach (var alignment in alignments)
                names.Add(alignment.Name);

            // Attempt to find the index of the alignment with the specified name
            var index = names.FindIndex(x => x.Equals(name));

            if (index == -1)
            {
                // No match found, default to none
                return 0;
            }

            return index;
        }

        public static void SetAlignmentNames(ObservableCollection<Alignment> alignments)
        {
            alignments.Clear();

            // Use case-insensitive comparison to detect duplicates
            var addedNames =
                new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Add alignments from current database
            AddAlignmentsFromDatabase(Active.Database, alignments, addedNames);
        }

        private static void AddAlignmentsFromDatabase(Database database,
            ObservableCollection<Alignment> alignments, HashSet<string> addedNames)
        {
            using (var tr = database.TransactionManager.StartTransaction())
            {
                var ids = database.GetCivilAlignmentIds();

                foreach (ObjectId id in ids)
                {
                    if (tr.GetObject(id, OpenMode.ForRead) is not Alignment alignment)
                        continue;

                    if (!IsValidAlignment(alignment))
                        continue;

                    // If name already exists (ignore case), skip adding
                    if (!addedNames.Add(alignment.Name))
                        continue;

                    alignments.Add(alignment);
                }
            }
        }

        public static List<string> GetAlignmentNames(bool includeEmptyName = false)
        {
            // Starting with the empty entry ensures it's always at the top of the list
            var alignmentNames = new List<string>();
            if (includeEmptyName)
                alignmentNames.Add(string.Empty);

            using (var tr = Active.Database.TransactionManager.StartTransaction())
            {
                var alignmentIds = Active.Database.GetCivilAlignmentIds();

                foreach (ObjectId alignmentId in alignmentIds)
                {
                    if (tr.GetObject(alignmentId, OpenMode.ForRead) is not Alignment
                        alignment)
                        continue;

                    // Skip if the name is already in the list
                    if (alignmentNames.Contains(alignment.Name))
                        continue;

                    alignmentNames.Add(alignment.Name);
                }
            }

            return alignmentNames;
        }

        public static bool ValidStation(string station)
        {
            if (string.IsNullOrWhiteSpace(station))
                return false;

            var stationParts = station.Split('+');
            if (stationParts.Length != 2)
                return false;

            if (!double.TryParse(stationParts[0], out var majorStation))
                return false;

            if (!double.TryParse(stationParts[1], out var minorStation))
                return false;
            return true;
        }

        private static double ConvertStationToDistance(string station)
        {
            var stationParts = station.Split('+');
            if (stationParts.Length != 2)
                return 0.0;

            double.TryParse(stationParts[0], out var majorStation);
            double.TryParse(stationParts[1], out var minorStation);
            return (majorStation * 100) + minorStation;
        }

        public static bool ValidStation(Alignment alignment, string station,
            out bool bIsValidFormat)
        {
            if (!ValidStation(station))
            {
                bIsValidFormat = false;
                return bIsValidFormat;
            }

            var startStation = alignment.StartingStation;
            var endStation = alignment.EndingStation;
            var distance = ConvertStationToDistance(station);

            // Round all values to 2 decimals
            distance = Math.Round(distance, 2);
            startStation = Math.Round(startStation, 2);
            endStation = Math.Round(endStation, 2);

            bIsValidFormat = distance >= startStation && distance <= endStation;

            return bIsValidFormat;
        }

        /// <summary>
        ///     Prompts the user to select an alignment by clicking in the model.
        ///     Will filter entities to only approve types containing ".alignment" in the type
        ///     name.
        /// </summary>
        public static bool PromptUserForAlignment(out Alignment alignment)
        {
            alignment = null; // Initialize the out parameter  

            try
            {
                var document = Active.Document;
                using (document.LockDocument())
                {
                    using (var tr = Active.Document.TransactionManager.StartTransaction())
                    {
                        var message = "Select an object";
                        var selectedEntity =
                            PromptForEntityEndingEventHandler.GetEntity(document, tr,
                                message);

                        if (selectedEntity == null)
                        {
                            var messageBad =
                                "No entity selected, or selected entity could not be processed.";
                            Active.InfoMessage(messageBad);
                            LoggerUtility.Log(
                                "PromptUserForAlignment: " + messageBad +
                                " - User did not select an entity. Clicked in open space?");
                            tr.Dispose();
                            return false;
                        }

                        if (selectedEntity.SelectedObject is not Autodesk.AutoCAD
                                .DatabaseServices.Curve curve)
                        {
                            const string messageBad =
                                "Selected entity could not be converted to curve.";
                            Active.InfoMessage(messageBad);
                            LoggerUtility.Log(
                                "PromptUserForAlignment: " + messageBad +
                                " - User did not select an curve entity. Click something other than a line, arc, etc.");
                            tr.Dispose();
                            return false;
                        }

                        if (!curve.GetType().ToString().ToLower().Contains(".alignment"))
                        {
                            const string messageBad =
                                "Selected entity is not alignment, use the select Alignment controls.";
                            Active.InfoMessage(messageBad);
                            LoggerUtility.Log(
                                "PromptUserForAlignment: " + messageBad +
                                " - User did not select a type of .alignment.");
                            tr.Dispose();
                            return false;
                        }

                        alignment = curve as Alignment;
                        if (alignment == null ||
                            alignment.BaseCurve ==
                            null)
                        {
                            LoggerUtility.Log(
                                "PromptUserForAlignment: Aligment assigned but was still null.");
                            tr.Dispose();
                            return false;
                        }

                        alignment.Highlight();
                        tr.Commit();
#if DEBUG
                        Active.InfoMessage("PromptUserForAlignment: " +
                                            alignment.Name +
                                            " was found in database and selected by user.");
#endif
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                var message =
                    "Exception - PromptUserForAlignment: Unable to select alignment... " +
                    ex.Message;
                Active.InfoMessage(message);
                LoggerUtility.Log(message);
                LoggerUtility.LogEx(ex);
            }

            return false; // Alignment retrieval failed
        }

        /// <summary>
        /// Highlights or unhighlights an alignment entity in the active document.
        /// </summary>
        /// <param name="alignment">The alignment to highlight/unhighlight.</param>
        /// <param name="highlight">True to highlight, false to unhighlight.</param>
        public static void SetAlignmentHighlight(Alignment alignment, bool highlight)
        {
            if (alignment == null)
            {
                return;
            }

            try
            {
                if (highlight)
                {
                    alignment.Highlight();
                }
                else
                {
                    alignment.Unhighlight();
                }

                // Update the display to show the highlight/unhighlight change
                Active.Editor.UpdateScreen();
            }
            catch (Exception ex)
            {
                PlaceBlockGroupCore.LoggerUtility.Log(
                    $"SetAlignmentHighlight: Failed to {(highlight ? "highlight" : "unhighlight")} alignment '{alignment?.Name}'.");
                PlaceBlockGroupCore.LoggerUtility.LogEx(ex);
            }
        }
    }
}
