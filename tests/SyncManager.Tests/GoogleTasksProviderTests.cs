/*
 * Exercises the remote half of a sync against the local Tasks server. It creates a fresh task list
 * through Config and builds a GoogleTasksProvider on it, with SQLite storage in a temp folder. It
 * then uses provider.Client to add, fetch, update and delete tasks, and finally calls
 * WipeDestination to empty the list. Outlook items come from OutlookItems.New and are wrapped in
 * SyncRawItem for each call.
 */
using System;
using System.Linq;

using BrivoRio.SyncManager;
using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Providers.Google.Tasks;
using BrivoRio.SyncManager.Providers.Outlook;
using BrivoRio.SyncManager.Storage.SQLite;

using Google;

using Redemption;

using Xunit;

namespace SyncManager.Tests
{
    public class GoogleTasksProviderTests
    {
        [Fact]
        public void RemoteHalfOfASyncAddsUpdatesDeletesAndWipesTasks()
        {
            TasksServerFixture.EnsureStarted();
            string taskList;
            // Config is disposed as soon as the list exists; only the list id is used afterwards.
            using (var config = new Config(Guid.NewGuid(), "token", TestPaths.NewFolder()))
            {
                taskList = config.CreateTaskList("Synced " + Guid.NewGuid().ToString("N"));
            }
            var provider = new GoogleTasksProvider(Guid.NewGuid(), Guid.NewGuid(), taskList,
                new SQLiteStorageFactory(TestPaths.NewFolder()), "token", new Filter());
            var client = provider.Client;

            // One task has no due date and one is due 2026-12-20 UTC, so the fetch checks both a
            // null and a set DueDate.
            var plain = client.AddItem(new SyncRawItem(OutlookItems.New("IPM.Task")));
            var dated = (RDOTaskItem)OutlookItems.New("IPM.Task");
            dated.DueDate = new DateTime(2026, 12, 20, 0, 0, 0, DateTimeKind.Utc);
            dated.Save();
            var added = client.AddItem(new SyncRawItem(dated));

            var fetched = client.FetchTasks().Cast<SyncTaskItem>().ToDictionary(t => t.ProviderId);
            Assert.Equal(new[] { plain.ProviderId, added.ProviderId }.OrderBy(id => id), fetched.Keys.OrderBy(id => id));
            Assert.Null(fetched[plain.ProviderId].DueDate);
            Assert.Equal(dated.DueDate, fetched[added.ProviderId].DueDate);
            // GetTask hands back the same instance AddItem returned, and null for an id that was
            // never added.
            Assert.Same(added, client.GetTask(added.ProviderId));
            Assert.Null(client.GetTask("never-added"));

            dated.Complete = true;
            dated.DateCompleted = new DateTime(2026, 12, 19, 8, 15, 0, DateTimeKind.Utc);
            // A DueDate of 4501-01-01 reads as no date in Outlook, so the update carries the
            // completion time but no due date.
            dated.DueDate = new DateTime(4501, 1, 1);
            dated.Save();
            var updated = (SyncTaskItem)client.UpdateItem(added.ProviderId, new SyncRawItem(dated));
            Assert.Equal(dated.DateCompleted, updated.Completed);
            Assert.Null(updated.DueDate);

            client.DeleteTask(added.ProviderId);
            Assert.Equal(new[] { plain.ProviderId }, client.FetchTasks().Select(t => t.ProviderId));
            // Deleting an unknown id throws from the API, whereas GetTask on an unknown id returns
            // null.
            Assert.Throws<GoogleApiException>(() => client.DeleteTask("never-added"));

            // A third task is added so two remain; the wipe raises FolderWipeProgress once per
            // task, giving 2.
            client.AddItem(new SyncRawItem(OutlookItems.New("IPM.Task")));
            var wipeProgress = 0;
            provider.FolderWipeProgress += (sender, e) => wipeProgress++;
            provider.WipeDestination();
            Assert.Equal(2, wipeProgress);
            Assert.Empty(client.FetchTasks());
        }
    }
}
