namespace BelneVel
{
    /// <summary>
    /// The label settings of the palette; what labels show is kept in Properties.Settings.
    /// </summary>
    public class LabelSettings
    {
    }
}
