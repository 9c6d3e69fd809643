namespace BelviRen.SaUtils
{
    /// <summary>
    /// Constants shared by the runtime.
    /// </summary>
    public static class RuntimeConstants
    {
        /// <summary>
        /// The texts read as true in a yes/no parameter, compared without case: what the host
        /// application recognises by default as true.
        /// </summary>
        public static readonly string[] TrueValStrings = { "ok", "true", "t", "x", "yes", "y", "ja" };
    }
}
