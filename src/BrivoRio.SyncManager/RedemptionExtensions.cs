/*
 * Extension methods on a Redemption session that find the default store, a default folder in that
 * store, or a folder given by store and entry IDs. Each method releases, in finally blocks, every
 * COM wrapper it obtains except the one it returns. Those releases therefore also happen on early
 * return or exception, and the caller owns the returned object. Failures are logged through NLog:
 * GetDefaultFolder swallows them and returns null, while the other two rethrow.
 */
using System;
using System.Runtime.InteropServices;

using NLog;

using Redemption;

namespace BrivoRio.SyncManager
{
    public static class RedemptionExtensions
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public static IRDOFolder GetDefaultFolder(this IRDOSession session, rdoDefaultFolders folder)
        {
            IRDOStore defaultStore = null;

            try
            {
                // When no store is flagged Default, the store here is null, so the next call
                // throws, the exception is logged, and the method returns null.
                defaultStore = session.GetDefaultStore();
                return defaultStore.GetDefaultFolder(folder);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                if (defaultStore != null)
                {
                    Marshal.ReleaseComObject(defaultStore);
                }
            }

            return null;
        }

        public static IRDOStore GetDefaultStore(this IRDOSession session)
        {
            var stores = session.Stores;
            IRDOStore store = null;

            try
            {
                // Redemption collections are indexed from 1, so the loop runs from 1 to Count
                // inclusive. Stores that are not the default are released as soon as they are
                // checked, while the match is kept unreleased for the caller.
                for (int i = 1; i <= stores.Count; i++)
                {
                    IRDOStore current = stores.Item(i);
                    if (current.Default)
                    {
                        store = current;
                        break;
                    }

                    Marshal.ReleaseComObject(current);
                }


                return store;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
            finally
            {
                if (stores != null)
                {
                    Marshal.ReleaseComObject(stores);
                }
            }
        }

        public static RDOFolder GetFolder(this IRDOSession session, SyncFolder folder)
        {
            try
            {
                IRDOStores stores = null;

                try
                {
                    stores = session.Stores;

                    for (int i = 1; i <= stores.Count; i++)
                    {
                        RDOStore rdoStore = stores[i];

                        try
                        {
                            // CompareEntryIDs is used instead of string equality because different
                            // entry ID strings can refer to the same store.
                            if (session.CompareEntryIDs(rdoStore.EntryID, folder.StoreId))
                            {
                                IRDOStore store = null;

                                try
                                {
                                    // The matching store is unwrapped so the folder can be opened
                                    // by EntryId. The folder is returned while the nested finally
                                    // blocks release the unwrapped store, the raw store and the
                                    // collection.
                                    store = stores.UnwrapStore(rdoStore);

                                    return store.GetFolderFromID(folder.EntryId);
                                }
                                finally
                                {
                                    if (store != null)
                                    {
                                        Marshal.ReleaseComObject(store);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            if (rdoStore != null)
                            {
                                Marshal.ReleaseComObject(rdoStore);
                            }
                        }
                    }
                }
                finally
                {
                    if (stores != null)
                    {
                        Marshal.ReleaseComObject(stores);
                    }
                }

                // Reached only when no store matched; the outer catch logs this and rethrows it
                // like any other failure.
                throw new ArgumentException("Folder not found");
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
    }
}
