namespace UWS.Configuration
{
    /// <summary>
    /// The account a host pool's process runs under.
    /// </summary>
    public enum ProcessIdentity
    {
        LocalSystem,
        NetworkService
    }
}
