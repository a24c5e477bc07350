/*
 * Sync Framework data converter for the Google Tasks side. Data coming from the provider passes
 * through unchanged. Data going to it must be a SyncRawItem and is turned into an API Task by
 * GoogleTasksClient.CreateTask.
 */
namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    using BrivoRio.SyncManager.Providers.Outlook;

    using Microsoft.Synchronization;

    using global::Google.Apis.Tasks.v1.Data;

    using Task = global::Google.Apis.Tasks.v1.Data.Task;

    public class GoogleTasksConverter : SyncDataConverter
    {
        #region Public Methods and Operators

        public override object ConvertDataFromProviderFormat(LoadChangeContext context, object itemData)
        {
            return itemData;
        }

        public override object ConvertDataToProviderFormat(LoadChangeContext context, object itemData)
        {
            // Throws InvalidCastException if itemData is not a SyncRawItem.
            return GoogleTasksClient.CreateTask((SyncRawItem)itemData);
        }

        #endregion
    }
}
