// Stand-in for the Microsoft Sync Framework, which no package serves. It is not a sync engine: it has the
// types and members the sync manager calls, what only carries data holds it, and the engine's own work
// (SyncOrchestrator.Synchronize, NotifyingChangeApplier) throws NotSupportedException.
using System;
using System.Collections.Generic;

namespace Microsoft.Synchronization
{
    public enum SyncDirectionOrder { Upload, Download, DownloadAndUpload }

    public enum ConflictResolutionPolicy { ApplicationDefined }

    public enum CollisionConflictResolutionPolicy { ApplicationDefined }

    /// <summary>
    /// Only two of the library's conflict actions are declared, so SourceWins, Merge and
    /// SaveConflict, which the real enum offers, cannot be chosen with this stub.
    /// </summary>
    public enum ConflictResolutionAction { SkipChange, DestinationWins }

    public enum ConstraintConflictResolutionAction { Skip, RenameSource }

    public enum FullEnumerationAction { Full }

    public enum ChangeKind { Deleted, Update, Ghost, UnknownItem }

    public enum SaveChangeAction
    {
        Create,
        UpdateVersionOnly,
        UpdateVersionAndData,
        UpdateVersionAndMergeData,
        DeleteAndStoreTombstone,
        DeleteAndRemoveTombstone,
        ChangeIdUpdateVersionAndMergeData,
        ChangeIdUpdateVersionAndSaveData,
        StoreMergeTombstone
    }

    public enum SyncProviderPosition { Unknown, Local, Remote }

    public enum SessionProgressStage { ChangeEnumeration, ChangeApplication }

    public enum ConstraintConflictReason { Other, Collision, NoParent, Identity }

    /// <summary>
    /// Only a Guid can back an id here, while the library's SyncId can also be built from a byte
    /// array, a string or a ulong, including variable-length ids.
    /// </summary>
    public class SyncId : IComparable<SyncId>
    {
        private readonly Guid id;

        public SyncId(Guid id)
        {
            this.id = id;
        }

        public int CompareTo(SyncId other)
        {
            return id.CompareTo(other.id);
        }

        public override bool Equals(object obj)
        {
            var other = obj as SyncId;
            return other != null && other.id == id;
        }

        public override int GetHashCode()
        {
            return id.GetHashCode();
        }

        public override string ToString()
        {
            return id.ToString();
        }

        public static bool operator ==(SyncId left, SyncId right)
        {
            return ReferenceEquals(left, null) ? ReferenceEquals(right, null) : left.Equals(right);
        }

        public static bool operator !=(SyncId left, SyncId right)
        {
            return !(left == right);
        }

        public static bool operator >(SyncId left, SyncId right)
        {
            return left.CompareTo(right) > 0;
        }

        public static bool operator <(SyncId left, SyncId right)
        {
            return left.CompareTo(right) < 0;
        }
    }

    public class SyncIdFormat
    {
        public bool IsVariableLength { get; set; }

        public ushort Length { get; set; }
    }

    public class SyncIdFormatGroup
    {
        public SyncIdFormatGroup()
        {
            ReplicaIdFormat = new SyncIdFormat();
            ItemIdFormat = new SyncIdFormat();
        }

        public SyncIdFormat ReplicaIdFormat { get; private set; }

        public SyncIdFormat ItemIdFormat { get; private set; }
    }

    public class SyncVersion
    {
        public SyncVersion(uint replicaKey, ulong tickCount)
        {
            ReplicaKey = replicaKey;
            TickCount = tickCount;
        }

        public uint ReplicaKey { get; private set; }

        public ulong TickCount { get; private set; }

        public override string ToString()
        {
            return string.Format("({0},{1})", ReplicaKey, TickCount);
        }
    }

    /// <summary>
    /// Empty in this stub: it records no versions and has no Contains or Combine, unlike the
    /// library's SyncKnowledge, which tracks the versions a replica has seen and answers those
    /// queries.
    /// </summary>
    public class SyncKnowledge
    {
    }

    public class ForgottenKnowledge
    {
    }

    public class SyncSessionContext
    {
    }

    public class SyncSessionStatistics
    {
    }

    /// <summary>
    /// Only the work estimate is held; the library's batch also carries its item changes and can be
    /// enumerated, while this one has no changes at all.
    /// </summary>
    public class ChangeBatch
    {
        public uint BatchWorkEstimate { get; set; }
    }

    public class FullEnumerationChangeBatch
    {
    }

    public class ItemChange
    {
        public ItemChange(SyncIdFormatGroup idFormats, SyncId replicaId, SyncId itemId, ChangeKind changeKind, SyncVersion creationVersion, SyncVersion changeVersion)
        {
            ItemId = itemId;
            ChangeKind = changeKind;
            CreationVersion = creationVersion;
            ChangeVersion = changeVersion;
        }

        public SyncId ItemId { get; private set; }

        public ChangeKind ChangeKind { get; private set; }

        public SyncVersion CreationVersion { get; private set; }

        public SyncVersion ChangeVersion { get; private set; }

        public SyncId MergeTombstoneWinnerId { get; set; }
    }

    public class RecoverableErrorData
    {
        public RecoverableErrorData(Exception exception, string itemDisplayName, string errorDescription)
        {
            Exception = exception;
            ItemDisplayName = itemDisplayName;
            ErrorDescription = errorDescription;
        }

        public Exception Exception { get; private set; }

        public string ItemDisplayName { get; private set; }

        public string ErrorDescription { get; private set; }
    }

    public class SaveChangeContext
    {
        public SaveChangeContext()
        {
            RecoverableErrors = new List<RecoverableErrorData>();
        }

        public object ChangeData { get; set; }

        public ItemChange WinnerChange { get; set; }

        public SyncId ConflictingItemId { get; set; }

        public List<RecoverableErrorData> RecoverableErrors { get; private set; }

        public void RecordRecoverableErrorForItem(RecoverableErrorData errorData)
        {
            RecoverableErrors.Add(errorData);
        }
    }

    public class SaveChangeWithChangeUnitsContext
    {
    }

    public class LoadChangeContext
    {
        public ItemChange ItemChange { get; set; }
    }

    public interface IChangeDataRetriever
    {
        SyncIdFormatGroup IdFormats { get; }

        object LoadChangeData(LoadChangeContext loadChangeContext);
    }

    public interface INotifyingChangeApplierTarget
    {
        SyncIdFormatGroup IdFormats { get; }

        IChangeDataRetriever GetDataRetriever();

        ulong GetNextTickCount();

        void SaveItemChange(SaveChangeAction saveChangeAction, ItemChange change, SaveChangeContext context);

        void SaveChangeWithChangeUnits(ItemChange change, SaveChangeWithChangeUnitsContext context);

        void SaveConflict(ItemChange conflictingChange, object conflictingChangeData, SyncKnowledge conflictingChangeKnowledge);

        void StoreKnowledgeForScope(SyncKnowledge knowledge, ForgottenKnowledge forgottenKnowledge);

        bool TryGetDestinationVersion(ItemChange sourceChange, out ItemChange destinationVersion);
    }

    public interface INotifyingChangeApplierTarget2 : INotifyingChangeApplierTarget
    {
        void SaveConstraintConflict(ItemChange conflictingChange, SyncId conflictingItemId, ConstraintConflictReason reason, object conflictingChangeData, SyncKnowledge conflictingChangeKnowledge, bool temporary);
    }

    public abstract class SyncDataConverter
    {
        public abstract object ConvertDataFromProviderFormat(LoadChangeContext context, object itemData);

        public abstract object ConvertDataToProviderFormat(LoadChangeContext context, object itemData);
    }

    public class SyncProviderConfiguration
    {
        public ConflictResolutionPolicy ConflictResolutionPolicy { get; set; }
    }

    public abstract class SyncProvider
    {
    }

    public abstract class KnowledgeSyncProvider : SyncProvider
    {
        protected KnowledgeSyncProvider()
        {
            Configuration = new SyncProviderConfiguration();
            DestinationCallbacks = new SyncCallbacks();
        }

        public SyncProviderConfiguration Configuration { get; private set; }

        public SyncCallbacks DestinationCallbacks { get; private set; }

        public abstract SyncIdFormatGroup IdFormats { get; }

        public abstract void BeginSession(SyncProviderPosition position, SyncSessionContext syncSessionContext);

        public abstract void EndSession(SyncSessionContext syncSessionContext);

        public abstract ChangeBatch GetChangeBatch(uint batchSize, SyncKnowledge destinationKnowledge, out object changeDataRetriever);

        public abstract FullEnumerationChangeBatch GetFullEnumerationChangeBatch(uint batchSize, SyncId lowerEnumerationBound, SyncKnowledge knowledgeForDataRetrieval, out object changeDataRetriever);

        public abstract void GetSyncBatchParameters(out uint batchSize, out SyncKnowledge knowledge);

        public abstract void ProcessChangeBatch(ConflictResolutionPolicy resolutionPolicy, ChangeBatch sourceChanges, object changeDataRetriever, SyncCallbacks syncCallbacks, SyncSessionStatistics sessionStatistics);

        public abstract void ProcessFullEnumerationChangeBatch(ConflictResolutionPolicy resolutionPolicy, FullEnumerationChangeBatch sourceChanges, object changeDataRetriever, SyncCallbacks syncCallbacks, SyncSessionStatistics sessionStatistics);
    }

    /// <summary>
    /// Nothing in the stub raises these events, because the orchestrator and the change applier
    /// throw; in the library, the engine raises them while a session runs.
    /// </summary>
    public class SyncCallbacks
    {
        public event EventHandler<FullEnumerationNeededEventArgs> FullEnumerationNeeded;

        public event EventHandler<ItemChangeSkippedEventArgs> ItemChangeSkipped;

        public event EventHandler<ItemChangingEventArgs> ItemChanging;

        public event EventHandler<ItemConflictingEventArgs> ItemConflicting;

        public event EventHandler<ItemConstraintEventArgs> ItemConstraint;

        public event EventHandler<SyncStagedProgressEventArgs> ProgressChanged;
    }

    public class FullEnumerationNeededEventArgs : EventArgs
    {
        public FullEnumerationAction Action { get; set; }
    }

    public class ItemChangeSkippedEventArgs : EventArgs
    {
        public SyncProviderPosition ReportingProvider { get; set; }

        public SessionProgressStage Stage { get; set; }

        public ItemChange ItemChange { get; set; }
    }

    public class ItemChangingEventArgs : EventArgs
    {
        public ItemChange Item { get; set; }
    }

    public class ItemConflictingEventArgs : EventArgs
    {
        public object SourceChangeData { get; set; }

        public object DestinationChangeData { get; set; }

        public ConflictResolutionAction ResolutionAction { get; private set; }

        public void SetResolutionAction(ConflictResolutionAction action)
        {
            ResolutionAction = action;
        }
    }

    public class ItemConstraintEventArgs : EventArgs
    {
        public ConstraintConflictResolutionAction ResolutionAction { get; private set; }

        public void SetResolutionAction(ConstraintConflictResolutionAction action)
        {
            ResolutionAction = action;
        }
    }

    public class SyncStagedProgressEventArgs : EventArgs
    {
        public SyncProviderPosition ReportingProvider { get; set; }

        public SessionProgressStage Stage { get; set; }

        public uint CompletedWork { get; set; }

        public uint TotalWork { get; set; }
    }

    public class SyncOrchestrator
    {
        public SyncProvider LocalProvider { get; set; }

        public SyncProvider RemoteProvider { get; set; }

        public SyncDirectionOrder Direction { get; set; }

        public void Synchronize()
        {
            throw Missing.Engine();
        }
    }

    public class NotifyingChangeApplier
    {
        public NotifyingChangeApplier(SyncIdFormatGroup idFormats)
        {
        }

        public void ApplyChanges(ConflictResolutionPolicy resolutionPolicy, CollisionConflictResolutionPolicy collisionConflictResolutionPolicy, ChangeBatch sourceChanges, IChangeDataRetriever changeDataRetriever, IEnumerable<ItemChange> destinationVersions, SyncKnowledge destinationKnowledge, ForgottenKnowledge destinationForgottenKnowledge, INotifyingChangeApplierTarget changeApplierTarget, MemoryConflictLog conflictLog, SyncSessionContext syncSessionContext, SyncCallbacks syncCallbacks)
        {
            throw Missing.Engine();
        }

        public void ApplyFullEnumerationChanges(ConflictResolutionPolicy resolutionPolicy, FullEnumerationChangeBatch sourceChanges, IChangeDataRetriever changeDataRetriever, IEnumerable<ItemChange> destinationVersions, SyncKnowledge destinationKnowledge, ForgottenKnowledge destinationForgottenKnowledge, INotifyingChangeApplierTarget changeApplierTarget, SyncSessionContext syncSessionContext, SyncCallbacks syncCallbacks)
        {
            throw Missing.Engine();
        }
    }

    /// <summary>
    /// Holds the constraint conflicts saved into it.
    /// </summary>
    public class MemoryConflictLog
    {
        private readonly List<ItemChange> conflicts = new List<ItemChange>();

        public MemoryConflictLog(SyncIdFormatGroup idFormats)
        {
        }

        public IEnumerable<ItemChange> Conflicts
        {
            get { return conflicts; }
        }

        public void SaveConstraintConflict(ItemChange conflictingChange, SyncId conflictingItemId, ConstraintConflictReason reason, object conflictingChangeData, SyncKnowledge conflictingChangeKnowledge, bool temporary)
        {
            conflicts.Add(conflictingChange);
        }
    }

    internal static class Missing
    {
        public static NotSupportedException Engine()
        {
            return new NotSupportedException("The Sync Framework is not on this machine");
        }
    }
}
