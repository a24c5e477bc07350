/*
 * Publishes the sync status into a LocalState folder of another installed package, on Windows 8
 * and later only. Create builds the manager and starts opening that folder in the background.
 * SetStatus always records the latest status and writes it as JSON once the folder is open. When
 * opening finishes, the continuation in Start marks the folder as installed and replays the most
 * recent status set before then.
 */
using System;
using NLog;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace JaldaRel.Sync2.Win8 {
    public class Status {
        
        public string Message {
            get;
            set;
        }
        
        public DateTime DateTime {
            get;
            set;
        }
    }

    public class SyncStatus {

        public Status Synchronized
        {
            get;
            set;
        }

        public Status Updated
        {
            get;
            set;
        }

        public bool IsSuccessful {
            get;
            set;
        }
    }

    public class IntegrationManager : IDisposable {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public SyncStatus LastStatus {
            get; set;
        }

        public static IntegrationManager Create() {
            var im = new IntegrationManager();
            return im.Start();
        }

        private MetroStorageFolder storageFolder;
        private Task<MetroStorageFolder> task;
        private readonly object statusLock = new object();

        private IntegrationManager() {}

        /// <summary>
        /// Windows 8 reports as NT version 6.2: e.g. 6.1 gives false, while 6.2 and 10.0 give true.
        /// </summary>
        private bool IsWindows8OrNewer() {
            var os = Environment.OSVersion;
            return os.Platform == PlatformID.Win32NT &&
                (os.Version.Major > 6 || (os.Version.Major == 6 && os.Version.Minor >= 2));
        }

        private IntegrationManager Start() {
            // On older systems no task is started, so SetStatus only stores LastStatus.
            if (!IsWindows8OrNewer()) return this;
            try {
                task = MetroStorageFolder.Open("4TEAMCORPORATION.4TEAMSYNC2TILE");
                // Runs once opening finishes; a fault is only logged and leaves storageFolder
                // null, so SetStatus keeps just storing the status.
                task.ContinueWith(t => {
                    if (t.Exception != null) {
                        Log.Error(t.Exception);
                    } else {
                        storageFolder = t.Result;
                        storageFolder.NotifyInstalled();
                        if (LastStatus != null) {
                            SetStatus(LastStatus);
                        }
                    }
                });
            } catch (Exception ex) {
                Log.Error(ex);
            }

            return this;
        }

        public void SetStatus(SyncStatus status) {
            // One writer at a time, as the continuation in Start may replay the status meanwhile.
            lock (statusLock) {
                LastStatus = status;
                // Until the folder is open the status is only kept, for the continuation in Start
                // to write later.
                if ((task == null) || (!task.IsCompleted) || (storageFolder == null)) return;

                var content = JsonConvert.SerializeObject(status);
                storageFolder.WriteFile("laststatus", content);
            }
        }

        public void Dispose() {
            // The folder may still be unopened, or never opened on older systems.
            if (storageFolder != null) storageFolder.Dispose();
        }
    }
}
