/*
 * Provides shared pipe-network helpers: picking the connected pipe with the highest top or lowest
 * bottom at a structure, converting a pipe centre elevation to its top or bottom, and turning a
 * distance into display text. FormatDistanceValue reads the active document's pipe network
 * distance settings, then calls UnitsString, which scales the distance in place from feet to the
 * display unit and returns the unit suffix. Rounding or truncation and sign styling follow.
 * GetDrawingUnits keeps the last seen drawing unit type in a static field shared across calls.
 */
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using PipeNetworkRule;
using System;
using System.Collections.Generic;
using System.Linq;
using C3DApp=Autodesk.Civil.ApplicationServices.CivilApplication;
using C3DDoc=Autodesk.Civil.ApplicationServices.CivilDocument;
using C3DStructure = Autodesk.Civil.DatabaseServices.Structure;
using C3DPipe = Autodesk.Civil.DatabaseServices.Pipe;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;

namespace JalreTec
{
    public static class CommonUtils
    {
        /// <summary>
        /// Opens each connected pipe read-only and keeps a running winner by comparing top-of-pipe
        /// elevations, where top is centre Z plus half the outer diameter. Returns null for a null
        /// structure or when no connected id opens as a pipe. The returned pipe is still open and
        /// is handed to the caller.
        /// </summary>
        public static C3DPipe GetHighestPipe(C3DStructure structure)
        {
            C3DPipe highestPipe = null;
            if (structure == null)
                return null;
            for (int i = 0; i < structure.ConnectedPipesCount; i++)
            {
                C3DPipe pipe = null;
                // An id that does not open as a pipe gives null through the cast and is skipped.
                pipe = Utilities.CreateReadOnlyEntity(structure.get_ConnectedPipe(i)) as C3DPipe;
                if (pipe != null)
                {
                    if (highestPipe == null)
                    {
                        highestPipe = pipe;
                    }
                    else
                    {
                        // A candidate wins if its top at the start point, or failing that at the
                        // end point, is higher than the higher end top of the current best, so
                        // this is a single maximum over both ends.
                        if (Utilities.FuzzyGreaterThan(GetPipeTop(pipe, pipe.StartPoint.Z), System.Math.Max(GetPipeTop(highestPipe, highestPipe.StartPoint.Z), GetPipeTop(highestPipe, highestPipe.EndPoint.Z))))
                        {
                            highestPipe = pipe;
                        }
                        else if (Utilities.FuzzyGreaterThan(GetPipeTop(pipe, pipe.EndPoint.Z), System.Math.Max(GetPipeTop(highestPipe, highestPipe.StartPoint.Z), GetPipeTop(highestPipe, highestPipe.EndPoint.Z))))
                        {
                            highestPipe = pipe;
                        }
                        else
                        {
                            // A candidate that loses is closed at once, so only the current winner
                            // stays open.
                            pipe.Dispose();
                        }
                    }
                }
            }
            // With a single connected pipe, that pipe is returned without any comparison.
            return highestPipe;
        }

        /// <summary>
        /// Mirror of GetHighestPipe, using pipe bottoms (centre Z minus half the outer diameter)
        /// and a fuzzy less-than. Returns null for a null structure or no pipes, and the returned
        /// pipe is left open for the caller.
        /// </summary>
        public static C3DPipe GetLowestPipe(C3DStructure structure)
        {
            C3DPipe lowestPipe = null;
            if (structure==null)
                return null;
            for (int i = 0; i < structure.ConnectedPipesCount; i++)
            {
                C3DPipe pipe = null;
                pipe = Utilities.CreateReadOnlyEntity(structure.get_ConnectedPipe(i)) as C3DPipe;
                if (pipe != null)
                {
                    if (lowestPipe == null)
                    {
                        lowestPipe = pipe;
                    }
                    else
                    {
                        // Same test as GetHighestPipe: start bottom first, then end bottom, each
                        // against the lower end bottom of the current best.
                        if (Utilities.FuzzyLessThan(GetPipeBottom(pipe, pipe.StartPoint.Z), System.Math.Min(GetPipeBottom(lowestPipe, lowestPipe.StartPoint.Z), GetPipeBottom(lowestPipe, lowestPipe.EndPoint.Z))))
                        {
                            lowestPipe = pipe;
                        }
                        else if (Utilities.FuzzyLessThan(GetPipeBottom(pipe, pipe.EndPoint.Z), System.Math.Min(GetPipeBottom(lowestPipe, lowestPipe.StartPoint.Z), GetPipeBottom(lowestPipe, lowestPipe.EndPoint.Z))))
                        {
                            lowestPipe = pipe;
                        }
                        else
                        {
                            pipe.Dispose();
                        }
                    }
                }
            }
            return lowestPipe;
        }
        /// <summary>
        /// Top of pipe from a centre elevation. For example, centre 100.0 with outer diameter 2.0
        /// gives 101.0.
        /// </summary>
        public static double GetPipeTop(C3DPipe pipe, double center)
        {
            return center + (pipe.OuterDiameterOrWidth / 2.0);
        }

        /// <summary>
        /// Bottom of pipe from a centre elevation. For example, centre 100.0 with outer diameter
        /// 2.0 gives 99.0.
        /// </summary>
        public static double GetPipeBottom(C3DPipe pipe, double center)
        {
            return center - (pipe.OuterDiameterOrWidth / 2.0);
        }

        /// <summary>
        /// Expects the distance in feet, because UnitsString converts from feet. The value is
        /// converted, rounded or truncated to the configured precision, formatted with fixed
        /// decimals plus a unit suffix, and then styled for sign.
        /// </summary>
        public static string FormatDistanceValue(double distance)
        {
            string returnValue = "";

            // Needs an active Civil document. Precision, rounding, sign and unit all come from its
            // pipe network distance settings.
            SettingsPipeNetwork pipeNetworkSettings = C3DApp.ActiveDocument.Settings.GetSettings<SettingsPipeNetwork>();
            int precisionValue = pipeNetworkSettings.Distance.Precision.Value;
            RoundingType roundingValue = pipeNetworkSettings.Distance.Rounding.Value;
            SignType signTypeValue = pipeNetworkSettings.Distance.Sign.Value;

            // Passing by ref replaces the distance with its converted value, so everything below
            // works in the display unit.
            string unitsStr = UnitsString(ref distance, pipeNetworkSettings.Distance.Unit.Value);

            // Test for rounding
            if (roundingValue == RoundingType.RoundFromZero)
            {
                // Rounding is applied to the converted value, so the precision counts digits
                // of the display unit.
                distance = System.Math.Round(distance, precisionValue);
            }
            else if (roundingValue == RoundingType.TruncateTowardZero)
            {
                // Truncation drops the decimals beyond the precision setting.
                distance = (double)(System.Math.Truncate((decimal)distance * (decimal)System.Math.Pow(10, precisionValue)) / (decimal)System.Math.Pow(10, precisionValue));
            }

            // "F" pads or cuts to the precision. With truncation and precision 2, 1.239 becomes
            // 1.23 and prints as "1.23" plus the suffix, while precision 3 prints 1.5 as "1.500".
            returnValue = distance.ToString("F" + precisionValue.ToString()) + unitsStr;

            // Test for sign
            if (signTypeValue == SignType.UseParenthesesForNegatives)
            {
                if (Utilities.FuzzyLessThan(distance, 0))
                {
                    // Remove(0, 1) drops the leading minus sign. With precision 2 and unit m,
                    // -1.234 becomes "-1.23m" and then "(1.23m)".
                    returnValue = "(" + returnValue.Remove(0, 1) + ")";
                }
            }
            else if (signTypeValue == SignType.UsePlusMinus)
            {
                if (Utilities.FuzzyGreaterThan(distance, 0))
                {
                    // Only values fuzzily above zero get a "+". Zero and negatives keep their
                    // default text.
                    returnValue = "+" + returnValue;
                }
            }


            return returnValue;
        }

        /// <summary>
        /// Maps a linear unit to a feet-to-unit conversion factor and a display suffix. It
        /// multiplies the ref distance by that factor and returns the suffix.
        /// </summary>
        public static string UnitsString(ref double distance, LinearUnitType value)
        {
            string units = string.Empty;
            // A unit not handled by the switch leaves the factor at 1 and the suffix empty, so the
            // distance passes through unchanged.
            double conversionFactor = 1.0;

            switch (value)
            {
                case LinearUnitType.Centimeter:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Centimeters);
                    units = "cm";
                    break;
                case LinearUnitType.Decimeter:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Decimeters);
                    units = "dm";
                    break;
                case LinearUnitType.Foot:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Feet);
                    units = "'";
                    break;
                case LinearUnitType.Inch:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Inches);
                    units = "\"";
                    break;
                case LinearUnitType.Kilometer:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Kilometers);
                    units = "km";
                    break;
                case LinearUnitType.Meter:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Meters);
                    units = "m";
                    break;
                case LinearUnitType.Mile:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Miles);
                    units = "miles";
                    break;
                case LinearUnitType.Millimeter:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Millimeters);
                    units = "mm";
                    break;
                case LinearUnitType.Yard:
                    conversionFactor = UnitsConverter.GetConversionFactor(UnitsValue.Feet, UnitsValue.Yards);
                    units = "yd";
                    break;
            }

            // Writing back through ref is how FormatDistanceValue receives the converted number.
            distance = distance * conversionFactor;

            return units;
        }

        // Get Units from Drawing and compare too/convert from feet
        // http://docs.autodesk.com/CIV3D/2013/ENU/API_Reference_Guide/#!Autodesk.Civil~Autodesk.Civil.Settings.DrawingUnitTypeEnum.html
        // http://adndevblog.typepad.com/autocad/2014/08/find-the-insertion-units-of-the-active-drawing.html
        // http://adndevblog.typepad.com/autocad/2013/01/convert-the-unit-of-the-active-drawing-with-database-method-transformby.html
        private static readonly Dictionary<string, UnitsValue> UnitMapping =
            new Dictionary<string, UnitsValue>(StringComparer.CurrentCultureIgnoreCase)
                {
                    {"feet", UnitsValue.Feet}, 
                    {"foot", UnitsValue.Feet}, 
                    {"inch", UnitsValue.Inches}, 
                    {"in", UnitsValue.Inches}, 
                    {"inches", UnitsValue.Inches}, 
                    {"meter", UnitsValue.Meters}, 
                    {"mile", UnitsValue.Miles}, 
                    {"yard", UnitsValue.Yards}
                };

        /// <summary>
        /// Last drawing unit type read by GetDrawingUnits. It starts at Feet, so a drawing already
        /// in that unit type triggers no update.
        /// </summary>
        private static DrawingUnitType _drawingUnits = DrawingUnitType.Feet;

        /// <summary>
        /// Reads the active document's drawing units. It returns at once when there is no active
        /// document.
        /// </summary>
        public static void GetDrawingUnits()
        {
            C3DDoc doc = C3DApp.ActiveDocument;
            if (doc == null)
                return;
            if (doc.Settings != null || doc.Settings.DrawingSettings != null || doc.Settings.DrawingSettings.UnitZoneSettings != null)
            {
                // The cached value and the lookup are only refreshed when the drawing's unit type
                // differs from the stored one.
                if (_drawingUnits != doc.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits)
                {
                    _drawingUnits = doc.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits;

                    UnitsValue uvValue;
                    // Looks up the enum name in UnitMapping, whose keys compare case-insensitively
                    // under the current culture, so an enum name such as Feet matches the key
                    // "feet".
                    UnitMapping.TryGetValue(_drawingUnits.ToString(), out uvValue);
                }
            }
        }
    }
}
