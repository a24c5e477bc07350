/*
 * Defines a disposable store of string values keyed by string id, with calls to insert or replace,
 * look up and remove.
 */
using System;

namespace BrivoRio.SyncManager.Storage
{
    public interface IKeyValueStorage : IDisposable
    {
        void AddOrUpdate(String id, String value);

        bool TryGet(String id, out String value);

        bool TryRemove(String id);
    }
}
