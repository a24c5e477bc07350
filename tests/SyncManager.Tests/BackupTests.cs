/*
 * Runs BackupManager.Instance against real task folders reached through a Redemption session. Each
 * test makes its own subfolder of saved IPM.Task items, then checks backup file counts or a
 * restore. The tests pin down four things: a folder's first backup is written, a later one waits,
 * a backup gives up while another thread holds the named backup/restore mutex, and a restore needs
 * an existing backup.
 */
using System;
using System.Linq;
using System.Threading;

using JaldaRel.Sync2.Backup;

using Redemption;

using Xunit;

namespace SyncManager.Tests
{
    public class BackupTests
    {
        /// <summary>
        /// Language value passed to every BackupManager call in this class; nothing here reads it.
        /// </summary>
        private const int English = 9;

        /// <summary>
        /// Logs on a fresh session and adds a Tasks subfolder named with a GUID, so no two tests or
        /// runs share a folder. Each subject becomes a saved IPM.Task item.
        /// </summary>
        private static RDOFolder NewFolder(params string[] subjects)
        {
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var folder = session.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Folders.Add("Backup " + Guid.NewGuid().ToString("N"));
            foreach (var subject in subjects)
            {
                var item = folder.Items.Add("IPM.Task");
                item.Subject = subject;
                item.Save();
            }
            return folder;
        }

        [Fact]
        public void NewFolderIsBackedUpOnceThenWaitsForEnoughChanges()
        {
            var folder = NewFolder("Call", "Write");
            var backups = BackupManager.Instance;
            Assert.Equal(0, backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));

            // A folder with no backup files gets one on its first call, even with 1 as the third
            // argument.
            backups.BackupFolder(folder.EntryID, folder.StoreID, 1, English);
            Assert.Equal(1, backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));

            // A second call with 19 still leaves one file, because once a backup exists the
            // manager waits before writing another.
            backups.BackupFolder(folder.EntryID, folder.StoreID, 19, English);
            Assert.Equal(1, backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));
        }

        [Fact]
        public void BackupWaitsForTheLockOnlyUntilTheTimeout()
        {
            var folder = NewFolder("Call");
            var backups = BackupManager.Instance;
            using (var held = new ManualResetEventSlim())
            using (var done = new ManualResetEventSlim())
            {
                // Holds the named mutex on another thread until done is set. Mutex ownership is
                // per thread, so WaitOne and ReleaseMutex must both run on this thread.
                var holder = new Thread(() =>
                {
                    using (var mutex = new Mutex(false, "sync2_backup_restore"))
                    {
                        mutex.WaitOne();
                        held.Set();
                        done.Wait();
                        mutex.ReleaseMutex();
                    }
                });
                holder.Start();
                // Waiting for held makes sure the mutex is owned before the backup starts;
                // otherwise the outcome would depend on which thread runs first.
                held.Wait();
                try
                {
                    // Expected to return after its wait times out, without writing a file, instead
                    // of blocking until the holder lets go.
                    backups.BackupFolder(folder.EntryID, folder.StoreID, 1, English);
                }
                finally
                {
                    // Set in finally so the holder always releases the mutex and Join returns,
                    // even if BackupFolder throws.
                    done.Set();
                    holder.Join();
                }
            }
            Assert.Equal(0, backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));

            // With the lock free, the same call writes the first file, so the timed-out attempt
            // did not count as a backup.
            backups.BackupFolder(folder.EntryID, folder.StoreID, 19, English);
            Assert.Equal(1, backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));
        }

        [Fact]
        public void RestoreBringsTheItemsOfTheBackupBack()
        {
            var folder = NewFolder("Call", "Write");
            BackupManager.Instance.BackupFolder(folder.EntryID, folder.StoreID, 2, English);
            // Empties the folder so that any items found afterwards must have come from the
            // restore.
            foreach (RDOMail item in folder.Items)
            {
                item.Delete();
            }
            Assert.Equal(0, folder.Items.Count);

            Assert.True(BackupManager.Instance.RestoreFolder(folder.EntryID, folder.StoreID, English));

            // Sorted because the order of restored items is not part of what is checked.
            var subjects = folder.Items.Cast<RDOMail>().Select(i => i.Subject).OrderBy(s => s);
            Assert.Equal(new[] { "Call", "Write" }, subjects);
        }

        [Fact]
        public void RestoreWithoutBackupFails()
        {
            var folder = NewFolder("Call");

            // A folder that was never backed up makes RestoreFolder return false rather than
            // throw.
            Assert.False(BackupManager.Instance.RestoreFolder(folder.EntryID, folder.StoreID, English));
        }
    }
}
