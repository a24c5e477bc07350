/*
 * Plain data holder for one folder: its IDs, name, email, Action code, MergeCount and Backed flag,
 * with no logic.
 */
namespace BrivoRio.SyncManager.DublicateManager
{
    internal class FolderInfo
    {
        public int Action { get; set; }
        public bool Backed { get; set; }
        public string Email { get; set; }
        public string EntryID { get; set; }
        public int MergeCount { get; set; }
        public string Name { get; set; }
        public string StoreID { get; set; }
    }
}
