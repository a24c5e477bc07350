using System;
using System.Collections.Generic;
using System.Threading;

namespace BrivoRio.SyncManager.Model
{
    /// <summary>
    /// String-keyed cache guarded by a reader-writer lock, allowing many concurrent readers or one
    /// writer.
    /// </summary>
    public sealed class ObjectCache<T> : IDisposable where T : class
    {
        /// <summary>
        ///     The cache
        /// </summary>
        private readonly Dictionary<string, T> cache = new Dictionary<string, T>();

        /// <summary>
        ///     The lock object
        /// </summary>
        private ReaderWriterLockSlim _lock = new ReaderWriterLockSlim();

        /// <summary>
        ///     Finalizes an instance of the ObjectCache class.
        /// </summary>
        ~ObjectCache()
        {
            // From the finalizer nothing is released, because the lock is a managed object.
            Dispose(false);
        }

        /// <summary>
        ///     Adds or updates the specified item to the cache.
        /// </summary>
        /// <param name="id">Item identifier</param>
        /// <param name="item">The item.</param>
        public bool AddOrUpdate(string id, T item)
        {
            _lock.EnterWriteLock();

            try
            {
                // An existing id is overwritten and a new one added, so the only failure left is a
                // null id, which returns false.
                if (cache.ContainsKey(id))
                {
                    cache[id] = item;
                }
                else
                {
                    cache.Add(id, item);
                }
            }
            catch
            {
                return false;
            }
            finally
            {
                _lock.ExitWriteLock();
            }

            return true;
        }

        /// <summary>
        ///     Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        ///     Adds the specified item to the cache.
        /// </summary>
        /// <param name="id">Item identifier</param>
        /// <param name="item">The item.</param>
        public bool TryAdd(string id, T item)
        {
            _lock.EnterWriteLock();
            try
            {
                // Adding a duplicate id leaves the first item in place and returns false.
                cache.Add(id, item);
            }
            catch
            {
                return false;
            }
            finally
            {
                _lock.ExitWriteLock();
            }

            return true;
        }

        /// <summary>
        ///     Tries to get the value from cache using the specified id.
        /// </summary>
        /// <param name="id">The object id.</param>
        /// <param name="item">The item.</param>
        /// <returns>Returns the item value corresponding to the specified id</returns>
        public bool TryGet(string id, out T item)
        {
            _lock.EnterReadLock();
            try
            {
                // A null id throws inside the lock and is reported as not found with a null item.
                return cache.TryGetValue(id, out item);
            }
            catch
            {
                item = default(T);
                return false;
            }
            finally
            {
                _lock.ExitReadLock();
            }
        }

        /// <summary>
        ///     Removes the item with the specified id from the cache.
        /// </summary>
        /// <returns></returns>
        public bool TryRemove(string id)
        {
            _lock.EnterWriteLock();
            try
            {
                return cache.Remove(id);
            }
            catch
            {
                return false;
            }
            finally
            {
                _lock.ExitWriteLock();
            }
        }

        private void Dispose(bool disposing)
        {
            if (!disposing) return;
            // Repeated Dispose calls do nothing once the lock has been released.
            if (_lock == null) return;

            _lock.Dispose();
            _lock = null;
        }
    }
}
