using System.Collections.Generic;

namespace BelneVel
{
    /// <summary>
    /// The post of a sign assembly: the choices of the Installation to Option cascade, its block and
    /// its pay items.
    /// </summary>
    public class SignPost
    {
        public string AssemblyName { get; set; } = string.Empty;
        public string PayItem { get; set; } = string.Empty;
        public string PayName { get; set; } = string.Empty;
        public string Installation { get; set; } = string.Empty;
        public string Mounting { get; set; } = string.Empty;
        public string State { get; set; } = string.Empty;
        public string SignType { get; set; } = string.Empty;
        public string Option { get; set; } = string.Empty;
        public string BlockName { get; set; } = string.Empty;
        public List<PayItemEntry> PayItems { get; set; } = new List<PayItemEntry>();
    }
}
