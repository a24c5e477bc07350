/*
 * Implements INotifyingChangeApplierTarget2 only to satisfy the interface shape. Each of its nine
 * members throws NotSupportedException, including the IdFormats getter. Any change applier given
 * this target therefore fails on the first member it touches. Save, conflict and knowledge
 * handling for real sessions has to come from another target.
 */
namespace BrivoRio.SyncManager.Providers.Base
{
    using System;

    using Microsoft.Synchronization;

    public class SyncChangeApplier : INotifyingChangeApplierTarget2
    {
        public SyncIdFormatGroup IdFormats
        {
            get
            {
                throw new NotSupportedException();
            }
        }

        public IChangeDataRetriever GetDataRetriever()
        {
            throw new NotSupportedException();
        }

        public ulong GetNextTickCount()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Change-unit saves are not handled here. A session that sends change-unit changes gets
        /// NotSupportedException.
        /// </summary>
        public void SaveChangeWithChangeUnits(ItemChange change, SaveChangeWithChangeUnitsContext context)
        {
            throw new NotSupportedException();
        }

        public void SaveConflict(
            ItemChange conflictingChange,
            object conflictingChangeData,
            SyncKnowledge conflictingChangeKnowledge)
        {
            throw new NotSupportedException();
        }

        public void SaveConstraintConflict(
            ItemChange conflictingChange,
            SyncId conflictingItemId,
            ConstraintConflictReason reason,
            object conflictingChangeData,
            SyncKnowledge conflictingChangeKnowledge,
            bool temporary)
        {
            throw new NotSupportedException();
        }

        public void SaveItemChange(SaveChangeAction saveChangeAction, ItemChange change, SaveChangeContext context)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Knowledge is never stored through this type, so progress is not recorded when this
        /// object is the target.
        /// </summary>
        public void StoreKnowledgeForScope(SyncKnowledge knowledge, ForgottenKnowledge forgottenKnowledge)
        {
            throw new NotSupportedException();
        }

        public bool TryGetDestinationVersion(ItemChange sourceChange, out ItemChange destinationVersion)
        {
            throw new NotSupportedException();
        }
    }
}
