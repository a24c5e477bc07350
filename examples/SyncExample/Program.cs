/*
 * Runs one demonstration per call. Main picks a routine from the first argument, checks that the
 * routine's further arguments are present, and otherwise prints usage and returns 1. The tasklists
 * and sync routines work through Config and SyncEngine with the given access token. Sync first
 * makes a fresh Outlook task folder holding two items and a fresh remote list, then links the two
 * as the engine's local and remote folders. The backup, storage, duplicates and tile routines each
 * exercise one library on its own. Config, SyncEngine and the SQLite storage all get the same
 * ExampleData folder under the working directory.
 */
using System;
using System.IO;
using System.Linq;

using BrivoRio.SyncManager;
using BrivoRio.SyncManager.DublicateManager;
using BrivoRio.SyncManager.Storage.SQLite;

using JaldaRel.Sync2.Backup;
using JaldaRel.Sync2.Win8;
using JaldaRel.Synchronization.DuplicateManagement;

using Redemption;

namespace SyncExample
{
    /// <summary>
    /// Does the desktop tool's part for each job of the back end, one command a part, and prints what
    /// came back. Outlook is the stand-in of stubs/Redemption; the Tasks server is the stand-in of
    /// stubs/TasksServer, named by GOOGLE_TASKS_BASE_URI.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Passed as the language argument of every BackupManager call below.
        /// </summary>
        private const int English = 9;

        public static int Main(string[] args)
        {
            // With no arguments the command is "", which matches no case, so usage is printed.
            var command = args.Length > 0 ? args[0] : "";
            switch (command)
            {
                // The when guards also send a known command with too few arguments to the default
                // case; "sync" alone, for example, prints usage and returns 1.
                case "tasklists" when args.Length > 1:
                    // The third argument is optional; null means nothing is created and the
                    // existing lists are only printed.
                    TaskLists(args[1], args.Length > 2 ? args[2] : null);
                    return 0;
                case "sync" when args.Length > 1:
                    Sync(args[1]);
                    return 0;
                case "storage" when args.Length > 2:
                    Storage(args[1], args[2]);
                    return 0;
                case "backup":
                    Backup();
                    return 0;
                case "duplicates":
                    Duplicates();
                    return 0;
                case "tile":
                    Tile();
                    return 0;
                default:
                    Console.WriteLine("usage: SyncExample tasklists <token> [new list] | sync <token> | storage <key> <value> | backup | duplicates | tile");
                    return 1;
            }
        }

        private static void TaskLists(string token, string newList)
        {
            // Each run builds its Config with a new random Guid, and the using disposes it once
            // the listing ends.
            using (var config = new Config(Guid.NewGuid(), token, DataFolder()))
            {
                if (newList != null)
                {
                    // The list is created before GetKnownFolders runs, so the folders read below
                    // are read after the creation.
                    Console.WriteLine("created '{0}': {1}", newList, config.CreateTaskList(newList));
                }

                var known = config.GetKnownFolders();
                // GetKnownFolders gives a nullable value, and null ends the command after one
                // message.
                if (known == null)
                {
                    Console.WriteLine("no answer from the Tasks server");
                    return;
                }
                foreach (var folder in known.Value.AvailableFolders)
                {
                    // Prints one line per folder: the id, a tab, the name, and a tab plus
                    // "(default)" for the default folder.
                    Console.WriteLine("{0}\t{1}{2}", folder.Id, folder.Name, folder.IsDefault ? "\t(default)" : "");
                }
            }
        }

        private static void Sync(string token)
        {
            // The two tasks are saved into the new Outlook folder before the sync starts, so the
            // upload pass has items to send.
            var folder = NewTaskFolder("Sync", "Call the bank", "Book the flight");
            string taskList;
            using (var config = new Config(Guid.NewGuid(), token, DataFolder()))
            {
                // Only the returned list id is kept; the Config is disposed straight away, and the
                // id becomes the remote folder's EntryId.
                taskList = config.CreateTaskList("Synced from Outlook");
            }

            using (var engine = new SyncEngine(DataFolder()))
            {
                // The local folder is found through the Outlook entry and store ids; the Id fields
                // on both sides are just fresh Guids.
                engine.LocalFolder = new SyncFolder { Id = Guid.NewGuid().ToString(), EntryId = folder.EntryID, StoreId = folder.StoreID };
                engine.RemoteFolder = new SyncFolder { Id = Guid.NewGuid().ToString(), EntryId = taskList };
                engine.ProfileId = Guid.NewGuid();
                engine.SyncDirection = SyncDirection.DownloadAndUpload;
                // The handlers are attached before Synchronize, so they receive events raised
                // during the run.
                engine.Progress += (s, e) => Console.WriteLine("progress {0}: {1}", e.FolderId, e.Message);
                engine.Error += (s, e) => Console.WriteLine("error {0}: {1}", e.FolderId, e.Message);
                engine.FolderCompleted += (s, e) => Console.WriteLine("completed {0}", e.FolderId);

                try
                {
                    engine.Synchronize(token);
                }
                catch (ArgumentException ex)
                {
                    // Synchronize releases the Outlook session as a COM object on its way out.
                    Console.WriteLine("Synchronize threw: {0}", ex.Message);
                }
            }
        }

        private static void Storage(string key, string value)
        {
            var factory = new SQLiteStorageFactory(DataFolder());
            using (var storage = factory.OpenKeyValueStorage("example", "values", "kv"))
            {
                storage.AddOrUpdate(key, value);
                string stored;
                // The bool that TryGet returns is ignored; the line below prints whatever TryGet
                // wrote into stored.
                storage.TryGet(key, out stored);
                Console.WriteLine("{0} = {1}", key, stored);
            }
        }

        private static void Backup()
        {
            var folder = NewTaskFolder("Backup", "Call the bank", "Book the flight");
            var backups = BackupManager.Instance;

            // Takes the backup while the folder still holds both tasks, so the restore further
            // down has something to bring back.
            backups.BackupFolder(folder.EntryID, folder.StoreID, 2, English);
            Console.WriteLine("backups: {0}", backups.GetFolderBackupFilesCount(folder.EntryID, folder.StoreID, English));

            // Empties the folder, so the count printed next and the subjects listed after the
            // restore show what the restore put back.
            foreach (RDOMail item in folder.Items)
            {
                item.Delete();
            }
            Console.WriteLine("items after delete: {0}", folder.Items.Count);

            Console.WriteLine("restored: {0}", backups.RestoreFolder(folder.EntryID, folder.StoreID, English));
            foreach (RDOMail item in folder.Items)
            {
                Console.WriteLine("  {0}", item.Subject);
            }
        }

        private static void Duplicates()
        {
            // The same localization goes to both managers. DuplicatesManager.GetLocalizedText maps
            // "BackupsFolder" to "Backups", "ConflictsFolder" to "Conflicts" and "DuplicateIssues"
            // to "Duplicate Issues".
            var localization = new FTLocalization { BackupFolderName = "Backups", ConflictsFolderName = "Conflicts", DuplicateIssuesName = "Duplicate Issues" };

            var manager = new FTDuplicatesManager();
            manager.LogOn("SyncExample", "", false, localization);
            Console.WriteLine("FTDuplicatesManager: {0}, {1}, {2}",
                FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"),
                FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"),
                FTDuplicatesManager.GetLocalizedText("", "ConflictsFolder"));
            RDOFolder backups = null;
            // backups starts as null and is filled through the ref argument; the next line reads
            // its Parent, Name and EntryID.
            manager.GetBackupConfiltFolder(ref backups);
            Console.WriteLine("backup folder: {0}\\{1} ({2})", backups.Parent.Name, backups.Name, backups.EntryID);

            // DuplicatesManager needs a session that is already logged on. LogOn keeps it in a
            // static property, which any instance's Dispose later releases as a COM object.
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var duplicates = new DuplicatesManager();
            // LogOn stores the localization in a static field before its try block, so the three
            // lookups below return these names. A null hiddenFolder leaves UpdFolder unchanged.
            duplicates.LogOn(session, "SyncExample", "", null, false, localization);
            Console.WriteLine("DuplicatesManager logged on: {0}; {1}, {2}, {3}", duplicates.IsLoggedOn,
                DuplicatesManager.GetLocalizedText("", "DuplicateIssues"),
                DuplicatesManager.GetLocalizedText("", "BackupsFolder"),
                DuplicatesManager.GetLocalizedText("", "ConflictsFolder"));
        }

        private static void Tile()
        {
            using (var manager = IntegrationManager.Create())
            {
                // One timestamp is shared by both statuses, so they show the same time.
                var now = DateTime.Now;
                manager.SetStatus(new SyncStatus
                {
                    IsSuccessful = true,
                    Synchronized = new Status { Message = "2 tasks synchronized", DateTime = now },
                    Updated = new Status { Message = "Up to date", DateTime = now }
                });
                // Reading LastStatus back shows the status that SetStatus kept on the manager.
                Console.WriteLine("status kept: {0} ({1}); written to the tile only on Windows 8 or newer",
                    manager.LastStatus.Synchronized.Message, manager.LastStatus.IsSuccessful ? "successful" : "failed");
            }
        }

        private static RDOFolder NewTaskFolder(string name, params string[] subjects)
        {
            // Every call logs on a new session. The new folder is added under the default Tasks
            // folder, and each subject becomes a saved IPM.Task item in it.
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var folder = session.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Folders.Add(name);
            foreach (var subject in subjects)
            {
                var item = folder.Items.Add("IPM.Task");
                item.Subject = subject;
                item.Save();
            }
            return folder;
        }

        private static string DataFolder()
        {
            // CreateDirectory also returns an existing folder, so every call gives the same full
            // path under the current directory.
            return Directory.CreateDirectory("ExampleData").FullName;
        }
    }
}
