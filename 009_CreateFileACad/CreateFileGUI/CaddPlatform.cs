namespace CreateFileGUI
{
    /// <summary>
    /// The CADD product the form creates files for; it is shown in the form's title.
    /// </summary>
    public enum CaddPlatform
    {
        OpenRoads
    }
}
