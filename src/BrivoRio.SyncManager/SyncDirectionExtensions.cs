/*
 * Maps the application's SyncDirection to Sync Framework's SyncDirectionOrder. Upload and Download
 * map directly, and any other value, DownloadAndUpload included, falls through to
 * DownloadAndUpload.
 */
using Microsoft.Synchronization;

namespace BrivoRio.SyncManager
{
    public static class SyncDirectionExtensions
    {
        public static SyncDirectionOrder GetDirectionOrder(this SyncDirection direction)
        {
            switch (direction)
            {
                case SyncDirection.Upload:
                    return SyncDirectionOrder.Upload;

                case SyncDirection.Download:
                    return SyncDirectionOrder.Download;

                default:
                    return SyncDirectionOrder.DownloadAndUpload;
            }
        }
    }
}
