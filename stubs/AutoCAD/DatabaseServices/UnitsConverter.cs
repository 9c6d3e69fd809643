// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.UnitsConverter (see stubs/AutoCAD): the factor from one INSUNITS
// unit to another (Undefined counts as 1).
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public static class UnitsConverter
    {
        /// <summary>Meters per unit.</summary>
        private static readonly Dictionary<UnitsValue, double> Meters = new Dictionary<UnitsValue, double>
        {
            { UnitsValue.Undefined, 1 }, { UnitsValue.Inches, 0.0254 }, { UnitsValue.Feet, 0.3048 }, { UnitsValue.Miles, 1609.344 },
            { UnitsValue.Millimeters, 0.001 }, { UnitsValue.Centimeters, 0.01 }, { UnitsValue.Meters, 1 }, { UnitsValue.Kilometers, 1000 },
            { UnitsValue.Yards, 0.9144 }, { UnitsValue.Decimeters, 0.1 }, { UnitsValue.USSurveyFeet, 1200.0 / 3937 }
        };

        public static double GetConversionFactor(UnitsValue from, UnitsValue to) =>
            from == UnitsValue.Undefined || to == UnitsValue.Undefined ? 1 : Meters[from] / Meters[to];
    }
}
