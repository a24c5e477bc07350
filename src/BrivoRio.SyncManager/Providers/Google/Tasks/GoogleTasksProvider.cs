/*
 * Sync provider that applies changes to one Google task list through GoogleTasksClient. Each local
 * sync ID maps to a remote task id stored in the item metadata field "ID". Create, update and
 * delete call the client and then store metadata for the new version. Any exception inside those
 * calls is recorded as a recoverable error for that item instead of ending the session. Local
 * enumeration and wiping are handed to the client.
 */
namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    using System;
    using System.Collections.Generic;
    using BrivoRio.SyncManager.Model;
    using BrivoRio.SyncManager.Providers.Base;
    using BrivoRio.SyncManager.Providers.Outlook;
    using BrivoRio.SyncManager.Storage;

    using Microsoft.Synchronization;
    using Microsoft.Synchronization.MetadataStorage;

    using NLog;

    using global::Google.Apis.Tasks.v1;
    using global::Google.Apis.Tasks.v1.Data;

    using Task = global::Google.Apis.Tasks.v1.Data.Task;

    public sealed class GoogleTasksProvider : SyncProviderBase
    {
        #region Static Fields

        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// The folder Guid acts as both the base provider key and the replica ID. The profile Guid
        /// is passed to the client as its account.
        /// </summary>
        public GoogleTasksProvider(
            Guid profileId,
            Guid folderId,
            string taskList,
            StorageFactory factory,
            string accessToken,
            Filter syncFilter)
            : base(folderId)
        {
            Factory = factory;
            ProfileId = profileId;
            ReplicaId = new SyncId(folderId);
            TaskList = taskList;
            Client = new GoogleTasksClient(taskList, profileId, factory, accessToken);
            // Routes the client's per-task wipe notifications into this provider's progress
            // handler.
            Client.WipeProgress = this.OnWipeProgress;
            SyncFilter = syncFilter;
        }

        #endregion

        #region Public Properties

        public GoogleTasksClient Client { get; private set; }

        public Guid ProfileId { get; private set; }

        /// <summary>
        /// Text used in log messages to identify this replica and its target task list.
        /// </summary>
        public override string Id
        {
            get
            {
                return string.Format("ReplicaId = '{0}'. Target folder = '{1}'", ReplicaId, TaskList);
            }
        }

        public string TaskList { get; private set; }

        #endregion

        #region Public Methods and Operators

        public override void WipeDestination()
        {
            Client.WipeTasks();
        }

        #endregion

        #region Methods

        protected override IEnumerator<SyncItem> GetLocalItemsEnumerator()
        {
            return new GoogleTaskEnumerator(Client);
        }

        /// <summary>
        /// Looks up the remote task id in the metadata and asks the client. Because the client
        /// answers only from its cache, this returns null for tasks not added or updated in this
        /// session.
        /// </summary>
        protected override SyncItem GetSyncItemInternal(SyncId itemId)
        {
            var metadata = Metadata.FindItemMetadataById(itemId);
            return Client.GetTask(metadata.GetStringField("ID"));
        }

        /// <summary>
        /// Does nothing, so no backup is taken for this provider.
        /// </summary>
        protected override void BackupFolder(uint changedItems)
        {
        }

        /// <summary>
        /// Adds the incoming item as a new remote task and creates metadata under the incoming item
        /// ID and creation version. It returns true even when it fails, because the failure is
        /// recorded as a recoverable error for that item.
        /// </summary>
        protected override bool ProcessItemCreate(
            ItemChange change,
            SaveChangeContext context,
            out string itemDescription,
            out SyncItem conflictingItem)
        {
            Log.Debug("Creating item '{0}' in '{1}'",change.ItemId, Id);

            var syncItem = (SyncItem)context.ChangeData;

            itemDescription = syncItem.Subject;
            conflictingItem = null;
            SyncItem remoteItem = null;
            try
            {
                remoteItem = Client.AddItem(syncItem);

                // Store Metadata
                var itemMetadata = Metadata.CreateItemMetadata(change.ItemId, change.CreationVersion);
                // The stored metadata is built from the re-fetched remote item. Its "HASH" is what
                // SyncItem.IsUpdated later compares against the task's current Hash.
                StoreItemMetadata(itemMetadata, remoteItem, change.ChangeVersion);
                Log.Debug("Storing meta for item '{0}'. Hash '{1}'. ChangeVersion '{2}'",
                    change.ItemId, itemMetadata.GetStringField("HASH"), itemMetadata.ChangeVersion);

            }
            catch (Exception e)
            {
                var errorDataCreate = new RecoverableErrorData(e, syncItem.Subject, e.ToString());
                context.RecordRecoverableErrorForItem(errorDataCreate);
            }
            finally
            {
                // The remote item is disposed whether or not the metadata was stored.
                if (remoteItem != null)
                {
                    remoteItem.Dispose();
                }
            }

            return true;
        }

        /// <summary>
        /// Deletes the remote task, then either removes its metadata entirely or keeps a deleted
        /// tombstone at the change version, depending on deleteTombstone.
        /// </summary>
        protected override bool ProcessItemDelete(
            ItemChange change,
            SaveChangeContext context,
            out string entryId,
            bool deleteTombstone = false)
        {
            Log.Debug("Deleting item '{0}' in '{1}'", change.ItemId, Id);

            var metadata = Metadata.FindItemMetadataById(change.ItemId);
            entryId = metadata.GetStringField("ID");

            try
            {
                Client.DeleteTask(entryId);
                // With deleteTombstone set, no trace of the item remains in the metadata store.
                if (deleteTombstone)
                {
                    var metadataList = new List<SyncId> { metadata.GlobalId };
                    Metadata.RemoveItemMetadata(metadataList);
                }
                else
                {
                    // A tombstone is kept, with no item attached, so the deletion can be passed on
                    // to other replicas.
                    metadata.MarkAsDeleted(change.ChangeVersion);
                    StoreItemMetadata(metadata, null, change.ChangeVersion);
                }
            }
            catch (Exception e)
            {
                var errorDataDelete = new RecoverableErrorData(e, entryId, e.ToString());
                context.RecordRecoverableErrorForItem(errorDataDelete);
            }

            return true;
        }

        /// <summary>
        /// Merging is not supported and always throws.
        /// </summary>
        protected override bool ProcessItemMerge(SyncItem losingItem, SyncItem winningItem, out string itemDescription)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Patches the remote task named by the metadata "ID" field from the incoming Outlook item,
        /// then stores the existing metadata again with the refreshed remote copy at the change
        /// version.
        /// </summary>
        protected override bool ProcessItemUpdate(ItemChange change, SaveChangeContext context, out string itemDescription)
        {
            var metadata = Metadata.FindItemMetadataById(change.ItemId);
            var syncItem = (SyncRawItem)context.ChangeData;
            Log.Debug("Updating item '{0}' in '{1}'",change.ItemId, Id);
            itemDescription = syncItem.Subject;
            try
            {
                var idFieldValue = metadata.GetStringField("ID");
                var updatedSyncItem = Client.UpdateItem(idFieldValue, syncItem);
                // update metadata
                StoreItemMetadata(metadata, updatedSyncItem, change.ChangeVersion);
            }
            catch (Exception e)
            {
                var errorDataUpdate = new RecoverableErrorData(e, syncItem.Subject, e.ToString());
                context.RecordRecoverableErrorForItem(errorDataUpdate);
            }

            return true;
        }

        #endregion
    }
}
