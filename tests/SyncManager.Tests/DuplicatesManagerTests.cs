using BrivoRio.SyncManager.DublicateManager;

using JaldaRel.Synchronization.DuplicateManagement;

using Redemption;

using Xunit;

namespace SyncManager.Tests
{
    public class DuplicatesManagerTests
    {
        [Fact]
        public void LogOnGivesTheLocalizedFolderNames()
        {
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var localization = new FTLocalization { BackupFolderName = "Backup", ConflictsFolderName = "Conflicts", DuplicateIssuesName = "Duplicate Issues" };

            var manager = new DuplicatesManager();
            manager.LogOn(session, "DuplicateTests", "", null, false, localization);

            Assert.True(manager.IsLoggedOn);
            Assert.Equal("Backup", DuplicatesManager.GetLocalizedText("", "BackupsFolder"));
            Assert.Equal("Conflicts", DuplicatesManager.GetLocalizedText("", "ConflictsFolder"));
            Assert.Equal("Duplicate Issues", DuplicatesManager.GetLocalizedText("", "DuplicateIssues"));
            Assert.Equal("<----->", DuplicatesManager.GetLocalizedText("", "Inbox"));
        }
    }
}
