namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// How an end-area polygon lies against the lines of one code: above, below, on, enclosed by
    /// them, or bounded by them all round (Surface).
    /// </summary>
    public class AreaClassification
    {
        public AreaClassification(string LineCode, AreaClassificationType Classification)
        {
            this.LineCode = LineCode;
            this.Classification = Classification;
        }

        public string LineCode { get; set; }

        public AreaClassificationType Classification { get; set; }
    }
}
