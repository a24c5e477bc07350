namespace BrivoRio.SyncManager.DublicateManager
{
    /// <summary>
    /// What to do with a received item and its duplicates; the values are those of
    /// FTDuplicatesManager.eUsrSelection.
    /// </summary>
    public enum EUsrSelection
    {
        UsrMergeItems = 2,
        UsrLeaveExistingItem = 3,
        UsrLeaveReceivedItem = 4,
        UsrKeepBothItems = 5,
        UsrLeaveOlderItem = 7,
        UsrLeaveNewerItem = 8
    }
}
