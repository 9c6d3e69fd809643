namespace BelviRen.Enumerations
{
    /// <summary>
    /// Unlicensed is 0, so a default value means no features.
    /// </summary>
    [System.Serializable]
    public enum FeatureSetEnum : int
    {
        /// <summary>
        /// No license found or the license was found to be invalid
        /// </summary>
        Unlicensed,
        /// <summary>
        /// Editions run from 1 to 4 in rising order, so a numeric comparison ranks them.
        /// HideComponent sits apart at 999.
        /// </summary>
        BasicEdition, // 1
        StandardEdition, // 2
        ProfessionalEdition, // 3
        UltimateEdition, // 4


        /// <summary>
        /// Used to present an error while keeping a Component from loading 
        /// </summary>
        HideComponent = 999
    }
}
