/*
 * Describes one synchronized folder. GetFolder matches StoreId against store entry IDs and opens
 * EntryId; SyncEngine parses Id as a Guid and checks IsWipeScheduled before syncing.
 */
namespace BrivoRio.SyncManager
{
    public class SyncFolder
    {
        public string EntryId { get; set; }
        public string Id { get; set; }
        public string StoreId { get; set; }

        public bool IsWipeScheduled { get; set; }
    }
}
