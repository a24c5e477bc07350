/*
 * Passes item data through unchanged in both directions, so Sync Framework hands each provider
 * exactly the object it received.
 */
using Microsoft.Synchronization;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public class OutlookDataConverter : SyncDataConverter
    {
        public override object ConvertDataFromProviderFormat(LoadChangeContext context, object itemData)
        {
            return itemData;
        }

        public override object ConvertDataToProviderFormat(LoadChangeContext context, object itemData)
        {
            return itemData;
        }
    }
}
