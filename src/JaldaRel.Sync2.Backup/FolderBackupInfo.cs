/*
 * Holds one folder's accumulated change count and last backup date, which BackupManager stores as
 * JSON.
 */
using System;

namespace JaldaRel.Sync2.Backup
{
    [Serializable]
    public class FolderBackupInfo
    {
        public uint TotalChanges;
        public DateTime LastSyncDate;

        /// <summary>
        /// Json.NET skips [NonSerialized] fields, so records read back from storage have this set
        /// to false.
        /// </summary>
        [NonSerialized]
        public bool IsNewFolder;

        internal void RegisterSuccessfulBackup()
        {
            this.TotalChanges = 0;
            this.LastSyncDate = DateTime.Now.Date;
        }

        internal FolderBackupInfo IncrementTotalChanges(uint incrementByAmount)
        {
            this.TotalChanges += incrementByAmount;
            return this;
        }
    }
}
