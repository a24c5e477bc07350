/*
 * Tests Config against the local Tasks server that TasksServerFixture starts. With a token, Config
 * lists the task lists it created and flags the default one. With an empty token, GetKnownFolders
 * returns null, and the raw Google client fails with 401.
 */
using System;
using System.Linq;
using System.Net;

using BrivoRio.SyncManager;
using BrivoRio.SyncManager.Providers.Google.Tasks;

using Google;

using Xunit;

namespace SyncManager.Tests
{
    public class ConfigTests
    {
        [Fact]
        public void CreatedTaskListIsListedWithTheDefaultListFlagged()
        {
            // Started before Config is built, so its requests go to the local server's base URI.
            TasksServerFixture.EnsureStarted();
            var name = "Work " + Guid.NewGuid().ToString("N");

            using (var config = new Config(Guid.NewGuid(), "token", TestPaths.NewFolder()))
            {
                var id = config.CreateTaskList(name);
                // A list named "Default List" comes back flagged IsDefault, while the GUID-named
                // list does not.
                var defaultId = config.CreateTaskList("Default List");

                var folders = config.GetKnownFolders().Value.AvailableFolders;

                var created = folders.Single(f => f.Id == id);
                Assert.Equal(name, created.Name);
                Assert.False(created.IsDefault);
                Assert.True(folders.Single(f => f.Id == defaultId).IsDefault);
            }
        }

        [Fact]
        public void KnownFoldersAreNullWhenTheServerRefusesTheToken()
        {
            TasksServerFixture.EnsureStarted();

            // An empty token: GetKnownFolders yields null instead of throwing.
            using (var config = new Config(Guid.NewGuid(), "", TestPaths.NewFolder()))
            {
                Assert.Null(config.GetKnownFolders());
            }

            // The same refusal seen without Config: the list call surfaces as a GoogleApiException
            // carrying 401 Unauthorized.
            var client = new GoogleTasksClient(null, Guid.NewGuid(), null, "");
            var error = Assert.Throws<GoogleApiException>(() => client.Service.Tasklists.List().Execute());
            Assert.Equal(HttpStatusCode.Unauthorized, error.HttpStatusCode);
        }
    }
}
