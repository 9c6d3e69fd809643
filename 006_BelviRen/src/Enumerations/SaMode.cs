namespace BelviRen.Enumerations
{
    /// <summary>
    /// The mode we are in currently
    /// </summary>
    [System.Serializable]
    public enum SaMode
    {
        /// <summary>
        /// In the Layout mode
        /// </summary>
        Layout,
        /// <summary>
        /// In Runtime
        /// </summary>
        Runtime,
        /// <summary>
        /// In AutoCAD Sanbox mode
        /// </summary>
        SandBox,
    }
}
