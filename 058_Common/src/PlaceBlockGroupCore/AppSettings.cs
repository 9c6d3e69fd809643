namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Type of Program.settings; nothing reads or writes its values yet.
    /// </summary>
    public class AppSettings
    {
    }
}
