using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Storage;
using Microsoft.Synchronization;
using Microsoft.Synchronization.MetadataStorage;
using System.Diagnostics;
using NLog;

namespace BrivoRio.SyncManager.Providers.Base
{
    /// <summary>
    /// Two-way provider over a Sync Framework metadata store: local items are matched to metadata
    /// by the unique indexed "ID" field and compared by the "HASH" field, while subclasses supply
    /// the actual store access, backup and item create, update, delete and merge.
    /// </summary>
    public abstract class SyncProviderBase : KnowledgeSyncProvider, IChangeDataRetriever, INotifyingChangeApplierTarget2, INotifyingChangeApplierTarget
    {
        /// <summary>
        /// Created on first use by ConflictsLog and then kept for the provider's lifetime, so
        /// constraint conflicts from every batch land in one log.
        /// </summary>
        private MemoryConflictLog constraintConflictLog;

        /// <summary>
        /// Set once BeginSession has opened the metadata store, so EndSession only disposes a store
        /// that was actually opened.
        /// </summary>
        private bool isSessionActive;

        public SyncProviderBase(Guid folderId)
        {
            FolderId = folderId;
        }

        public event EventHandler<ChangeAppliedEventArgs> ChangeApplied;

        public event EventHandler<EnumeratedLocalChangesEventArgs> EnumeratedLocalChanges;

        public event EventHandler<CustomFolderStatusArgs> CustomFolderStatus;

        public event EventHandler<FolderWipeProgressArgs> FolderWipeProgress;

        /// <summary>
        /// Receives the number of changed items so the subclass can decide how much to back up.
        /// </summary>
        protected abstract void BackupFolder(uint changedItems);

        /// <summary>
        /// Yields the current local items; null entries and items rejected by SyncFilter are
        /// skipped, and every other yielded item is disposed after it is recorded.
        /// </summary>
        protected abstract IEnumerator<SyncItem> GetLocalItemsEnumerator();

        protected abstract SyncItem GetSyncItemInternal(SyncId itemId);

        /// <summary>
        /// Returns true only when an item was written, which is the only case that raises
        /// ChangeApplied; conflictingItem reports a local item that clashes with the incoming one.
        /// </summary>
        protected abstract bool ProcessItemCreate(
            ItemChange change,
            SaveChangeContext context,
            out string itemDescription,
            out SyncItem conflictingItem);

        /// <summary>
        /// Deletes item
        /// </summary>
        /// <param name="change">Change</param>
        /// <param name="entryId">Item entry ID (may be null)</param>
        /// <param name="deleteTombstone">Indicates wheter to delete or cleanup deleted item</param>
        /// <returns>False if item was not found</returns>
        protected abstract bool ProcessItemDelete(ItemChange change, SaveChangeContext context, out string entryId, bool deleteTombstone = false);

        /// <summary>
        /// Folds sourceItem into destinationItem after their sync ids were merged; a true result
        /// raises ChangeApplied.
        /// </summary>
        protected abstract bool ProcessItemMerge(SyncItem destinationItem, SyncItem sourceItem, out string itemDescription);

        protected abstract bool ProcessItemUpdate(
            ItemChange change, SaveChangeContext context, out string itemDescription);

        static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public SyncSessionContext CurrentSessionContext { get; private set; }

        public virtual StorageFactory Factory { get; set; }

        public virtual string Id
        {
            get { return ReplicaId.ToString(); }
        }

        public override SyncIdFormatGroup IdFormats
        {
            get { return IdFormatDefinition.IdFormats; }
        }

        public bool LocalDownload { get; set; }

        public Filter SyncFilter { get; set; }

        /// <summary>
        /// Built lazily because IdFormats is virtual and must not be read during construction.
        /// </summary>
        protected virtual MemoryConflictLog ConflictsLog
        {
            get
            {
                if (constraintConflictLog == null)
                {
                    constraintConflictLog = new MemoryConflictLog(IdFormats);
                }
                return constraintConflictLog;
            }
        }

        /// <summary>
        /// Marks metadata as deleted and optionally assigns different syncID to metadata
        /// </summary>
        /// <param name="metadata">Item metadata</param>
        /// <param name="version">Version</param>
        /// <param name="isSyncIdConflict">Indicates whether to assign new syncId</param>
        public static void PrepareItemForDeletion(ItemMetadata metadata, SyncVersion version, bool isSyncIdConflict)
        {
            // The change version is set along with the delete so the tombstone is enumerated as a
            // new change.
            metadata.MarkAsDeleted(version);
            metadata.ChangeVersion = version;

            if (isSyncIdConflict)
            {
                // The "ID" index is unique, so the tombstone is given a fresh GUID-based ID to
                // free the provider id for the winning item's metadata.
                metadata.SetCustomField("ID", "Deleted for merge tombstone - " + Guid.NewGuid());
            }

            // An empty hash makes the next hash comparison treat any live item with this metadata
            // as changed.
            metadata.SetCustomField("HASH", string.Empty);
        }

        /// <summary>
        /// Opens the metadata store and records local changes made since the last sync session.
        /// </summary>
        /// <param name="position">The position of this provider in the session.</param>
        /// <param name="context">The sync session context.</param>
        public override void BeginSession(SyncProviderPosition position, SyncSessionContext context)
        {
            // The store must be open before local changes are recorded, and that recording must
            // happen before the framework requests any batch.
            InitializeMetadataStore();
            isSessionActive = true;

            // Local change detection runs in one transaction, so a failure part way never leaves
            // half the items versioned and the others still unreported.
            MetaStore.BeginTransaction();
            try
            {
                UpdateMetadataStoreWithLocalChanges();
                MetaStore.CommitTransaction();
            }
            catch (Exception e)
            {
                Log.Error(e);
                // A failed rollback is swallowed so the original exception is the one rethrown.
                try
                {
                    MetaStore.RollbackTransaction();
                }
                catch
                {
                }
                throw;
            }

            // The context is saved only after a successful scan, so the change appliers never run
            // with a context from a failed BeginSession.
            CurrentSessionContext = context;
        }

        /// <summary>
        /// Get a list of changes that have occurred within this sync
        ///   provider since the last sync session.
        /// </summary>
        /// <param name="batchSize">A suggested batch size.</param>
        /// <param name="destinationKnowledge">The destination provider's knowledge.</param>
        /// <param name="changeDataRetriever">The source provider's
        ///   retriever for change data.</param>
        /// <returns>A batch of changes.</returns>
        public override ChangeBatch GetChangeBatch(
            uint batchSize, SyncKnowledge destinationKnowledge,
            out object changeDataRetriever)
        {
            var batch = Metadata.GetChangeBatch(batchSize, destinationKnowledge);
            changeDataRetriever = this;
            return batch;
        }

        public virtual IChangeDataRetriever GetDataRetriever()
        {
            return this;
        }

        public Guid FolderId { get; private set; }

        /// <summary>
        /// Metadata storage
        /// </summary>
        public SqlMetadataStore MetaStore { get; private set; }

        public ReplicaMetadata Metadata { get; private set; }

        public SyncId ReplicaId { get; set; }

        /// <summary>
        /// Get a batch of full enumeration changes that have occurred within
        /// this sync provider since the last sync session.
        /// </summary>
        /// <param name="batchSize">A suggested batch size.</param>
        /// <param name="lowerEnumerationBound">The lower enumeration bound.
        ///   This value is null the first time full enumeration is called.</param>
        /// <param name="knowledgeForDataRetrieval">The knowledge to use when
        ///   enumerating change data. The provider must help implement
        ///   optimizations by overriding this method.</param>
        /// <param name="changeDataRetriever">The source provider's
        ///   retriever for change data.</param>
        /// <returns>A batch of full enumeration changes.</returns>
        public override FullEnumerationChangeBatch GetFullEnumerationChangeBatch(
            uint batchSize, SyncId lowerEnumerationBound,
            SyncKnowledge knowledgeForDataRetrieval, out object changeDataRetriever)
        {
            var batch = Metadata.GetFullEnumerationChangeBatch(batchSize,
                                                               lowerEnumerationBound, knowledgeForDataRetrieval);
            changeDataRetriever = this;
            return batch;
        }

        /// <summary>
        /// Get a key for use as a version. The key's value may be greater
        ///   than any previously returned key value but not greater than
        ///   any key value to be returned by a later call to GetNextTickCount
        /// </summary>
        public virtual ulong GetNextTickCount()
        {
            return Metadata.GetNextTickCount();
        }

        /// <summary>
        /// Get the sync session batch parameters for batch size and
        ///   destination knowledge.
        /// </summary>
        /// <param name="batchSize"></param>
        /// <param name="knowledge"></param>
        public override void GetSyncBatchParameters(out uint batchSize,
                                                    out SyncKnowledge knowledge)
        {
            // A fixed batch size of 10000 changes is suggested to the source regardless of the
            // value it offers.
            batchSize = 10000;
            knowledge = Metadata.GetKnowledge();
        }

        /// <summary>
        /// Load the change data for a given item.
        /// </summary>
        /// <param name="loadChangeContext">The LoadChangeContext, which holds
        ///   the item that was passed in SaveChangeAction.</param>
        /// <returns>The change data.</returns>
        public object LoadChangeData(LoadChangeContext loadChangeContext)
        {
            var change = loadChangeContext.ItemChange;
            return GetSyncItemInternal(change.ItemId);
        }

        /// <summary>
        /// Merge new Id with other (loosing) id. 
        /// It finds rhe items that have same internal ids and merges them to have new id in winningId and tombstone in losingId.
        /// </summary>
        /// <param name="winningId">Winning internal id.</param>
        /// <param name="losingId">Loising internal id.</param>
        /// <param name="losingVersion">Losing item version.</param>
        /// <param name="destinationItem">Item to which losing item (which possibly no longer exist in local store) has been merged.</param>
        public virtual void MergeSyncId(SyncId winningId, SyncId losingId, SyncVersion losingVersion, out SyncItem destinationItem)
        {
            //Get current losing Id item metadata, if exists.    
            var loseIdItemMeta = Metadata.FindItemMetadataById(losingId);
            //Get current item metadata of item with winning Id, if item with such Id exists.
            var winningIdItemMeta = Metadata.FindItemMetadataById(winningId);
            // At least one of the two ids must already have metadata, otherwise there is nothing
            // to merge into.
            if (loseIdItemMeta == null && winningIdItemMeta == null)
            {
                throw new ArgumentException("Invalid Id", "losingId");
            }

            //If current loosing id is not exists - then do next:
            if (loseIdItemMeta == null)
            {
                //... get the destination item
                destinationItem = GetSyncItemInternal(winningId);

                //... create new item metadata of new fake tombstone item
                loseIdItemMeta = Metadata.CreateItemMetadata(losingId, losingVersion);
                // Losing id unknown locally: only a merge tombstone pointing at the winner is
                // recorded, so later changes under the losing id resolve to the winner.
                loseIdItemMeta.MarkAsDeleted(losingVersion);
                loseIdItemMeta.SetMergeWinnerIdOnDeletedItem(winningId);
                SaveItemMetadata(loseIdItemMeta, losingVersion);
                return;
            }

            //Current losing id exists
            //Getting the destination item to which items will be merged
            var loseIdItem = GetSyncItemInternal(losingId);
            // The losing item, if it still exists locally, is the one that receives the merged
            // data.
            destinationItem = loseIdItem;

            SyncId oldWinningId = null;
            if (loseIdItemMeta.IsDeleted)
            {
                // A deleted loser may already point at an earlier winner; that earlier winner
                // decides which of the branches below applies.
                oldWinningId = loseIdItemMeta.GetMergeWinnerId();
            }

            var isChanged = false;

            //If item not marked as deleted - mark it as deleted to be used as tombstone (so it can be 'seen' by other sides 
            //  and performed appropriate modification, like store the tombstone and tell to 'merge' the item)
            if (!loseIdItemMeta.IsDeleted)
            {
                // The loser becomes a tombstone so other replicas see the delete and can merge on
                // their side.
                PrepareItemForDeletion(loseIdItemMeta, losingVersion, true);
                isChanged = true;
            }
            //If item is deleted but there is no previous merge winner, then it's absolutely newly created tombstone item.
            //    (it means that the item local store does not exist).
            if (oldWinningId == null)
            {
                //Set merge winner - to have it in the changed item - it will be stored as such...
                loseIdItemMeta.SetMergeWinnerIdOnDeletedItem(winningId);
                isChanged = true;
            }

            if (isChanged)
            {
                //Save the item - the version is used the internal one
                SaveItemMetadata(loseIdItemMeta, losingVersion);
            }

            // The version is taken after the loser is saved, so the winner's change is newer than
            // the tombstone.
            var newChangeVersion = CreateSyncVersion();

            if (winningIdItemMeta == null)
            {
                //Referred to the winning id item is not exists:
                //	- Create the winning id so it is fetched in changes and it can be stored as winner (eventually consistent to other winning change, either metadata exists, or data is moved).

                winningIdItemMeta = Metadata.CreateItemMetadata(winningId, newChangeVersion);
                // The winner takes over the loser's provider id, freed earlier by
                // PrepareItemForDeletion giving the loser a fresh ID.
                winningIdItemMeta.SetCustomField("ID", destinationItem.ProviderId);
            }

            if (oldWinningId == null)
            {
                // Store the winning change only if it's not tombstone item whare loser had no local store -- see comments above.
                SaveItemMetadata(winningIdItemMeta, newChangeVersion);
                return;
            }

            // Merge winner ids must only increase; a newer, larger winning id turns the previous
            // winner's metadata into a tombstone pointing back at the old winner.
            if (winningId > oldWinningId)
            {
                // oldWinningID -> winningId
                // We previously merged with a change on the other side without updating the Item,
                // we are overwriting with a new Id that has also caused the same merge to another one.
                // So we need to update the Item here.
                PrepareItemForDeletion(winningIdItemMeta, losingVersion, true);
                winningIdItemMeta.SetMergeWinnerIdOnDeletedItem(oldWinningId);

                SaveItemMetadata(winningIdItemMeta, losingVersion);
                return;
            }
            // It's smaller. So we've already used the smallest Id.
            throw new InvalidOperationException(
                "Incorrect ordering of merge tombstone sync id values");
        }

        public virtual void OnChangeApplied(ChangeAppliedEventArgs args)
        {
            if (ChangeApplied != null) ChangeApplied(this, args);
        }

        public virtual void OnCustomStatus(int messageCode)
        {
            if (CustomFolderStatus != null)
            {
                CustomFolderStatus(this, new CustomFolderStatusArgs(messageCode));
            }
        }

        public virtual void OnEnumeratedLocalChanges(EnumeratedLocalChangesEventArgs args)
        {
            if (EnumeratedLocalChanges != null) EnumeratedLocalChanges(this, args);
        }

        protected virtual void OnWipeProgress(FolderWipeProgressArgs.Progress progress)
        {
            EventHandler<FolderWipeProgressArgs> handler = FolderWipeProgress;
            if (handler != null)
                handler(this, new FolderWipeProgressArgs { FolderId = FolderId.ToString(), CurrentProgress = progress });
        }


        /// <summary>
        /// Process a batch of changes during keep in synch sessions.
        /// </summary>
        /// <param name="resolutionPolicy"></param>
        /// <param name="sourceChanges">The incoming changes as a ChangeBatch.</param>
        /// <param name="changeDataRetriever">The opaque wrapper for the incoming
        ///   data.</param>
        /// <param name="syncCallbacks"></param>
        /// <param name="sessionStatistics"></param>
        public override void ProcessChangeBatch(ConflictResolutionPolicy resolutionPolicy,
                                       ChangeBatch sourceChanges,
                                       object changeDataRetriever, SyncCallbacks syncCallbacks,
                                       SyncSessionStatistics sessionStatistics)
        {
            // The whole incoming batch is applied inside one metadata transaction, committed only
            // after every change is applied.
            MetaStore.BeginTransaction();

            var localChanges = Metadata.GetLocalVersions(sourceChanges);

            // The batch work estimate is reported in the "added" slot, with zeros for changed and
            // deleted, as the progress total.
            OnEnumeratedLocalChanges(new EnumeratedLocalChangesEventArgs((int)sourceChanges.BatchWorkEstimate, 0, 0));

            var notifyingChangeApplier = new NotifyingChangeApplier(IdFormats);
            // Collisions are left to the application, so a create colliding with an existing item
            // reaches SaveItemChange as a ChangeId merge action.
            notifyingChangeApplier.ApplyChanges(resolutionPolicy,
                CollisionConflictResolutionPolicy.ApplicationDefined,
                sourceChanges,
                changeDataRetriever as IChangeDataRetriever,
                localChanges,
                Metadata.GetKnowledge(),
                Metadata.GetForgottenKnowledge(),
                this, ConflictsLog, CurrentSessionContext, syncCallbacks);

            MetaStore.CommitTransaction();
        }

        /// <summary>
        /// Process a batch of full enumeration changes. This method signature
        ///   is part of the synchronization provider's contract with Sync
        ///   Framework.
        /// </summary>
        /// <param name="resolutionPolicy"></param>
        /// <param name="sourceChanges">The incoming changes as a ChangeBatch.</param>
        /// <param name="changeDataRetriever">The opaque wrapper for the incoming
        ///   data.</param>
        /// <param name="syncCallbacks"></param>
        /// <param name="sessionStatistics"></param>
        public override void ProcessFullEnumerationChangeBatch(
            ConflictResolutionPolicy resolutionPolicy,
            FullEnumerationChangeBatch sourceChanges,
            object changeDataRetriever, SyncCallbacks syncCallbacks,
            SyncSessionStatistics sessionStatistics)
        {
            MetaStore.BeginTransaction();

            var localChanges = Metadata.GetFullEnumerationLocalVersions(sourceChanges);

            var notifyingChangeApplier = new NotifyingChangeApplier(IdFormats);

            notifyingChangeApplier.ApplyFullEnumerationChanges(resolutionPolicy,
                sourceChanges,
                changeDataRetriever as IChangeDataRetriever,
                localChanges,
                Metadata.GetKnowledge(),
                Metadata.GetForgottenKnowledge(),
                this, CurrentSessionContext, syncCallbacks);

            MetaStore.CommitTransaction();
        }

        /// <summary>
        /// Change units are not supported.
        /// </summary>
        public void SaveChangeWithChangeUnits(ItemChange change, SaveChangeWithChangeUnitsContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Save a conflict.
        /// </summary>
        /// <param name="conflictingChange">Incoming conflicting ItemChange.</param>
        /// <param name="conflictingChangeData">Incoming conflicting change data.</param>
        /// <param name="conflictingChangeKnowledge">Incoming conflicting change
        ///   knowledge.</param>
        public virtual void SaveConflict(ItemChange conflictingChange,
                                         object conflictingChangeData,
                                         SyncKnowledge conflictingChangeKnowledge)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Save a constraint conflict to the conflict log.
        /// </summary>
        public virtual void SaveConstraintConflict(ItemChange conflictingChange,
                                                   SyncId conflictingItemId,
                                                   ConstraintConflictReason reason,
                                                   object conflictingChangeData,
                                                   SyncKnowledge conflictingChangeKnowledge,
                                                   bool temporary)
        {
            ConflictsLog.SaveConstraintConflict(conflictingChange, conflictingItemId, reason,
                conflictingChangeData, conflictingChangeKnowledge, temporary);
        }

        /// <summary>
        /// Save item change. This method signature is part of the
        ///   synchronization provider's contract with Sync Framework.
        /// </summary>
        /// <param name="saveChangeAction">The save action the provider should
        ///   take.</param>
        /// <param name="change">The incoming change.</param>
        /// <param name="context">The save change context.</param>
        public void SaveItemChange(SaveChangeAction saveChangeAction,
                                   ItemChange change, SaveChangeContext context)
        {
            string itemDescription;
            switch (saveChangeAction)
            {
                case SaveChangeAction.Create:
                    SyncItem conflictingItem;
                    if (ProcessItemCreate(change, context, out itemDescription, out conflictingItem))
                    {
                        OnChangeApplied(new ChangeAppliedEventArgs(itemDescription, SaveChangeAction.Create));
                    }
                    break;

                case SaveChangeAction.UpdateVersionOnly:
                    // We've been told to update our metadata to record that we have
                    // seen this version of this item.
                    // This is so the next time we are told something has changed, we
                    // can identify if the current change is actually more recent.
                    var itemUpdateMetadata = Metadata.FindItemMetadataById(change.ItemId);
                    // Only the version moves forward; the local item data and hash stay as they
                    // were.
                    SaveItemMetadata(itemUpdateMetadata, change.ChangeVersion);

                    OnChangeApplied(new ChangeAppliedEventArgs("UpdateVersionOnly", SaveChangeAction.UpdateVersionOnly));
                    break;

                case SaveChangeAction.UpdateVersionAndData:
                    if (ProcessItemUpdate(change, context, out itemDescription))
                    {
                        OnChangeApplied(new ChangeAppliedEventArgs(itemDescription, saveChangeAction));
                    }
                    break;

                case SaveChangeAction.DeleteAndStoreTombstone:
                    if (ProcessItemDelete(change, context, out itemDescription))
                    {
                        OnChangeApplied(new ChangeAppliedEventArgs(itemDescription, saveChangeAction));
                    }
                    break;

                case SaveChangeAction.DeleteAndRemoveTombstone:
                    if (ProcessItemDelete(change, context, out itemDescription, true))
                    {
                        OnChangeApplied(new ChangeAppliedEventArgs(itemDescription, saveChangeAction));
                    }
                    break;

                case SaveChangeAction.ChangeIdUpdateVersionAndMergeData:
                case SaveChangeAction.ChangeIdUpdateVersionAndSaveData:
                    {
                        var winningChange = context.WinnerChange;
                        SyncId winnerId;
                        SyncId losingId;

                        // Whichever side won, the change's own id and the conflicting id are
                        // ordered into winner and loser before the merge.
                        if (winningChange.ItemId == change.ItemId)
                        {
                            winnerId = change.ItemId;
                            losingId = context.ConflictingItemId;
                        }
                        else
                        {
                            winnerId = context.WinnerChange.ItemId;
                            losingId = change.ItemId;
                        }
                        var conflictingOrUnknownItem = (SyncItem)context.ChangeData;
                        SyncItem destinOutlookItem;
                        // Ids are merged first so the item returned as destination exists under
                        // the winning metadata before the data merge.
                        MergeSyncId(winnerId, losingId, change.ChangeVersion, out destinOutlookItem);

                        if (ProcessItemMerge(destinOutlookItem, conflictingOrUnknownItem, out itemDescription))
                        {
                            OnChangeApplied(new ChangeAppliedEventArgs(itemDescription, saveChangeAction));
                        }
                        break;
                    }
                case SaveChangeAction.StoreMergeTombstone:
                    StoreMergeTombstone(change.ItemId,
                        change.MergeTombstoneWinnerId, change.ChangeVersion);
                    break;
                case SaveChangeAction.UpdateVersionAndMergeData:
                    // Per-field merging for the same id is not supported by this provider.
                    throw new NotSupportedException();
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Save an item metadata with given version
        /// </summary>
        /// <param name="item">An item whose metadata must be updated</param>
        /// <param name="version">A new item's version.</param>
        public virtual void SaveItemMetadata(ItemMetadata item, SyncVersion version)
        {
            // The version is written onto the metadata before saving so one call records both.
            item.ChangeVersion = version;
            Metadata.SaveItemMetadata(item);
        }

        /// <summary>
        /// Saves item metadata
        /// </summary>
        /// <param name="item">Metadata to save</param>
        public virtual void SaveItemMetadata(ItemMetadata item)
        {
            Metadata.SaveItemMetadata(item);
        }



        public virtual void StoreKnowledgeForScope(SyncKnowledge knowledge, ForgottenKnowledge forgottenKnowledge)
        {
            // Knowledge and forgotten knowledge are written together and only persisted by
            // SaveReplicaMetadata.
            Metadata.SetKnowledge(knowledge);
            Metadata.SetForgottenKnowledge(forgottenKnowledge);
            Metadata.SaveReplicaMetadata();
        }

        public virtual bool TryGetDestinationVersion(ItemChange sourceChange, out ItemChange destinationVersion)
        {
            var itemMetadata = Metadata.FindItemMetadataById(sourceChange.ItemId);
            if (itemMetadata == null)
            {
                destinationVersion = null;
                return false;
            }

            // Known metadata is described as a change carrying its creation and current versions,
            // reported as Deleted when it is a tombstone.
            destinationVersion =
                new ItemChange(IdFormats, ReplicaId, sourceChange.ItemId,
                               itemMetadata.IsDeleted ? ChangeKind.Deleted : ChangeKind.Update,
                               itemMetadata.CreationVersion, itemMetadata.ChangeVersion);
            return true;
        }

        public virtual void WipeDestination()
        {
        }

        /// <summary>
        /// Backup's provider data before the sync
        /// </summary>
        /// <param name="changedItems">Number of changed items</param>
        private void Backup(uint changedItems)
        {
            // Backup failure is only logged, so a sync is never stopped by it.
            try
            {
                // Do the Backup
                OnCustomStatus((int) CustomStatusEvent.CreatingBackup);
                BackupFolder(changedItems);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        protected virtual void InitializeMetadataStore()
        {
            var path = Factory.GetMetadaStoragePath(null, ReplicaId.ToString());
            // A new store file also gets its replica schema; an existing file is opened and the
            // replica is loaded or created by GetReplica.
            if (!File.Exists(path))
            {
                MetaStore = SqlMetadataStore.CreateStore(path);
                InitReplica();
            }
            else
            {
                MetaStore = SqlMetadataStore.OpenStore(path);
            }

            Metadata = GetReplica();
        }

        protected virtual void StoreItemMetadata(ItemMetadata itemMeta, SyncItem item, SyncVersion version)
        {
            UpdateItemMetadata(item, itemMeta);
            SaveItemMetadata(itemMeta, version);
        }

        /// <summary>
        /// Stores merge tombstone in metadata
        /// </summary>
        /// <param name="losingId">Loosing id</param>
        /// <param name="winningId">Winning Id</param>
        /// <param name="changeVersion">Version of loosing item</param>
        protected virtual void StoreMergeTombstone(SyncId losingId, SyncId winningId, SyncVersion changeVersion)
        {
            // Merge tombstones from the framework are created as new metadata under the losing id
            // with the incoming version.
            var itemMetadata = Metadata.CreateItemMetadata(losingId, changeVersion);
            // This should properly wind up as an edited tombstone.
            itemMetadata.MarkAsDeleted(changeVersion);
            itemMetadata.ChangeVersion = changeVersion;
            itemMetadata.SetMergeWinnerIdOnDeletedItem(winningId);

            // No item is passed, so the tombstone's ID field gets a fresh GUID-based value and
            // does not clash in the unique index.
            StoreItemMetadata(itemMetadata, null, changeVersion);
        }

        /// <summary>
        /// Updates item metadata from SyncItem
        /// </summary>
        /// <param name="item">SyncItem to get metadata from. If item is null then metadata is prepared for tombstone.</param>
        /// <param name="itemMeta">Metadata to update</param>
        protected virtual void UpdateItemMetadata(SyncItem item, ItemMetadata itemMeta)
        {
            if (item == null)
            {
                // Tombstones keep unique but meaningless IDs so the unique index never blocks a
                // live item reusing the provider id.
                itemMeta.SetCustomField("ID", "DELETED: " + Guid.NewGuid());
                return;
            }

            itemMeta.SetCustomField("ID", item.ProviderId);
            itemMeta.SetCustomField("HASH", item.Hash);
        }

        /// <summary>
        /// Enumerate local items
        /// </summary>
        protected virtual void UpdateMetadataStoreWithLocalChanges()
        {
            Log.Debug("UpdateMetadataStoreWithLocalChanges called on '{0}'", Id);
            SyncVersion newSyncVersion;
            // One version is shared by every add, change and delete found in this scan.
            newSyncVersion = CreateSyncVersion();

            // Every item seen below must be reported live; anything left unreported afterwards is
            // treated as deleted locally.
            Metadata.DeleteDetector.MarkAllItemsUnreported();

            int cAdded = 0, cChanged = 0, cDeleted = 0, cUnchanged = 0;

            using (IEnumerator<SyncItem> enumerator = GetLocalItemsEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    SyncItem item = enumerator.Current;
                    if (item != null && !item.IsFiltered(SyncFilter))
                    {
                        try
                        {
                            ItemMetadata itemMeta =
                                Metadata.FindItemMetadataByUniqueIndexedField("ID", item.ProviderId);

                            ChangeKind changeType;
                            if (itemMeta == null)
                            {
                                // Items never seen before are recorded as new only outside local
                                // download mode and when not hidden; otherwise no metadata is
                                // created.
                                if (LocalDownload || item.IsHidden)
                                {
                                    changeType = ChangeKind.Ghost;
                                }
                                else
                                {
                                    changeType = ChangeKind.UnknownItem;
                                }
                            }
                            else
                            {
                                changeType = ChangeKind.Update;
                            }

                            switch (changeType)
                            {
                                case ChangeKind.UnknownItem: // new item
                                    {
                                        // A new local item gets a random GUID sync id; its
                                        // provider id becomes the indexed "ID" field.
                                        itemMeta = Metadata.CreateItemMetadata(new SyncId(Guid.NewGuid()), newSyncVersion);
                                        Log.Debug("New item found. Assigned new version '{0}' to item [Subject = '{1}'. Id = '{2}']", newSyncVersion, item.Subject, itemMeta.GlobalId);
                                        StoreItemMetadata(itemMeta, item, newSyncVersion);
                                        ++cAdded;
                                        continue;
                                    }
                                case ChangeKind.Update: // existing item
                                    // IsUpdated compares the item against its stored metadata;
                                    // only changed items get the new version.
                                    if (item.IsUpdated(itemMeta))
                                    {
                                        Log.Debug("Found changed item [Subject = '{0}'. Id = '{1}']. New version = '{2}'", item.Subject, itemMeta.GlobalId, newSyncVersion);
                                        StoreItemMetadata(itemMeta, item, newSyncVersion);
                                        ++cChanged;
                                    }
                                    else
                                    {
                                        ++cUnchanged;
                                        // Only unchanged items are reported live here; new and
                                        // changed items are saved with metadata and are not
                                        // counted as unreported.
                                        Metadata.DeleteDetector.ReportLiveItemById(itemMeta.GlobalId);
                                    }
                                    continue;
                            }
                        }
                        finally
                        {
                            item.Dispose();
                        }
                    }
                }
            }

            // now handle deletions, which is everything that was there that we've not confirmed still exists.
            foreach (ItemMetadata itemMeta in Metadata.DeleteDetector.FindUnreportedItems())
            {
                Log.Debug("Found deleted item [Id = '{0}']", itemMeta.GetStringField("ID"));
                // we want tombstones, with a fresh ID so an item that comes back is seen as new.
                itemMeta.MarkAsDeleted(newSyncVersion);
                StoreItemMetadata(itemMeta, null, newSyncVersion);
                cDeleted += 1;
            }

            Log.Debug("Found {0} unchanged items.", cUnchanged);
        }

        /// <summary>
        /// Create a SyncVersion for a modified destination item using the
        ///   destination device id. This only provides uniqeness among
        ///   multiple replicas in the same scope. Extend this as you need to
        ///   for your scenario.
        /// </summary>
        public virtual SyncVersion CreateSyncVersion()
        {
            // Replica key 0 means the local replica in the Sync Framework, so versions are unique
            // only by tick count.
            return new SyncVersion(0, Metadata.GetNextTickCount());
        }

        protected void CloseMetadataStore()
        {
            MetaStore.Dispose();
            MetaStore = null;
        }

        public override void EndSession(SyncSessionContext syncSessionContext)
        {
            if (isSessionActive)
            {
                // The store is closed once per opened session; calling EndSession twice does
                // nothing more.
                CloseMetadataStore();
                isSessionActive = false;
            }
        }

        private ReplicaMetadata GetReplica()
        {
            try
            {
                return MetaStore.GetReplicaMetadata(IdFormats, ReplicaId);
            }
            catch (ReplicaMetadataNotFoundException)
            {
                return InitReplica();
            }
        }

        private ReplicaMetadata InitReplica()
        {
            // Both fields hold at most 256 characters; longer provider ids or hashes do not fit
            // the schema.
            var fields = new List<FieldSchema>
            {
                new FieldSchema("ID", typeof (string), 256),
                // ID
                new FieldSchema("HASH", typeof (string), 256),
                // change hash
            };

            // as an optimisation, we insist that our fields are indexed.
            // we could conceivably index creation and version sync IDs too, which are the other things we need to look for.
            string[] indexedFields = new[] {"ID"};
            // The "ID" index is unique, so two live metadata records can never share a provider
            // id.
            var indexes = new List<IndexSchema> {new IndexSchema(indexedFields, true)};

            return MetaStore.InitializeReplicaMetadata(IdFormats, ReplicaId, fields, indexes);
        }

        private Guid GuidFromInt(int p)
        {
            var sb = new StringBuilder();
            for (var i = 0; i < 32; i++)
            {
                sb.Append(p.ToString());
            }
            sb.Insert(8, "-");
            sb.Insert(13, "-");
            sb.Insert(18, "-");
            sb.Insert(23, "-");

            return new Guid(string.Format("{{{0}}}", sb));
        }
    }

    public class EnumeratedLocalChangesEventArgs : EventArgs
    {
        public EnumeratedLocalChangesEventArgs(int added, int changed, int deleted)
        {
            Added = added;
            Changed = changed;
            Deleted = deleted;
        }

        public int Added { get; private set; }

        public int Changed { get; private set; }

        public int Deleted { get; private set; }

        /// <summary>
        /// Sum of the three counts; ProcessChangeBatch puts its whole estimate in Added, so Total
        /// equals that estimate.
        /// </summary>
        public int Total
        {
            get { return Added + Changed + Deleted; }
        }
    }

    public class CustomFolderStatusArgs : EventArgs
    {
        public CustomFolderStatusArgs(int messageCode)
        {
            MessageCode = messageCode;
        }

        public int MessageCode { get; set; }
    }
}
