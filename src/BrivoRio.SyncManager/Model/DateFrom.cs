namespace BrivoRio.SyncManager.Model
{
    /// <summary>
    /// How far back a local item's last change may lie for it to be synced; All sets no limit.
    /// </summary>
    public enum DateFrom
    {
        All,
        LastWeek,
        LastMonth,
        Last3Months,
        Last6Months,
        Last2Weeks,
        Last3Days
    }
}
