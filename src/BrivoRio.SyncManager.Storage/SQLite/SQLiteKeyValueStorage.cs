/*
 * Keeps string values by string id in one SQLite table, in one database file per instance.
 * GetStorage is the only way to build an instance. The constructor turns the given path into a .db
 * file name, opens a connection and creates the table, so the store can be used at once. TryGet
 * and AddOrUpdate share that one connection under one lock. After a write error, AddOrUpdate may
 * delete the file and reopen it through the same InitializeStorage path.
 */
using System;
using System.IO;
using System.Data.SQLite;
using System.Threading;
using NLog;

namespace BrivoRio.SyncManager.Storage.SQLite
{
    public sealed class SQLiteKeyValueStorage : IKeyValueStorage
    {
        static readonly NLog.Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Database file path, with its extension forced to .db; it is kept so the file can be
        /// deleted and reopened when the database is recreated.
        /// </summary>
        private readonly String dataPath;

        /// <summary>
        /// The single open connection; InitializeStorage replaces it on recreation, which is why
        /// reads and writes use it only under thisLock.
        /// </summary>
        private SQLiteConnection dbConnection;

        private readonly object thisLock = new object();

        private SQLiteKeyValueStorage(String dataPath)
        {
            // Example: a path ending in "g1\abc" becomes "g1\abc.db", and one ending in "abc.tmp"
            // also becomes "abc.db".
            this.dataPath = Path.ChangeExtension(dataPath, ".db");
            this.InitializeStorage();
        }

        #region IKeyValueStorage Members

        public void Dispose()
        {

            if (dbConnection != null)
            {
                dbConnection.Close();
                dbConnection.Dispose();
            }
        }

        public bool TryGet(string id, out string value)
        {
            value = null;
            lock (thisLock)
            {

                using (var cmd = this.dbConnection.CreateCommand())
                {
                    cmd.CommandText = @"SELECT [value] FROM [kv] WHERE id = @ID;";
                    cmd.Parameters.AddWithValue("@ID", id);
                    // ExecuteScalar yields null when no row matches the id; DBNull is treated the
                    // same way, and value stays null whenever false is returned.
                    var result = cmd.ExecuteScalar();
                    if (result == null || result == DBNull.Value)
                    {
                        return false;
                    }
                    value = (String)result;
                    return true;

                }
            }
        }

        public bool TryRemove(string id)
        {
            lock (thisLock)
            {
                throw new NotSupportedException();
            }
        }


        /// <summary>
        /// At most two write attempts: on the first SQLiteException the file is deleted and
        /// recreated, then the insert is retried once; a second failure is logged and the loop
        /// exits without throwing, so the value is lost. A busy or locked database is not
        /// corrupted: that error goes to the caller and the file is kept.
        /// </summary>
        public void AddOrUpdate(String id, String value)
        {
            lock (thisLock)
            {

                var tryingToRecreate = false;
                do
                {
                    if (tryingToRecreate)
                    {//recreate database
                        this.InitializeStorage(true);
                    }
                    using (var cmd = new SQLiteCommand())
                    {
                        cmd.Connection = dbConnection;
                        // INSERT OR REPLACE relies on the UNIQUE id column: an existing row with
                        // the same id is deleted and a new row is inserted, so one row per id
                        // remains.
                        cmd.CommandText = @"INSERT OR REPLACE INTO [kv] ([id], [value])
                                            VALUES (@KeyId, @Value);";
                        cmd.Parameters.AddWithValue("@KeyId", id);
                        cmd.Parameters.AddWithValue("@Value", value);
                        try
                        {
                            cmd.ExecuteNonQuery();
                            tryingToRecreate = false;
                            break;
                        }
                        catch (SQLiteException ex) when (ex.ResultCode != SQLiteErrorCode.Busy && ex.ResultCode != SQLiteErrorCode.Locked)
                        {
                            if (tryingToRecreate)
                            {
                                Log.Error("Database {0} is corrupted. Please close sync2 and remove it", this.dataPath);
                            }
                            else
                            {
                                Log.Warn("Database {0} is corrupted, trying to recreate.", this.dataPath);
                            }
                            // The toggle drives the retry. After the first failure it becomes
                            // true, and the loop recreates the file and retries. After a second
                            // failure it becomes false, and the while condition ends the loop.
                            tryingToRecreate = !tryingToRecreate;
                        }
                    }
                } while (tryingToRecreate);
            }
        }

        #endregion

        private void InitializeStorage(bool recreate = false)
        {
            var connectionStringBuilder = new SQLiteConnectionStringBuilder()
            {
                DataSource = this.dataPath
            };
            if (recreate)
            {
                // The old connection is closed before its file is deleted.
                if (dbConnection != null)
                {
                    dbConnection.Close();
                    dbConnection = null;
                    GC.Collect();
                }
                // Up to four delete attempts are made. After each failed attempt it waits 100,
                // 400, 900 and then 1600 ms, about 3 s in all. If the file still exists after
                // that, it is reopened as it is.
                for (int i = 1; i <= 4; i++)
                {
                    if (!File.Exists(connectionStringBuilder.DataSource))
                    {
                        break;
                    }
                    try
                    {
                        File.Delete(connectionStringBuilder.DataSource);
                        break;
                    }
                    catch
                    {
                    }
                    Thread.Sleep(100 * i * i);
                }
            }
            // Opening creates the file when it is missing, so a successful delete leads to a
            // fresh, empty database.
            this.dbConnection = new SQLiteConnection(connectionStringBuilder.ConnectionString);
            this.dbConnection.Open();
            CreateTable();
        }

        private void CreateTable()
        {
            // Both statements run in one transaction so they commit together; IF NOT EXISTS lets
            // an existing file be reopened with its data unchanged.
            var transaction = this.dbConnection.BeginTransaction();
            using (var cmd = this.dbConnection.CreateCommand())
            {
                cmd.Transaction = transaction;
                try
                {
                    cmd.CommandText = @"
CREATE TABLE IF NOT EXISTS [kv] (
[row_id] INTEGER  NOT NULL PRIMARY KEY AUTOINCREMENT,
[id] NVARCHAR(250) UNIQUE NOT NULL,
[value] TEXT  NOT NULL
);";
                    cmd.ExecuteNonQuery();
                    cmd.CommandText = @"
CREATE UNIQUE INDEX IF NOT EXISTS [idx_kv] ON [kv](
[id]  DESC
);";
                    cmd.ExecuteNonQuery();
                    transaction.Commit();
                    return;
                }
                catch (Exception ex)
                {
                    // The error is logged, the transaction is rolled back and the error is
                    // rethrown, so the constructor or the recreation fails with the original
                    // error.
                    Log.Error(ex);
                    transaction.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// The only public way to build an instance; the second argument is used as the database
        /// file path before its extension is set to .db.
        /// </summary>
        public static SQLiteKeyValueStorage GetStorage(String table, String connectionString)
        {
            return new SQLiteKeyValueStorage(connectionString);
        }
    }
}
