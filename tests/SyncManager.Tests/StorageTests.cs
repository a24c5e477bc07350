/*
 * Tests SQLiteStorageFactory. A key-value store keeps its latest values after being closed and
 * reopened under the same group, store and table names. GetMetadaStoragePath creates only the
 * parent directory. TestPaths gives every test its own empty temp root.
 */
using System;
using System.IO;

using BrivoRio.SyncManager.Storage.SQLite;

using Xunit;

namespace SyncManager.Tests
{
    public class StorageTests
    {
        [Fact]
        public void KeyValueStorageKeepsValuesAcrossReopening()
        {
            var root = TestPaths.NewFolder();
            var factory = new SQLiteStorageFactory(root);

            using (var storage = factory.OpenKeyValueStorage("group", "store", "table"))
            {
                storage.AddOrUpdate("first", "one");
                storage.AddOrUpdate("second", "two");

                string value;
                Assert.True(storage.TryGet("first", out value));
                Assert.Equal("one", value);
                Assert.True(storage.TryGet("second", out value));
                Assert.Equal("two", value);

                // Overwrites "first"; the reopened store below must return "three", not "one".
                storage.AddOrUpdate("first", "three");
                Assert.False(storage.TryGet("never stored", out value));
                // Removal is unsupported and throws instead of returning false.
                Assert.Throws<NotSupportedException>(() => storage.TryRemove("first"));
            }

            using (var storage = factory.OpenKeyValueStorage("group", "store", "table"))
            {
                string value;
                Assert.True(storage.TryGet("first", out value));
                Assert.Equal("three", value);
            }
        }

        [Fact]
        public void MetadataPathMakesTheFolderAndNoFile()
        {
            var root = TestPaths.NewFolder();
            var path = new SQLiteStorageFactory(root).GetMetadaStoragePath("group", "replica");

            // The path is root/metadata/group/replica; the directories up to group exist
            // afterwards, but no replica file is created.
            Assert.Equal(Path.Combine(root, "metadata", "group", "replica"), path);
            Assert.True(Directory.Exists(Path.GetDirectoryName(path)));
            Assert.False(File.Exists(path));
        }
    }

    internal static class TestPaths
    {
        /// <summary>
        /// A GUID-named folder under sync-tests in the system temp path; CreateDirectory also
        /// creates sync-tests if it is missing.
        /// </summary>
        public static string NewFolder()
        {
            var folder = Path.Combine(Path.GetTempPath(), "sync-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }
    }
}
