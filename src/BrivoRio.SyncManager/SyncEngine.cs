/*
 * Runs one synchronization between an Outlook folder reached through Redemption and a Google Tasks
 * list, driven by Sync Framework's SyncOrchestrator. Callers set LocalFolder, RemoteFolder,
 * ProfileId, Filter and SyncDirection, subscribe to the events, then call Synchronize with an
 * access token. Synchronize builds both providers over one shared SQLite storage factory, hooks
 * their callbacks, wipes destinations when scheduled, and runs a download pass followed by an
 * upload pass. Provider events drive the change counters and are re-raised as this class's events,
 * tagged with LocalFolder.Id; failures surface through Error rather than as exceptions.
 */
using System;
using System.Runtime.InteropServices;

using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Providers.Base;
using BrivoRio.SyncManager.Providers.Google.Tasks;
using BrivoRio.SyncManager.Providers.Outlook;
using BrivoRio.SyncManager.Storage;
using BrivoRio.SyncManager.Storage.SQLite;

using Microsoft.Synchronization;

using NLog;

using Redemption;

namespace BrivoRio.SyncManager
{
    public class SyncEngine : IDisposable
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Holds a value only while Synchronize runs; the finally block clears it.
        /// </summary>
        private SyncOrchestrator syncOrchestrator;
        /// <summary>
        /// Rooted at fsRoot and handed to both providers created by every Synchronize call.
        /// </summary>
        private readonly StorageFactory storageFactory;

        public SyncEngine(string fsRoot)
        {
            // The default direction runs both the download and the upload pass.
            SyncDirection = BrivoRio.SyncManager.SyncDirection.DownloadAndUpload;

            storageFactory = new SQLiteStorageFactory(fsRoot);
        }

        #region Events
        public event EventHandler<SyncProgressEventArgs> Progress;
        public event EventHandler<SyncErrorEventArgs> Error;
        public event EventHandler<FolderCompletedEventArgs> FolderCompleted;
        public event EventHandler<CustomMessageEventArgs> CustomMessage;

        public event EventHandler<FolderWipedEventArgs> FolderWiped;
        public event EventHandler<FolderWipeProgressArgs> FolderWipeProgress;
        #endregion

        /// <summary>
        /// Incremented once per ChangeApplied event from either provider, and reset to 0 at the
        /// start of each Synchronize.
        /// </summary>
        public int ChangesApplied { get; private set; }

        /// <summary>
        /// Must be set before Synchronize: its StoreId and EntryId locate the Outlook folder, its
        /// Id must parse as a Guid, and every raised event carries its Id.
        /// </summary>
        public SyncFolder LocalFolder { get; set; }

        public Filter Filter { get; set; }

        public Guid ProfileId { get; set; }

        /// <summary>
        /// Must be set before Synchronize: its Id is parsed as a Guid and its EntryId is handed to
        /// GoogleTasksProvider.
        /// </summary>
        public SyncFolder RemoteFolder { get; set; }

        public SyncDirection SyncDirection { get; set; }

        /// <summary>
        /// Summed from every EnumeratedLocalChanges event of both passes, so percentages are
        /// relative to the changes enumerated so far.
        /// </summary>
        public int TotalChanges { get; private set; }

        /// <summary>
        /// Optional; when it is null, GetLocalizedString returns the supplied default.
        /// </summary>
        public ILocalization Localization { get; set; }

        #region IDisposable Members

        ~SyncEngine()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Every exception is caught inside, so the method returns normally. For example, a folder
        /// Id that is not a Guid makes new Guid throw a FormatException, which is reported through
        /// Error and logged.
        /// </summary>
        public void Synchronize(string accessToken)
        {
            Log.Debug("Synchronizing");

            RDOFolder rdoLocalFolder = null;
            RDOFolder rdoRemoteFolder = null;
            RDOSession rdoSession = null;
            SyncProviderBase localProvider = null;
            SyncProviderBase remoteProvider = null;

            try
            {
                // Counters restart at 0 so that each run's percentages are computed from that run
                // alone.
                TotalChanges = 0;
                ChangesApplied = 0;

                // A new Redemption session is created and logged on for each run, and released in
                // the finally block.
                rdoSession = RedemptionLoader.new_RDOSession();
                rdoSession.Logon();

                // GetFolder throws ArgumentException when no store matches, which ends the run
                // through the catch below.
                rdoLocalFolder = rdoSession.GetFolder(LocalFolder);

                localProvider = new OutlookSyncProvider(ProfileId, new Guid(LocalFolder.Id), rdoLocalFolder, storageFactory, Filter);
                remoteProvider = new GoogleTasksProvider(ProfileId, new Guid(RemoteFolder.Id), RemoteFolder.EntryId, storageFactory, accessToken, Filter);

                // ApplicationDefined makes Sync Framework raise ItemConflicting, so
                // DestinationCallbacksItemConflicting picks the winner.
                localProvider.Configuration.ConflictResolutionPolicy = ConflictResolutionPolicy.ApplicationDefined;
                remoteProvider.Configuration.ConflictResolutionPolicy = ConflictResolutionPolicy.ApplicationDefined;

                // Callbacks are registered before the wipe so that provider FolderWipeProgress
                // events already reach subscribers during it.
                RegisterCallbacks(localProvider);
                RegisterCallbacks(remoteProvider);

                WipeDestinationIfNeeded(LocalFolder, localProvider);
                WipeDestinationIfNeeded(RemoteFolder, remoteProvider);

                syncOrchestrator = new SyncOrchestrator { LocalProvider = localProvider, RemoteProvider = remoteProvider };

                // The download pass runs unless the direction is Upload, so DownloadAndUpload
                // always downloads first. LocalDownload is true during this pass and false during
                // the upload pass.
                if (SyncDirection != BrivoRio.SyncManager.SyncDirection.Upload)
                {
                    syncOrchestrator.Direction = SyncDirectionOrder.Download;
                    localProvider.LocalDownload = true;

                    syncOrchestrator.Synchronize();
                }

                // The upload pass runs unless the direction is Download, reusing the same
                // orchestrator with its direction switched.
                if (SyncDirection != BrivoRio.SyncManager.SyncDirection.Download)
                {
                    localProvider.LocalDownload = false;
                    syncOrchestrator.Direction = SyncDirectionOrder.Upload;
                    syncOrchestrator.Synchronize();
                }

                // Raised only when every requested pass finished without an exception.
                OnFolderCompleted();
            }
            catch (Exception ex)
            {
                // Subscribers get only the message; the full exception goes to the log.
                OnError(ex.Message);
                Log.Error(ex);
            }
            finally
            {

                // Both provider sessions are ended even after a failure, with null passed as the
                // session context.
                if (localProvider != null)
                {
                    localProvider.EndSession(null);
                }

                if (remoteProvider != null)
                {
                    remoteProvider.EndSession(null);
                }

                syncOrchestrator = null;

                // COM wrappers are released to drop Redemption references, with the session
                // released after the folders.
                if (rdoLocalFolder != null)
                {
                    Marshal.ReleaseComObject(rdoLocalFolder);
                }

                if (rdoRemoteFolder != null)
                {
                    Marshal.ReleaseComObject(rdoRemoteFolder);
                }

                if (rdoSession != null)
                {
                    Marshal.ReleaseComObject(rdoSession);
                }
            }
        }

        /// <summary>
        /// A wipe failure is only logged: no Error event is raised and the sync goes on with that
        /// destination unwiped. FolderWiped is raised only when the wipe succeeds.
        /// </summary>
        private void WipeDestinationIfNeeded(SyncFolder folder, SyncProviderBase provider)
        {
            if (!folder.IsWipeScheduled)
                return;

            try
            {
                provider.WipeDestination();

                OnFolderWiped();
            }
            catch (Exception e)
            {
                Log.Error(e, "Unable to wipe destination");
            }
        }

        protected virtual void OnProgress(string message, float progress)
        {
            if (Progress != null)
                Progress(this, new SyncProgressEventArgs(LocalFolder.Id, progress, message));
        }

        protected virtual void OnFolderCompleted()
        {
            if (FolderCompleted != null)
                FolderCompleted(this, new FolderCompletedEventArgs(LocalFolder.Id));
        }

        protected virtual void OnError(string message)
        {
            if (Error != null)
                Error(this, new SyncErrorEventArgs(LocalFolder.Id.ToString(), message));
        }

        protected virtual void OnFolderWiped()
        {
            if (FolderWiped != null)
                FolderWiped(this, new FolderWipedEventArgs(LocalFolder.Id));
        }

        /// <summary>
        /// Builds args holding only CurrentProgress, so FolderId stays unset.
        /// </summary>
        protected virtual void OnFolderWipeProgress(FolderWipeProgressArgs.Progress progress)
        {
            var handler = FolderWipeProgress;

            if(handler != null)
                handler.Invoke(this, new FolderWipeProgressArgs { CurrentProgress = progress });
        }

        /// <summary>
        /// Forces a full enumeration whatever action the framework proposed, writing the old and
        /// the new action to the console.
        /// </summary>
        private static void DestinationCallbacksFullEnumerationNeeded(object sender, FullEnumerationNeededEventArgs e)
        {
            Console.Write("Event Full Enumeration Needed: old action {0}, ", e.Action.ToString());
            Console.WriteLine("new action - {0} ", FullEnumerationAction.Full.ToString());

            e.Action = FullEnumerationAction.Full;
        }

        /// <summary>
        /// This handler, ItemChanging and ProgressChanged only write to the console and leave the
        /// sync unaffected.
        /// </summary>
        private static void DestinationCallbacksItemChangeSkipped(object sender, ItemChangeSkippedEventArgs e)
        {
            Console.Write("Event Item Change Skipped: provider {0}, ", e.ReportingProvider.ToString());
            Console.Write("stage - {0}, ", e.Stage.ToString());
            Console.WriteLine("item  - {0} ", e.ItemChange.ItemId);
        }

        private static void DestinationCallbacksItemChanging(object sender, ItemChangingEventArgs e)
        {
            Console.Write("Event Item changing: item - {0}, ", e.Item.ItemId);
            Console.WriteLine("change kind - {0}", e.Item.ChangeKind.ToString());
        }

        /// <summary>
        /// The provider receiving changes keeps its own version. In the download pass that is the
        /// Outlook side; in the upload pass it is the Google Tasks side.
        /// </summary>
        private static void DestinationCallbacksItemConflicting(object sender, ItemConflictingEventArgs e)
        {
            Console.Write("Event Item conflicting: source data - {0}, ", e.SourceChangeData != null ? e.SourceChangeData.ToString() : null);
            Console.WriteLine("destination data - {0}", e.DestinationChangeData != null ? e.DestinationChangeData.ToString() : null);

            e.SetResolutionAction(ConflictResolutionAction.DestinationWins);
        }

        /// <summary>
        /// Constraint conflicts are always settled by renaming the source item.
        /// </summary>
        private static void DestinationCallbacksItemConstraint(object sender, ItemConstraintEventArgs e)
        {
            e.SetResolutionAction(ConstraintConflictResolutionAction.RenameSource);
        }

        private static void DestinationCallbacksProgressChanged(object sender, SyncStagedProgressEventArgs e)
        {
            Console.Write("Event Progress Changed: provider - {0}, ", e.ReportingProvider.ToString());
            Console.Write("stage - {0}, ", e.Stage.ToString());
            Console.WriteLine("work - {0} of {1}", e.CompletedWork, e.TotalWork);
        }

        private void Dispose(bool disposing)
        {
        }

        /// <summary>
        /// Forwards the provider's message code, tagged with LocalFolder.Id.
        /// </summary>
        private void CustomFolderStatus(object sender, CustomFolderStatusArgs e)
        {
            if (CustomMessage != null)
            {
                CustomMessage(this, new CustomMessageEventArgs(LocalFolder.Id, e.MessageCode));
            }
        }

        /// <summary>
        /// Synchronize resets the counter. Integer division runs before the float
        /// conversion, so 2 of 3 gives 66, not 66.67. The check on TotalChanges skips division by
        /// zero. Changes whose sender type is named GoogleTasksProvider are labelled "Uploading",
        /// and all others "Downloading", as in "Uploading 66%".
        /// </summary>
        private void OnChangeApplied(object sender, ChangeAppliedEventArgs args)
        {
            ChangesApplied++;
            if (TotalChanges > 0)
            {
                float progress = (ChangesApplied * 100) / TotalChanges;
                OnProgress(string.Format("{1} {0}%", progress, sender.GetType().Name == "GoogleTasksProvider" ? "Uploading" : "Downloading"), progress);
            }
        }

        /// <summary>
        /// Adds rather than assigns so that totals from both passes combine. If 3 changes are
        /// enumerated and applied before 2 more are enumerated, progress reads 100 after the third
        /// change and 80 (4*100/5) after the fourth.
        /// </summary>
        private void OnEnumeratedLocalChanges(object sender, EnumeratedLocalChangesEventArgs args)
        {
            TotalChanges += args.Total;
        }

        /// <summary>
        /// Attaches every handler to one provider. Providers are created anew in each Synchronize
        /// call, so handlers do not pile up across runs.
        /// </summary>
        private void RegisterCallbacks(SyncProviderBase provider)
        {
            provider.DestinationCallbacks.FullEnumerationNeeded
                    += new EventHandler<FullEnumerationNeededEventArgs>(DestinationCallbacksFullEnumerationNeeded);
            provider.DestinationCallbacks.ItemChangeSkipped
                += new EventHandler<ItemChangeSkippedEventArgs>(DestinationCallbacksItemChangeSkipped);
            provider.DestinationCallbacks.ItemChanging
                += new EventHandler<ItemChangingEventArgs>(DestinationCallbacksItemChanging);
            provider.DestinationCallbacks.ItemConflicting
                += new EventHandler<ItemConflictingEventArgs>(DestinationCallbacksItemConflicting);
            provider.DestinationCallbacks.ItemConstraint
                += new EventHandler<ItemConstraintEventArgs>(DestinationCallbacksItemConstraint);
            provider.DestinationCallbacks.ProgressChanged
                += new EventHandler<SyncStagedProgressEventArgs>(DestinationCallbacksProgressChanged);
            provider.EnumeratedLocalChanges += this.OnEnumeratedLocalChanges;
            provider.ChangeApplied += this.OnChangeApplied;
            provider.CustomFolderStatus += CustomFolderStatus;

            provider.FolderWipeProgress += OnWipeProgress;
        }

        /// <summary>
        /// Re-raises the provider's args unchanged, with the engine as sender.
        /// </summary>
        private void OnWipeProgress(object sender, FolderWipeProgressArgs e)
        {
            var handler = FolderWipeProgress;

            if(handler != null)
                handler.Invoke(this, e);
        }

        protected string GetLocalizedString(int id, string defaultValue)
        {
            if (Localization != null)
                return Localization.GetLocalizedString(id, defaultValue);

            return defaultValue;
        }
        #endregion Methods
    }
}
