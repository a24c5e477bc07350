namespace BrivoRio.SyncManager
{
    /// <summary>
    /// Supplies the host's translated strings; defaultValue is the text to use when it has none.
    /// </summary>
    public interface ILocalization
    {
        string GetLocalizedString(int id, string defaultValue);
    }
}
