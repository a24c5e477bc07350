/*
 * Holds a profile id, an access token and a SQLite storage factory rooted at the given directory,
 * and uses them to read Google Tasks provider info and to create task lists. Each of the two
 * queries builds a fresh GoogleTasksClient over the same stored values, so no client state carries
 * over from one call to the next.
 */
using System;

using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Providers.Google.Tasks;
using BrivoRio.SyncManager.Providers.Google;
using BrivoRio.SyncManager.Storage;
using BrivoRio.SyncManager.Storage.SQLite;

namespace BrivoRio.SyncManager
{
    public sealed class Config : IDisposable
    {
        private readonly StorageFactory storageFactory;
        private readonly string accessToken;

        private readonly Guid profileId;

        public Config(Guid profileId, string accessToken, string root)
        {
            this.profileId = profileId;
            this.accessToken = accessToken;
            // The factory is created once here and shared by every client this instance builds.
            this.storageFactory = new SQLiteStorageFactory(root);
        }

        #region IDisposable Members

        ~Config()
        {
            Dispose(false);
        }

        public ProviderInfo? GetKnownFolders()
        {
            // A null first argument is passed on both calls, and the nullable return means
            // provider info can come back empty.
            var provider = new GoogleTasksClient(null, profileId, storageFactory, accessToken);
            return provider.GetProviderInfo();
        }

        public string CreateTaskList(string name)
        {
            var provider = new GoogleTasksClient(null, profileId, storageFactory, accessToken);
            return provider.CreateTaskList(name);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        private void Dispose(bool disposing)
        {
        }
    }
}
