// Stand-in for the metadata storage of the Microsoft Sync Framework (see Synchronization.cs). The SQL
// metadata store is the engine's own work: opening or creating one throws NotSupportedException, so no
// replica or item metadata exists here; those types only declare what the sync manager calls.
using System;
using System.Collections.Generic;

namespace Microsoft.Synchronization.MetadataStorage
{
    public class ReplicaMetadataNotFoundException : Exception
    {
    }

    public class FieldSchema
    {
        public FieldSchema(string name, Type type, uint maxLength)
        {
            Name = name;
            Type = type;
            MaxLength = maxLength;
        }

        public string Name { get; private set; }

        public Type Type { get; private set; }

        public uint MaxLength { get; private set; }
    }

    public class IndexSchema
    {
        public IndexSchema(string[] fieldNames, bool isUnique)
        {
            FieldNames = fieldNames;
            IsUnique = isUnique;
        }

        public string[] FieldNames { get; private set; }

        public bool IsUnique { get; private set; }
    }

    public abstract class SqlMetadataStore : IDisposable
    {
        /// <summary>
        /// The call throws before filename is used, so no database file is created at that path or
        /// checked there, unlike the library, which creates the metadata store's file at the given
        /// path.
        /// </summary>
        public static SqlMetadataStore CreateStore(string filename)
        {
            throw Missing.Engine();
        }

        public static SqlMetadataStore OpenStore(string filename)
        {
            throw Missing.Engine();
        }

        public abstract void BeginTransaction();

        public abstract void CommitTransaction();

        public abstract void RollbackTransaction();

        /// <summary>
        /// In the library, a replica with no stored metadata makes this call throw
        /// ReplicaMetadataNotFoundException; nothing in this stub ever throws that exception.
        /// </summary>
        public abstract ReplicaMetadata GetReplicaMetadata(SyncIdFormatGroup idFormats, SyncId replicaId);

        public abstract ReplicaMetadata InitializeReplicaMetadata(SyncIdFormatGroup idFormats, SyncId replicaId, IEnumerable<FieldSchema> customItemFieldSchemas, IEnumerable<IndexSchema> customIndexedFieldSchemas);

        public abstract void Dispose();
    }

    public abstract class ReplicaMetadata
    {
        public abstract DeleteDetector DeleteDetector { get; }

        public abstract ItemMetadata CreateItemMetadata(SyncId globalId, SyncVersion creationVersion);

        public abstract ItemMetadata FindItemMetadataById(SyncId globalId);

        public abstract ItemMetadata FindItemMetadataByUniqueIndexedField(string fieldName, object fieldValue);

        public abstract void SaveItemMetadata(ItemMetadata item);

        public abstract void RemoveItemMetadata(IEnumerable<SyncId> globalIds);

        public abstract ulong GetNextTickCount();

        public abstract SyncKnowledge GetKnowledge();

        public abstract void SetKnowledge(SyncKnowledge knowledge);

        public abstract ForgottenKnowledge GetForgottenKnowledge();

        public abstract void SetForgottenKnowledge(ForgottenKnowledge forgottenKnowledge);

        public abstract void SaveReplicaMetadata();

        public abstract ChangeBatch GetChangeBatch(uint batchSize, SyncKnowledge destinationKnowledge);

        public abstract FullEnumerationChangeBatch GetFullEnumerationChangeBatch(uint batchSize, SyncId lowerEnumerationBound, SyncKnowledge knowledgeForDataRetrieval);

        public abstract IEnumerable<ItemChange> GetLocalVersions(ChangeBatch sourceChanges);

        public abstract IEnumerable<ItemChange> GetFullEnumerationLocalVersions(FullEnumerationChangeBatch sourceChanges);
    }

    public abstract class DeleteDetector
    {
        public abstract void MarkAllItemsUnreported();

        public abstract void ReportLiveItemById(SyncId globalId);

        public abstract IEnumerable<ItemMetadata> FindUnreportedItems();
    }

    public abstract class ItemMetadata
    {
        public abstract SyncId GlobalId { get; }

        public abstract SyncVersion ChangeVersion { get; set; }

        public abstract SyncVersion CreationVersion { get; }

        public abstract bool IsDeleted { get; }

        public abstract string GetStringField(string name);

        public abstract void SetCustomField(string name, string value);

        public abstract void MarkAsDeleted(SyncVersion changeVersion);

        public abstract void SetMergeWinnerIdOnDeletedItem(SyncId mergeWinnerId);

        public abstract SyncId GetMergeWinnerId();
    }
}
