/*
 * Wraps a SyncDirectionOrder for display: ToString gives a readable label, and equality depends
 * only on the wrapped direction.
 */
using Microsoft.Synchronization;

namespace BrivoRio.SyncManager.Model
{
    public class SyncDirectionUI
    {
        public SyncDirectionUI(SyncDirectionOrder order)
        {
            Direction = order;
        }
        public SyncDirectionOrder Direction { get; set; }

        public override string ToString()
        {
            switch (Direction)
            {
                case SyncDirectionOrder.Download:
                    {
                        return "Google To Outlook";
                    }
                case SyncDirectionOrder.Upload:
                    {
                        return "Outlook to Google";
                    }
                // Every order other than Download and Upload, such as DownloadAndUpload or
                // UploadAndDownload, is shown as two-way.
                default:
                    {
                        return "Two-way";
                    }
            }
        }

        /// <summary>
        /// Null or an object of another type compares unequal; otherwise two instances with the
        /// same Direction are equal, matching GetHashCode.
        /// </summary>
        public override bool Equals(object obj)
        {
            var item = obj as SyncDirectionUI;
            if (item == null)
            {
                return false;
            }

            return Direction == item.Direction;
        }

        public override int GetHashCode()
        {
            return Direction.GetHashCode();
        }
    }
}
