/*
 * A concrete factory whose open step builds a SQLite-backed store on the path the base class
 * computes.
 */
using System;
using NLog;
namespace BrivoRio.SyncManager.Storage.SQLite
{
    public class SQLiteStorageFactory:StorageFactory
    {
        static readonly NLog.Logger Log = LogManager.GetCurrentClassLogger();

        public SQLiteStorageFactory(string dataFolder)
            :base(dataFolder)
        {
        }
        /// <summary>
        /// Errors from opening the file or creating the table are logged here and then rethrown
        /// unchanged to the caller.
        /// </summary>
        protected override IKeyValueStorage _OpenKeyValueStorage(string table, string connectionString)
        {
            try
            {
                return SQLiteKeyValueStorage.GetStorage(table, connectionString);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
    }
}
