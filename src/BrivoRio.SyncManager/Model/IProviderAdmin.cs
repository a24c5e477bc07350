namespace BrivoRio.SyncManager.Model
{
    /// <summary>
    /// Lists the folders a provider offers for sync; null when it can't tell.
    /// </summary>
    public interface IProviderAdmin
    {
        ProviderInfo? GetProviderInfo();
    }
}
