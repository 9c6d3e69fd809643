namespace BelviRen
{
    /// <summary>
    /// Check this items PID. It should return properly 
    /// according to how it is defined
    /// </summary>
    public interface IHasPID
    {
        /// <summary>
        /// for convenience sake the setter must be available here
        /// </summary>
        string PublisherID { get; set; }
    }
}
