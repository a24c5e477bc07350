using System;
using System.Configuration;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

using JaldaRel.Sync2.Backup;
using JaldaRel.Utils.Language;

using NLog;

using Redemption;

namespace JaldaRel.OutlookFoldersBackup
{
    /// <summary>
    /// Backs the items of an Outlook folder up and puts them back. Each backup is one zip file of the
    /// items saved as .msg files, under WorkingPath\Backups\&lt;folder key&gt; of the BackupManager section.
    /// </summary>
    public sealed class BackupRestore : IDisposable
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        private readonly RDOSession session;
        private readonly string backupsPath;

        /// <summary>
        /// The language only names texts for a user; a backup has none.
        /// </summary>
        public BackupRestore(LangCodes language)
        {
            var settings = (BackupManagerSettings)ConfigurationManager.GetSection("BackupManager");
            backupsPath = Path.Combine(settings.WorkingPath, "Backups");
            session = RedemptionLoader.new_RDOSession();
            session.Logon();
        }

        /// <summary>
        /// Writes a new backup of the folder's items; false, after logging why, when it could not. The
        /// back end shows no UI, so every backup is silent.
        /// </summary>
        public bool BackupFolder(string entryId, string storeId, bool silent)
        {
            var work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")));
            try
            {
                var folder = session.GetFolderFromID(entryId, storeId);
                var count = 0;
                foreach (RDOMail item in folder.Items)
                {
                    item.SaveAs(Path.Combine(work.FullName, ++count + ".msg"));
                }

                var backups = Directory.CreateDirectory(FolderBackupsPath(entryId, storeId));
                ZipFile.CreateFromDirectory(work.FullName, Path.Combine(backups.FullName, DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + ".zip"));
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unable to back up folder {0}", entryId);
                return false;
            }
            finally
            {
                work.Delete(true);
            }
        }

        /// <summary>
        /// Copies the items of the folder's newest backup into it; false when it has no backup.
        /// </summary>
        public bool RestoreFolder(string entryId, string storeId)
        {
            var newest = BackupFiles(entryId, storeId).OrderByDescending(f => f).FirstOrDefault();
            if (newest == null)
            {
                return false;
            }

            var folder = session.GetFolderFromID(entryId, storeId);
            var work = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            try
            {
                ZipFile.ExtractToDirectory(newest, work);
                foreach (var file in Directory.GetFiles(work, "*.msg"))
                {
                    session.GetMessageFromMsgFile(file, false).CopyTo(folder);
                }
                return true;
            }
            finally
            {
                Directory.Delete(work, true);
            }
        }

        public int GetFolderBackupFilesCount(string entryId, string storeId)
        {
            return BackupFiles(entryId, storeId).Length;
        }

        public void Dispose()
        {
            session.Logoff();
        }

        private string[] BackupFiles(string entryId, string storeId)
        {
            var path = FolderBackupsPath(entryId, storeId);
            return Directory.Exists(path) ? Directory.GetFiles(path, "*.zip") : new string[0];
        }

        /// <summary>
        /// Entry and store ids can be hundreds of characters long, so the folder is named by their hash.
        /// </summary>
        private string FolderBackupsPath(string entryId, string storeId)
        {
            using (var sha = SHA1.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(entryId + "|" + storeId));
                return Path.Combine(backupsPath, string.Concat(hash.Select(b => b.ToString("x2"))));
            }
        }
    }
}
