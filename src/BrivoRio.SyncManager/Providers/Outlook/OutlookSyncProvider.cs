/*
 * Applies synchronization changes to one Outlook folder and records each applied change in the
 * sync metadata store. Creates, updates and deletes reach the Outlook item through the metadata
 * item's "ID" field, which is used as the item's entry ID, and all COM work goes through the
 * wrapping SyncFolder. A create first searches the folder for duplicates and merges into an
 * untracked one instead of saving a new item. Per-item failures are recorded as recoverable errors
 * on the save context, so the create, update and delete handlers still return true when an item
 * fails.
 */
using System;
using System.Collections.Generic;

using Microsoft.Synchronization;
using Microsoft.Synchronization.MetadataStorage;

using NLog;

using BrivoRio.SyncManager.Providers.Base;
using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Storage;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public sealed class OutlookSyncProvider : SyncProviderBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private readonly List<string> createdItems = new List<string>();

        /// <summary>
        /// The folder ID also serves as the replica ID, and the raw Redemption folder is wrapped so
        /// that later calls go through SyncFolder.
        /// </summary>
        public OutlookSyncProvider(Guid profileId, Guid folderId, Redemption.RDOFolder folder, StorageFactory factory, Filter syncFilter) : base(folderId)
        {
            this.Folder = new SyncFolder(folder);
            this.Factory = factory;
            this.ProfileId = profileId;
            this.ReplicaId = new SyncId(folderId);
            this.SyncFilter = syncFilter;
        }

        public SyncFolder Folder { get; private set; }

        public override string Id
        {
            get { return String.Format("ReplicaId = '{0}'. Target folder = '{1}'", ReplicaId, Folder.Name); }
        }

        public Guid ProfileId { get; private set; }

        public override string ToString()
        {
            return this.Folder.Name;
        }

        protected override void BackupFolder(uint changedItems)
        {

        }

        protected override IEnumerator<SyncItem> GetLocalItemsEnumerator()
        {
            return new OutlookItemsEnumerator(this.Folder.Folder);
        }

        protected override SyncItem GetSyncItemInternal(SyncId itemId)
        {
            // The metadata is found by sync ID, and the entry ID kept in its "ID" field is passed
            // to SyncFolder.GetItem, which throws ArgumentNullException when no Outlook item has
            // that entry ID.
            ItemMetadata item = Metadata.FindItemMetadataById(itemId);
            return Folder.GetItem(item.GetStringField("ID"));
        }

        protected override bool ProcessItemCreate(ItemChange change, SaveChangeContext context, out string itemDescription, out SyncItem conflictingItem)
        {
            SyncItem sourceItem = context.ChangeData as SyncItem;
            itemDescription = sourceItem.Subject;
            conflictingItem = null;

            SyncRawItem dstItem = null;
            try
            {
                // CreateItem fills a new item of the source's message class but does not save it;
                // it is saved below only if no duplicate absorbs it.
                dstItem = this.Folder.CreateItem(sourceItem);

                IEnumerable<SyncRawItem> duplicates = this.Folder.FindDuplicates(dstItem);
                bool isMerged = false;
                foreach (SyncRawItem duplicate in duplicates)
                {
                    // A duplicate whose entry ID is already tracked in metadata is skipped rather
                    // than merged.
                    if (Metadata.FindItemMetadataByUniqueIndexedField("ID", duplicate.ProviderId) != null)
                    {
                        continue;
                    }

                    Log.Debug("Found duplicates for item '{0}'. '{1}'", change.ItemId, sourceItem.Subject);
                    try
                    {
                        // The unsaved new item is merged into the duplicate, and the metadata is
                        // stored against the duplicate, so the sync ID maps to that existing
                        // Outlook item. If the merge fails, the error is logged and the next
                        // duplicate is tried.
                        this.Folder.MergeDuplicates(dstItem, duplicate);
                        ItemMetadata duplicateMetadata = Metadata.CreateItemMetadata(change.ItemId, change.CreationVersion);
                        StoreItemMetadata(duplicateMetadata, duplicate, change.ChangeVersion);

                        isMerged = true;
                        break;
                    }
                    catch (Exception ex)
                    {
                        Log.Error(ex);
                    }
                }

                // When there is no usable duplicate, or every merge failed, the new item itself is
                // saved and tracked.
                if (!isMerged)
                {
                    dstItem.Save();
                    ItemMetadata metadata = Metadata.CreateItemMetadata(change.ItemId, change.CreationVersion);
                    StoreItemMetadata(metadata, dstItem, change.ChangeVersion);
                }
            }
            catch (Exception e)
            {
                RecoverableErrorData data = new RecoverableErrorData(e, sourceItem.Subject, e.ToString());
                context.RecordRecoverableErrorForItem(data);
            }
            finally
            {
                if (dstItem != null)
                {
                    // The new wrapper is disposed whether it was saved, merged or failed.
                    // Duplicate wrappers are released separately, when foreach disposes the
                    // Duplicates enumerator.
                    dstItem.Dispose();
                }
            }

            return true;
        }

        protected override bool ProcessItemDelete(ItemChange change, SaveChangeContext context, out string entryId, bool deleteTombstone = false)
        {
            entryId = null;

            try
            {
                ItemMetadata item = Metadata.FindItemMetadataById(change.ItemId);
                if (item == null)
                {
                    // A change for an item that was never tracked here counts as handled, and
                    // entryId stays null.
                    return true;
                }

                entryId = item.GetStringField("ID");
                try
                {
                    Folder.DeleteItem(entryId);

                    // With deleteTombstone the metadata entry is removed completely. Otherwise it
                    // is kept as a tombstone marked with the change version.
                    if (deleteTombstone)
                    {
                        var idsToRemove = new List<SyncId>() { item.GlobalId };
                        Metadata.RemoveItemMetadata(idsToRemove);
                    }
                    else
                    {
                        item.MarkAsDeleted(change.ChangeVersion);
                        StoreItemMetadata(item, null, change.ChangeVersion);
                    }
                }
                catch (Exception ex)
                {
                    // Failures while deleting the item or updating metadata are recorded per item,
                    // while a failure of the metadata lookup itself is only logged.
                    RecoverableErrorData data = new RecoverableErrorData(ex, entryId, ex.ToString());
                    context.RecordRecoverableErrorForItem(data);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }

            return true;
        }

        protected override bool ProcessItemMerge(SyncItem destinationItem, SyncItem sourceItem, out string itemDescription)
        {
            itemDescription = destinationItem.Subject;

            SyncRawItem dstItem = destinationItem as SyncRawItem;
            SyncRawItem sourceRawItem = sourceItem as SyncRawItem;
            try
            {
                // The source is passed as the remote side and the destination as the local side.
                // If either is not a SyncRawItem, the merge throws, the error is logged and false
                // is returned.
                Folder.MergeDuplicates(sourceRawItem, dstItem);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
            return true;
        }

        protected override bool ProcessItemUpdate(ItemChange change, SaveChangeContext context, out string itemDescription)
        {
            ItemMetadata item = Metadata.FindItemMetadataById(change.ItemId);
            SyncItem sourceItem = context.ChangeData as SyncItem;
            itemDescription = sourceItem.Subject;
            try
            {
                // The destination is found through its stored entry ID. It is overwritten with the
                // source's properties and read/sent state, saved, and its metadata is moved to the
                // change version.
                SyncRawItem dstItem = (SyncRawItem)GetSyncItemInternal(change.ItemId);

                sourceItem.CopyTo(dstItem);
                dstItem.Save();

                StoreItemMetadata(item, dstItem, change.ChangeVersion);
                dstItem.Dispose();
            }
            catch (Exception e)
            {
                RecoverableErrorData data = new RecoverableErrorData(e, sourceItem.Subject, e.ToString());
                context.RecordRecoverableErrorForItem(data);
            }

            return true;
        }

        public override void WipeDestination()
        {
            try
            {
                // Wipe errors are only logged, so the caller gets no sign that items may remain.
                this.Folder.Wipe();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
    }
}
