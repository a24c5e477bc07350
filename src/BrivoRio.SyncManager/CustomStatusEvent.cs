namespace BrivoRio.SyncManager
{
    /// <summary>
    /// Message codes a provider reports through CustomFolderStatus.
    /// </summary>
    public enum CustomStatusEvent
    {
        CreatingBackup
    }
}
