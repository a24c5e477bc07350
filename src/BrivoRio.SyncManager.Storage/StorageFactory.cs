/*
 * Maps a group and an id to paths under a base folder and creates the directories they need.
 * Building the store itself is left to a subclass through _OpenKeyValueStorage.
 */
using System;
using System.IO;
using NLog;

namespace BrivoRio.SyncManager.Storage
{
    public abstract class StorageFactory
    {
        static readonly NLog.Logger Log = LogManager.GetCurrentClassLogger();

        protected abstract IKeyValueStorage _OpenKeyValueStorage(string table, string connectionString);

        protected StorageFactory(string baseDir)
        {
            this.BaseDir = baseDir;
        }
        protected string BaseDir { get; set; }
        /// <summary>
        /// Example: BaseDir "base", group "g1", id "x" gives "base\metadata\g1\x"; a null or empty
        /// group drops that level. Only the folder is created, not the file.
        /// </summary>
        public virtual String GetMetadaStoragePath(String group, String id)
        {
            var folder = Path.Combine(BaseDir, "metadata");
            if (!String.IsNullOrEmpty(group))
            {
                folder = Path.Combine(folder, group);
            }
            if (!Directory.Exists(folder))
            {
                Log.Info("Creating directory {0}", folder);
                Directory.CreateDirectory(folder);
            }
            return Path.Combine(folder, id);
        }

        /// <summary>
        /// Unlike the metadata path, this path has no metadata level: group "g1" and id "x" give
        /// "base\g1\x". That path is passed on as the connection string, with table forwarded
        /// unchanged.
        /// </summary>
        public virtual IKeyValueStorage OpenKeyValueStorage(String group, String id, String table)
        {
            Log.Debug("Opening KeyValueStorage is called group = '{0}', id = '{1}', table = '{2}'", group, id, table);
            var folder = BaseDir;
            if (!String.IsNullOrEmpty(group))
            {
                folder = Path.Combine(BaseDir, group);
            }
            if (!Directory.Exists(folder))
            {
                Log.Debug("Creating directory {0}", folder);
                Directory.CreateDirectory(folder);
            }
            return this._OpenKeyValueStorage(table, Path.Combine(folder, id));
        }


    }
}
