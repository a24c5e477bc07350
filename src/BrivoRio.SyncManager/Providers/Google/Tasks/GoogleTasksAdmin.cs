/*
 * Provider admin for Google Tasks; it reports no provider information and returns null.
 */
using BrivoRio.SyncManager.Model;

namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    public class GoogleTasksAdmin : IProviderAdmin
    {
        #region IProviderAdmin Members

        public ProviderInfo? GetProviderInfo()
        {
            return null;
        }

        #endregion
    }
}
