namespace LANNOTRA
{
    /// <summary>
    /// The device I/O that the host hands to an add-on through IPlugin.Execute.
    /// </summary>
    public class CIO
    {
    }
}
