/*
 * Base type for one item taking part in a sync, whatever its store. Concrete items supply a change
 * hash, hidden and filter checks, copying into another item, saving and cleanup. IsUpdated
 * compares the "HASH" field kept in sync metadata against the item's current Hash to decide
 * whether it changed.
 */
namespace BrivoRio.SyncManager.Providers.Base
{
    using System;

    using BrivoRio.SyncManager.Model;

    using Microsoft.Synchronization.MetadataStorage;

    public abstract class SyncItem : IDisposable
    {
        #region Fields

        private bool disposed;

        #endregion

        #region Public Properties

        public virtual string Body { get; set; }

        public virtual string Container { get; set; }

        public abstract string Hash { get; }

        public abstract bool IsHidden { get; }

        public virtual string MessageClass { get; set; }

        public virtual string ProviderId { get; set; }

        public virtual string Subject { get; set; }

        #endregion

        #region Public Methods and Operators

        public virtual bool IsUpdated(ItemMetadata meta)
        {
            // The comparison ignores case, so hashes that differ only in letter case count as
            // unchanged. Any other difference, including a missing stored field, counts as
            // updated.
            return string.Compare(meta.GetStringField("HASH"), this.Hash, StringComparison.OrdinalIgnoreCase) != 0;
        }

        /// <summary>
        /// The disposed flag keeps the two cleanup hooks from running more than once. Unmanaged
        /// cleanup runs before managed cleanup.
        /// </summary>
        public void Dispose()
        {
            if (!this.disposed)
            {
                GC.SuppressFinalize(this);
                DisposeUnmanagedResources();
                DisposeManagedResources();
                disposed = true;
            }
        }

        #endregion

        #region Methods

        public abstract void CopyTo(SyncItem item);

        public abstract void Save();

        public abstract bool IsFiltered(Filter syncFilter);

        protected abstract void DisposeManagedResources();

        protected abstract void DisposeUnmanagedResources();

        #endregion

        #region Destructors

        /// <summary>
        /// The finalizer runs only the unmanaged hook. It does not run after Dispose, because
        /// Dispose suppresses finalization.
        /// </summary>
        ~SyncItem()
        {
            this.DisposeUnmanagedResources();
        }

        #endregion
    }
}
