using System;
using System.Collections.Generic;
using System.Linq;

namespace PELTELIN.CADD.Common.Xml.Data
{
    /// <summary>
    /// The units of measure the pay items use, with the kind of quantity each measures: lengths are "Linear", areas
    /// "Area", counts "Count", volumes "Volume", weights "Weight" and lump sums "LumpSum".
    /// </summary>
    [Serializable]
    public class UnitsOfMeasureXmlData
    {
        public List<UnitOfMeasureXmlData> UnitsOfMeasure { get; set; } = new List<UnitOfMeasureXmlData>();

        public static readonly UnitsOfMeasureXmlData Default = new UnitsOfMeasureXmlData
        {
            UnitsOfMeasure = new[]
            {
                new[] { "LF", "Linear" }, new[] { "FT", "Linear" }, new[] { "MI", "Linear" }, new[] { "GM", "Linear" }, new[] { "NM", "Linear" },
                new[] { "SY", "Area" }, new[] { "SF", "Area" }, new[] { "AC", "Area" },
                new[] { "EA", "Count" }, new[] { "AS", "Count" }, new[] { "ED", "Count" },
                new[] { "CY", "Volume" }, new[] { "GA", "Volume" },
                new[] { "TN", "Weight" }, new[] { "LB", "Weight" },
                new[] { "LS", "LumpSum" }
            }.Select(u => new UnitOfMeasureXmlData { UnitOfMeasure = u[0], Type = u[1] }).ToList()
        };

        /// <summary>The unit of that name (case ignored); an unknown unit comes back with an empty Type.</summary>
        public static UnitOfMeasureXmlData GetUnitOfMeasure(string unitOfMeasure) =>
            Default.UnitsOfMeasure.FirstOrDefault(u => string.Equals(u.UnitOfMeasure, unitOfMeasure?.Trim(), StringComparison.OrdinalIgnoreCase))
            ?? new UnitOfMeasureXmlData { UnitOfMeasure = unitOfMeasure ?? "" };
    }
}
