/*
 * Lets the user pick a Civil 3D alignment and draws a green bike lane along it between two
 * stations typed into the owning form. StartPlacement runs in order: it prompts for the alignment,
 * checks width, lane type, stations and offset, and stores the normalized station text in user
 * settings. It then opens the current space for write and hands the alignment to one of two
 * drawing routines. The solid routine outlines one continuous closed band from points sampled
 * along the alignment. The skip routine repeats short straight cycles of a green band and white
 * stripes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace PavementMarkingToolsCore
{
    internal class GreenBikeLaneSelectAlignmentForStations
    {
        /// <summary>
        /// Form that supplies the width, offset and station text boxes, and receives the picked
        /// alignment's name.
        /// </summary>
        private readonly GreenBikeLane owner;

        public Alignment GreenBikeLaneAlignment { get; set; }

        public GreenBikeLaneSelectAlignmentForStations(GreenBikeLane owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Returns early, with a message, at the first failed check, so nothing is drawn unless
        /// every input is valid.
        /// </summary>
        public void StartPlacement()
        {
            Document doc = Active.Document;
            Editor ed = doc.Editor;

            PromptEntityOptions peo = new PromptEntityOptions("\nSelect alignment for Green Bike Lane Stations: ");
            peo.SetRejectMessage("\nObject must be an alignment.");
            peo.AddAllowedClass(typeof(Alignment), true);

            PromptEntityResult per = ed.GetEntity(peo);
            // A cancelled or failed pick returns before any form field or property changes.
            if (per.Status != PromptStatus.OK) return;

            Alignment alignment;
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                alignment = tr.GetObject(per.ObjectId, OpenMode.ForRead) as Alignment;
                if (alignment == null)
                {
                    ed.WriteMessage("\nSelected object is not an alignment.");
                    return;
                }

                // The form's alignment name and combo text are updated as soon as an alignment is
                // picked, even if a later check stops the placement.
                GreenBikeLaneAlignment = alignment;
                GreenBikeLaneHelpers.HighLightAlignment(alignment);
                owner.BikeLaneAlignmentName = GreenBikeLaneAlignment.Name;
                owner.AlignmentCombo.Text = GreenBikeLaneAlignment.Name;
                tr.Commit();
            }

            double widthFeet = owner.GetSelectedWidthFeet();
            if (widthFeet <= 0) { Active.InfoMessage("Select a valid bike lane width."); return; }
            string laneType = GreenBikeLaneHelpers.GetSelectedType();
            if (string.IsNullOrWhiteSpace(laneType)) { Active.InfoMessage("Select a valid bike lane type."); return; }

            string startStationInput = owner.StartStationTextBox.Text;
            string endStationInput = owner.EndStationTextBox.Text;
            if (string.IsNullOrWhiteSpace(startStationInput)) { Active.InfoMessage("Start station is required."); return; }
            if (string.IsNullOrWhiteSpace(endStationInput)) { Active.InfoMessage("End station is required."); return; }

            // Normalizing also validates the station text; only the normalized strings are saved
            // to settings further down.
            if (!TryNormalize(startStationInput, out string startNorm))
            {
                MessageBox.Show("Start station is invalid format.");
                return;
            }

            if (!TryNormalize(endStationInput, out string endNorm))
            {
                MessageBox.Show("End station is invalid format.");
                return;
            }

            // The raw input is parsed here, not the normalized text, because normalizing rounds
            // the part after "+" to two decimals.
            if (!TryParseStationValue(startStationInput, out double startStation) || !IsValidStationById(alignment.ObjectId, startStation))
            {
                Active.InfoMessage("Start station is not valid for the selected alignment.");
                return;
            }

            if (!TryParseStationValue(endStationInput, out double endStation) || !IsValidStationById(alignment.ObjectId, endStation))
            {
                Active.InfoMessage("End station is not valid for the selected alignment.");
                return;
            }

            // Equal start and end stations pass this check, but both drawing routines return
            // without drawing when end is not greater than start.
            if (startStation > endStation)
            {
                Active.InfoMessage("Start station must be less than or equal to end station.");
                return;
            }

            double offsetFeet = 0.0;
            string offsetInput = owner.OffsetTextBox.Text;
            // An empty offset box means zero offset; only non-empty text must parse.
            if (!string.IsNullOrWhiteSpace(offsetInput) && !TryParseDouble(offsetInput, out offsetFeet))
            {
                Active.InfoMessage("Offset must be a numeric value (feet).");
                return;
            }

            Properties.Settings.Default.userBikeLaneStartStation = startNorm;
            Properties.Settings.Default.userBikeLaneEndStation = endNorm;

            // The document lock is taken because the write transaction changes the drawing outside
            // a command, from the form.
            using (doc.LockDocument())
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                var btr = (BlockTableRecord)tr.GetObject(Active.Database.CurrentSpaceId, OpenMode.ForWrite);
                var alignment2 = tr.GetObject(alignment.ObjectId, OpenMode.ForRead) as Alignment;
                if (alignment2 == null) return;

                // Only the exact "Skip(2-4)" type, in any letter case, gets the skip pattern;
                // every other type is drawn as a solid band.
                if (string.Equals(laneType, "Skip(2-4)", StringComparison.OrdinalIgnoreCase))
                {
                    DrawSkipFromLine(alignment2, startStation, endStation, widthFeet, offsetFeet, btr, tr);
                }
                else
                {
                    DrawSolidBikeLane(alignment2, startStation, endStation, widthFeet, offsetFeet, btr, tr);
                }

                tr.Commit();
            }
        }

        /// <summary>
        /// Builds a closed outline by walking the left edge forward and the right edge back, then
        /// fills it with a hatch and groups the two.
        /// </summary>
        private void DrawSolidBikeLane(Alignment alignment, double startStation, double endStation, double widthFeet, double offsetFeet, BlockTableRecord btr, Transaction tr)
        {
            if (alignment == null || widthFeet <= 0 || endStation <= startStation) return;

            double half = widthFeet / 2.0;
            // The whole band is moved sideways by the user offset plus the justification shift.
            // With width 6, offset 1 and shift 0, the left edge lies 4 ft and the right edge -2 ft
            // along the perpendicular.
            double centerShift = offsetFeet + GreenBikeLaneHelpers.GetJustificationShift(widthFeet);
            var left = new List<Point2d>();
            var right = new List<Point2d>();

            foreach (double stationValue in GetSampleStations(startStation, endStation))
            {
                Point3d center = GetAlignmentPoint(alignment, stationValue);
                Vector3d perp = GetPerpendicularAtStation(alignment, stationValue);
                // The perpendicular points left of the direction of travel, so a positive distance
                // puts the point left of the alignment.
                Point3d l = center + perp * (half + centerShift);
                Point3d r = center + perp * (-half + centerShift);
                left.Add(new Point2d(l.X, l.Y));
                right.Add(new Point2d(r.X, r.Y));
            }

            // Fewer than two samples cannot form an outline.
            if (left.Count < 2 || right.Count < 2) return;

            using (var band = new Polyline())
            {
                int idx = 0;
                for (int i = 0; i < left.Count; i++) band.AddVertexAt(idx++, left[i], 0, 0, 0);
                // Adding the right edge in reverse order makes the vertex list run around the band
                // instead of crossing it.
                for (int i = right.Count - 1; i >= 0; i--) band.AddVertexAt(idx++, right[i], 0, 0, 0);
                band.Closed = true;

                GreenBikeLaneHelpers.ApplyBikeLaneSymbology(band, owner);
                btr.AppendEntity(band);
                tr.AddNewlyCreatedDBObject(band, true);
                GreenBikeLaneHelpers.SendToBack(band, btr, tr);
                GreenBikeLaneHelpers.AddSolidHatch(band, 3, btr, tr, owner);

                // The last entity in the space after AddSolidHatch is put in the group beside the
                // band.
                var solidIds = new List<ObjectId> { band.ObjectId };
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) solidIds.Add(btr.Cast<ObjectId>().Last());
                GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSolid", solidIds, tr);
            }
        }

        /// <summary>
        /// Draws 2 ft long cycles every 6 ft. Each cycle is straight between its two end points and
        /// holds, from the side picked by the justification sign, an optional white stripe, the
        /// green band, a white stripe, an 8 in gap and a last white stripe.
        /// </summary>
        private void DrawSkipFromLine(Alignment alignment, double startStation, double endStation, double widthFeet, double offsetFeet, BlockTableRecord btr, Transaction tr)
        {
            if (alignment == null || widthFeet <= 0 || endStation <= startStation) return;

            bool pavement = Properties.Settings.Default.userEdgeOfPavementCheckBox;
            var objIds = new List<ObjectId>();

            // The green width is what is left after the fixed stripes and gaps. For width 6
            // without edge of pavement: 0.5 + 3.8333 + 0.5 + 0.6667 + 0.5 = 6, so the last stripe
            // ends at the full width. With edge of pavement a 2 in gap replaces the first stripe:
            // 0.1667 + 4.1667 + 1.6667 = 6.
            double greenWidth = pavement ? Math.Max(0.0, widthFeet - (5.5 / 3.0)) : Math.Max(0.0, widthFeet - (13.0 / 6.0));
            if (greenWidth <= 0.000001) return;

            double justificationShift = GreenBikeLaneHelpers.GetJustificationShift(widthFeet);
            double offset = offsetFeet;
            // The justification shift only chooses the side here; its size is not added to the
            // offset, unlike in DrawSolidBikeLane.
            double sidewalkSign = ResolveSideSign(justificationShift);

            // The epsilon stops a zero-length cycle when rounding leaves cycleStart just under
            // endStation. From 100 to 113, cycles start at 100, 106 and 112, and the last one is
            // cut to 112–113.
            for (double cycleStart = startStation; cycleStart < endStation - 0.000001; cycleStart += 6.0)
            {
                double cycleEnd = Math.Min(cycleStart + 2.0, endStation);
                if (cycleEnd <= cycleStart + 0.000001) continue;

                Point3d p1 = GetAlignmentPoint(alignment, cycleStart);
                Point3d p2 = GetAlignmentPoint(alignment, cycleEnd);
                Vector3d axis = p2 - p1;
                if (axis.Length <= 0.000001) continue;

                Vector3d unit = axis.GetNormal();
                // The left normal of the chord, flipped by the side sign, so band offsets grow
                // away from the alignment toward the chosen side.
                Vector3d sidePerp = new Vector3d(-unit.Y, unit.X, 0) * sidewalkSign;

                double accOffset = 0.0;
                double hatchOffset1Start = 0.0;
                double hatchOffset1End = 0.0;
                if (!pavement)
                {
                    hatchOffset1Start = accOffset;
                    hatchOffset1End = accOffset + 0.5;
                    accOffset = hatchOffset1End;
                }
                // Edge of pavement replaces the first 6 in stripe with a 2 in gap.
                if (pavement) accOffset += (2.0 / 12.0);

                double greenStart = accOffset;
                double greenEnd = accOffset + greenWidth;
                accOffset = greenEnd;
                double hatchOffset2Start = accOffset;
                double hatchOffset2End = accOffset + 0.5;
                accOffset = hatchOffset2End;
                // An 8 in gap separates the second and third white stripes.
                accOffset += 8.0 / 12.0;

                double hatchOffset3Start = accOffset;
                double hatchOffset3End = accOffset + 0.5;

                var greenBand = GreenBikeLaneHelpers.CreateBand(p1, p2, sidePerp, greenStart, greenEnd, offset);
                GreenBikeLaneHelpers.ApplyBikeLaneSymbology(greenBand, owner);
                btr.AppendEntity(greenBand);
                tr.AddNewlyCreatedDBObject(greenBand, true);
                GreenBikeLaneHelpers.AddSolidHatch(greenBand, 3, btr, tr, owner);
                objIds.Add(greenBand.ObjectId);
                // The last entity in the space after the hatch call is collected with the band.
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) objIds.Add(btr.Cast<ObjectId>().Last());

                if (!pavement)
                {
                    var hatchOne = GreenBikeLaneHelpers.CreateBand(p1, p2, sidePerp, hatchOffset1Start, hatchOffset1End, offset);
                    GreenBikeLaneHelpers.PlaceWhiteRect(hatchOne, btr, tr, owner);
                    objIds.Add(hatchOne.ObjectId);
                    if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) objIds.Add(btr.Cast<ObjectId>().Last());
                }

                var hatchTwo = GreenBikeLaneHelpers.CreateBand(p1, p2, sidePerp, hatchOffset2Start, hatchOffset2End, offset);
                GreenBikeLaneHelpers.PlaceWhiteRect(hatchTwo, btr, tr, owner);
                objIds.Add(hatchTwo.ObjectId);
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) objIds.Add(btr.Cast<ObjectId>().Last());

                var hatchThree = GreenBikeLaneHelpers.CreateBand(p1, p2, sidePerp, hatchOffset3Start, hatchOffset3End, offset);
                GreenBikeLaneHelpers.PlaceWhiteRect(hatchThree, btr, tr, owner);
                objIds.Add(hatchThree.ObjectId);
                if (btr.Cast<ObjectId>().LastOrDefault() != ObjectId.Null) objIds.Add(btr.Cast<ObjectId>().Last());

                // objIds is declared outside the loop, so each cycle's group call receives the ids
                // from every cycle drawn so far.
                if (objIds.Count > 0)
                {
                    if (Properties.Settings.Default.userBikeLaneGroupCheckBox)
                    {
                        GreenBikeLaneHelpers.CreateGroup("GreenBikeLaneSkip", objIds, tr);
                    }
                }
            }
        }

        /// <summary>
        /// Yields the start, every 5 ft after it while below the end, then the end. For 100 to 112:
        /// 100, 105, 110, 112. When the end is not past the start, only the start is yielded.
        /// </summary>
        private static IEnumerable<double> GetSampleStations(double startStation, double endStation)
        {
            yield return startStation;
            for (double station = startStation + 5.0; station < endStation; station += 5.0) yield return station;
            if (endStation > startStation) yield return endStation;
        }

        /// <summary>
        /// Point on the alignment centerline at a station, flattened to z = 0.
        /// </summary>
        private static Point3d GetAlignmentPoint(Alignment alignment, double station)
        {
            double x = 0.0, y = 0.0;
            alignment.PointLocation(station, 0.0, ref x, ref y);
            return new Point3d(x, y, 0.0);
        }

        /// <summary>
        /// Estimates the direction of travel from a 1 ft chord centered on the station and turns it
        /// 90 degrees counterclockwise. Near either end the chord is clamped to the alignment's
        /// range, so it becomes one-sided. A degenerate chord falls back to the Y axis.
        /// </summary>
        private static Vector3d GetPerpendicularAtStation(Alignment alignment, double station)
        {
            double prevStation = Math.Max(alignment.StartingStation, station - 0.5);
            double nextStation = Math.Min(alignment.EndingStation, station + 0.5);
            if (Math.Abs(nextStation - prevStation) < 0.000001) return Vector3d.YAxis;

            Point3d p1 = GetAlignmentPoint(alignment, prevStation);
            Point3d p2 = GetAlignmentPoint(alignment, nextStation);
            Vector3d tangent = p2 - p1;
            if (tangent.Length <= 0.000001) return Vector3d.YAxis;
            tangent = tangent.GetNormal();
            return new Vector3d(-tangent.Y, tangent.X, 0);
        }

        /// <summary>
        /// A negative shift maps to +1 and any other value, zero included, to -1.
        /// </summary>
        private static double ResolveSideSign(double justificationShift)
        {
            return justificationShift < 0.0 ? 1.0 : -1.0;
        }

        /// <summary>
        /// Invariant culture is tried first, so "2.5" parses even where the current culture uses a
        /// comma for decimals.
        /// </summary>
        private static bool TryParseDouble(string text, out double value)
        {
            return double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out value)
                || double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out value);
        }



        /// <summary>
        /// Normalizes to "whole+NN[.ff]" text. A plain number is split into hundreds: "1234.5" becomes
        /// "12+34.5". The part after "+" is padded to two digits and rounded to 2 decimals: "3+5"
        /// becomes "3+05". More than one "+" is rejected.
        /// </summary>
        internal static bool TryNormalize(string input, out string normalized)
        {
            normalized = string.Empty;
            if (string.IsNullOrWhiteSpace(input))
            {
                return false;
            }

            string value = input.Trim();
            if (!value.Contains("+"))
            {
                if (!double.TryParse(value,
                    System.Globalization.NumberStyles.Float,
                    System.Globalization.CultureInfo.InvariantCulture,
                    out double shortStation) &&
                    !double.TryParse(value,
                    System.Globalization.NumberStyles.Float,
                    System.Globalization.CultureInfo.CurrentCulture,
                    out shortStation))
                {
                    return false;
                }

                // Splits a plain number into hundreds and recurses with one "+": 1234.5 gives
                // whole 12 and remainder 34.5.
                int shortWhole = (int)Math.Truncate(shortStation / 100.0);
                return TryNormalize($"{shortWhole}+{(shortStation - shortWhole * 100.0).ToString(System.Globalization.CultureInfo.InvariantCulture)}", out normalized);
            }

            // Two "+" signs give three parts and are rejected.
            string[] parts = value.Split('+');
            if (parts.Length != 2)
            {
                return false;
            }

            // A fractional whole part falls back to double parsing and is truncated: "12.7+30"
            // keeps 12.
            if (!int.TryParse(parts[0].Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out int whole))
            {
                if (!double.TryParse(parts[0].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double wholeDouble) &&
                    !double.TryParse(parts[0].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out wholeDouble))
                {
                    return false;
                }

                whole = (int)Math.Truncate(wholeDouble);
            }

            string decimalPart = parts[1].Trim();
            if (!double.TryParse(decimalPart, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double decimalValue) &&
                !double.TryParse(decimalPart, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out decimalValue))
            {
                return false;
            }

            // Rounds the part after "+" to at most two decimals: 7.456 becomes "7.46", and 5
            // becomes "5". Values of 100 or more are not carried into the whole part, so "1+150"
            // stays "1+150".
            string decimalText = decimalValue.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);
            var decParts = decimalText.Split('.');
            // Pads the digits before the decimal point to two, so "7.46" becomes "07.46" and the
            // result is "12+07.46".
            string whole2 = decParts[0].PadLeft(2, '0');
            string fraction = decParts.Length > 1 ? "." + decParts[1] : string.Empty;
            normalized = $"{whole}+{whole2}{fraction}";
            return true;
        }

        /// <summary>
        /// Converts station text to a numeric station. A plain number is taken as it stands, and
        /// "whole+rest" gives whole × 100 + rest.
        /// </summary>
        private static bool TryParseStationValue(string input, out double station)
        {
            station = 0.0;
            if (string.IsNullOrWhiteSpace(input)) return false;

            string value = input.Trim();
            if (!value.Contains("+"))
            {
                return double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out station)
                    || double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out station);
            }

            string[] parts = value.Split('+');
            if (parts.Length != 2) return false;

            if (!double.TryParse(parts[0].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double whole) &&
                !double.TryParse(parts[0].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out whole))
            {
                return false;
            }

            if (!double.TryParse(parts[1].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double fraction) &&
                !double.TryParse(parts[1].Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out fraction))
            {
                return false;
            }

            // "12+34.5" gives 12 × 100 + 34.5 = 1234.5.
            station = (whole * 100.0) + fraction;
            return true;
        }

        /// <summary>
        /// Opens the alignment in its own short read-only transaction, which ends without commit
        /// when disposed.
        /// </summary>
        private static bool IsValidStationById(ObjectId alignmentId, double station)
        {
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                return IsValidStation(tr.GetObject(alignmentId, OpenMode.ForRead) as Alignment, station);
            }
        }

        private static bool IsValidStation(Alignment alignment, double station)
        {
            if (alignment == null) return false;
            // Stations outside the alignment's starting and ending stations are rejected before
            // any geometry call. Any exception from PointLocation also counts as invalid.
            if (station < alignment.StartingStation || station > alignment.EndingStation) return false;
            try
            {
                double x = 0;
                double y = 0;
                alignment.PointLocation(station, 0, ref x, ref y);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
