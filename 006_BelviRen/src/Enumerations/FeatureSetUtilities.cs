namespace BelviRen.Enumerations
{
    /// <summary>
    /// Feature-set rules that come from the owner's licence rather than from the catalog.
    /// </summary>
    public static class FeatureSetUtilities
    {
        /// <summary>
        /// Raises the feature set where the owner's licence production type demands a greater
        /// one. No licence production type is known to this library, so the feature set is left
        /// as it is: nothing is unlocked here.
        /// </summary>
        public static void ApplyFeatureSetOverride(ref FeatureSetEnum FeatureSet)
        {
        }
    }
}
