namespace BrivoRio.SyncManager
{
    /// <summary>
    /// Which passes a sync runs: Upload sends Outlook's changes to the remote list, Download brings the
    /// remote changes into Outlook.
    /// </summary>
    public enum SyncDirection
    {
        Upload,
        Download,
        DownloadAndUpload
    }
}
