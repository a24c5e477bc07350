/*
 * Locates a target package's folder under the user's local Packages directory and gives access to
 * files in its LocalState subfolder. Open finds the package folder at once, or waits for one to be
 * created. It then makes sure LocalState exists and wraps it. The wrapper writes and reads whole
 * UTF-8 files there and forwards file-system watcher events for that folder to the public handler
 * fields.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using NLog;

namespace JaldaRel.Sync2.Win8
{
    enum InitStatus
    {
        NoPackageRoot,
        NotFound,
        Found
    }

    internal class MetroStorageFolder : IDisposable
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        private readonly FileSystemWatcher fileSystemWatcher;
        private readonly DirectoryInfo folder;

        /// <summary>
        /// Optional callbacks; each is invoked only when set, with the watcher's sender and event
        /// arguments.
        /// </summary>
        public FileSystemEventHandler OnFileChanged;
        public FileSystemEventHandler OnFileCreated;
        public FileSystemEventHandler OnFileDeleted;

        /// <summary>
        /// Watches the LocalState folder; if enabling events fails, the error is logged and the
        /// instance still reads and writes files.
        /// </summary>
        private MetroStorageFolder(DirectoryInfo folder) {
            this.folder = folder;
            fileSystemWatcher = new FileSystemWatcher(folder.FullName);
            fileSystemWatcher.Created += FileCreated;
            fileSystemWatcher.Changed += FileChanged;
            fileSystemWatcher.Deleted += FileDeleted;
            try {
                fileSystemWatcher.EnableRaisingEvents = true;
            } catch (Exception ex) {
                Log.Error(ex);
            }
        }

        private void FileDeleted(object sender, FileSystemEventArgs e) {
            if(OnFileDeleted != null) OnFileDeleted(sender, e);
        }

        private void FileChanged(object sender, FileSystemEventArgs e) {
            if (OnFileChanged != null) OnFileChanged(sender, e);
        }

        private void FileCreated(object sender, FileSystemEventArgs e) {
            if (OnFileCreated != null) OnFileCreated(sender, e);
        }

        public static Task<MetroStorageFolder> Open(string targetPackage) {
            var packageRoot = new DirectoryInfo(
                    Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                        "Packages"));

            // Thrown synchronously, before any task exists, so callers must catch it as well as
            // handle a faulted task.
            if (!packageRoot.Exists) throw new DirectoryNotFoundException("Sync2Tile package root folder not found");

            return OpenPackage(packageRoot, targetPackage).ContinueWith(t => {
                // A faulted package lookup is logged and yields a null folder instead of an
                // exception.
                if(t.Exception != null) {
                    Log.Error(t.Exception);
                    return null;
                }
                // A package folder that installation has only just created may not hold LocalState
                // yet; it is created then, so the status can be written.
                var localState = t.Result.GetDirectories("LocalState").FirstOrDefault() ?? t.Result.CreateSubdirectory("LocalState");
                if (localState == null) throw new DirectoryNotFoundException("LocalState folder not found");
                Log.Debug("Package LocalState folder found at localtion {0}", localState.FullName);
                return new MetroStorageFolder(localState);
            });
        }

        private static Task<DirectoryInfo> OpenPackage(DirectoryInfo packages, string targetPackage) {
            var tcs = new TaskCompletionSource<DirectoryInfo>();

            // Matching upper-cases each folder name and checks the prefix, so targetPackage must
            // be given in upper case; e.g. a folder named Abc.Def_123 matches ABC.DEF. More than
            // one match makes SingleOrDefault throw.
            var found = packages.EnumerateDirectories().SingleOrDefault((info) => info.Name.ToUpper().StartsWith(targetPackage));

            if (found != null) return TaskExt.FromResult(found);

            // No package folder exists yet, so the task stays pending until a matching folder is
            // created, and never completes if none is.
            var fileSystemWatcher = new FileSystemWatcher(packages.FullName);

            Action<FileSystemEventArgs> handler = (args) => {
                // The first matching folder completes the task and stops the watcher; a later one
                // changes nothing.
                if (args.Name.ToUpper().StartsWith(targetPackage) && tcs.TrySetResult(new DirectoryInfo(args.FullPath))) {
                    fileSystemWatcher.Dispose();
                }
            };

            fileSystemWatcher.Created += (o, args) => handler(args);
            fileSystemWatcher.EnableRaisingEvents = true;
            
            return tcs.Task;
        }

        /// <summary>
        /// Writes a marker file named .desktop with empty text into LocalState, replacing any
        /// existing one.
        /// </summary>
        public void NotifyInstalled() {
            WriteFile(".desktop", "");
        }

        public void WriteFile(string fileName, string content) {
            // Creates or overwrites the file; Encoding.UTF8 makes the written text start with a
            // byte-order mark.
            File.WriteAllText(Path.Combine(folder.FullName, fileName), content, Encoding.UTF8);
        }

        public string ReadFile(string fileName, bool onlyIfChanged) {
            // Reads the whole file as UTF-8; a missing file throws.
            return File.ReadAllText(Path.Combine(folder.FullName, fileName), Encoding.UTF8);
        }

        public void Dispose()
        {
            // Stops watching LocalState and releases the watcher.
            if (fileSystemWatcher != null) fileSystemWatcher.EnableRaisingEvents = false;
            if (fileSystemWatcher != null) fileSystemWatcher.Dispose();
        }
    }
}
