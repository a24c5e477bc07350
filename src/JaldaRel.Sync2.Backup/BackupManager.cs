/*
 * Keeps a per-folder count of changed items and a last-backup date in a SQLite key-value store,
 * and uses them to decide when BackupRestore should back up a folder. BackupFolder reads the
 * stored record and adds the new changes. It backs up when the folder is new, or when enough
 * changes have built up and a day has passed, then writes the record back. A named mutex
 * serializes backup, restore and file counting, so restore and count calls wait for a running
 * backup.
 */
using JaldaRel.OutlookFoldersBackup;
using JaldaRel.Utils.Language;
using BrivoRio.SyncManager.Storage;
using BrivoRio.SyncManager.Storage.SQLite;
using Newtonsoft.Json;
using System;
using System.Configuration;
using System.Threading;

namespace JaldaRel.Sync2.Backup
{
    public sealed class BackupManager
    {
        private readonly IKeyValueStorage storage;
        /// <summary>
        /// A named system mutex, created unowned, so the lock also covers other processes that open
        /// the same name.
        /// </summary>
        private readonly Mutex mutex = new Mutex(false, "sync2_backup_restore");
        /// <summary>
        /// Field initializers run before the constructor body, so the settings are loaded before
        /// the storage is opened from WorkingPath.
        /// </summary>
        private readonly BackupManagerSettings config = (BackupManagerSettings)ConfigurationManager.GetSection("BackupManager");
        private BackupManager()
        {
            var factory = new SQLiteStorageFactory(this.config.WorkingPath);
            this.storage = factory.OpenKeyValueStorage(null, "backup_info", "misc");
        }

        private string GetKey(string entryId, string storeId)
        {
            // Combines both ids into one key: entry "A1" and store "S9" give "A1|S9".
            return string.Format("{0}|{1}", entryId, storeId);
        }

        private FolderBackupInfo GetLastBackupInfo(string entryId, string storeId)
        {
            string backupInfo;
            // A missing key yields a fresh record flagged as new, which makes ShouldBackup return
            // true on the folder's first call.
            if (!storage.TryGet(GetKey(entryId, storeId), out backupInfo))
            {
                return new FolderBackupInfo()
                {
                    TotalChanges = 0,
                    LastSyncDate = DateTime.MinValue.Date,
                    IsNewFolder = true
                };
            }

            return JsonConvert.DeserializeObject<FolderBackupInfo>(backupInfo);
        }

        private void SetLastBackupInfo(string entryId, string storeId, FolderBackupInfo info)
        {
            var serialized = JsonConvert.SerializeObject(info);
            storage.AddOrUpdate(GetKey(entryId, storeId), serialized);
        }

        /// <summary>
        /// Lazy creation is thread-safe by default, so concurrent first calls build one instance
        /// and open the storage once.
        /// </summary>
        private static readonly Lazy<BackupManager> instance = new Lazy<BackupManager>(() => new BackupManager());
        public static BackupManager Instance
        {
            get
            {
                return instance.Value;
            }
        }

        public void BackupFolder(string entryId, string storeId, uint changedItems, int langCode)
        {
            // IncrementTotalChanges changes and returns the same record, so the total saved below
            // includes this call's changes even when no backup runs.
            var info = GetLastBackupInfo(entryId, storeId)
                .IncrementTotalChanges(changedItems);

            // Without the lock after the timeout the backup is skipped, and the changes carry
            // over to a later call.
            if (ShouldBackup(info) && this.mutex.WaitOne(config.TimeoutAfter))
            {
                try
                {
                    using (var backup = new BackupRestore((LangCodes)langCode))
                    {
                        // Only a successful backup clears the count and stamps today's date;
                        // otherwise the accumulated total stays for a later attempt.
                        if (backup.BackupFolder(entryId, storeId, true))
                        {
                            info.RegisterSuccessfulBackup();
                        }
                    }
                }
                finally
                {
                    mutex.ReleaseMutex();
                }
            }

            // Saved on every call, so changes accumulate across calls until a backup succeeds.
            SetLastBackupInfo(entryId, storeId, info);
        }

        public bool RestoreFolder(string entryId, string storeId, int langCode)
        {
            // Waits with no timeout, unlike BackupFolder, so a restore always runs once the lock
            // is free.
            mutex.WaitOne();
            try
            {
                using (var backup = new BackupRestore((LangCodes)langCode))
                {
                    return backup.RestoreFolder(entryId, storeId);
                }
            }
            finally
            {
                GC.Collect();
                GC.Collect();
                mutex.ReleaseMutex();
            }
        }

        public int GetFolderBackupFilesCount(string entryId, string storeId, int langCode)
        {
            mutex.WaitOne();
            try
            {
                using (var backup = new BackupRestore((LangCodes)langCode))
                {
                    return backup.GetFolderBackupFilesCount(entryId, storeId);
                }
            }
            finally
            {
                mutex.ReleaseMutex();
            }
        }

        private bool ShouldBackup(FolderBackupInfo backupInfo)
        {
            var enoughChanges = backupInfo.TotalChanges >= this.config.MaxChangedItems;
            // LastSyncDate holds midnight of the backup day, so a backup at 23:00 and a check at
            // 00:30 the next day give 1.02 days, truncated to 1, which passes.
            var timeElapsed = Math.Truncate((DateTime.Now - backupInfo.LastSyncDate).TotalDays);
            // With MaxChangedItems 20, a known folder with 25 changes that was backed up yesterday
            // qualifies, but with 19 changes it waits however long ago the last backup was.
            return backupInfo.IsNewFolder || (enoughChanges && timeElapsed >= 1);
        }
    }
}
