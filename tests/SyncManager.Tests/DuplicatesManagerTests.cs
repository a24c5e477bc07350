/*
 * Drives DuplicatesManager on a logged-on Redemption session. After LogOn with an FTLocalization,
 * GetLocalizedText answers with the names that were supplied. ProceedDuplicates keeps or deletes
 * items in a fresh Tasks subfolder according to the selection passed in. An item counts as kept
 * while its EntryID is still found among the folder's Items.
 */
using System.Linq;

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
            // The names checked below are the ones handed to LogOn in this FTLocalization; the
            // static lookup is called with an empty first argument.
            manager.LogOn(session, "DuplicateTests", "", null, false, localization);

            Assert.True(manager.IsLoggedOn);
            Assert.Equal("Backup", DuplicatesManager.GetLocalizedText("", "BackupsFolder"));
            Assert.Equal("Conflicts", DuplicatesManager.GetLocalizedText("", "ConflictsFolder"));
            Assert.Equal("Duplicate Issues", DuplicatesManager.GetLocalizedText("", "DuplicateIssues"));
            // A key with no supplied text gives the placeholder "<----->", not null and not the
            // key itself.
            Assert.Equal("<----->", DuplicatesManager.GetLocalizedText("", "Inbox"));
        }

        [Fact]
        public void UserChoiceDecidesWhichOfTwoDifferentItemsStays()
        {
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var folder = session.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Folders.Add("Duplicates " + System.Guid.NewGuid().ToString("N"));
            // Creates and saves an item of the given message class and body. Every item has the
            // subject "Call", so each pair differs only in body.
            System.Func<string, string, RDOMail> item = (messageClass, body) =>
            {
                var mail = folder.Items.Add(messageClass);
                mail.Subject = "Call";
                mail.Body = body;
                mail.Save();
                return mail;
            };
            System.Func<RDOMail, bool> kept = mail => folder.Items.Cast<RDOMail>().Any(i => i.EntryID == mail.EntryID);
            var manager = new DuplicatesManager();
            manager.LogOn(session, "DuplicateTests", "", null, false, new FTLocalization { BackupFolderName = "Backup", ConflictsFolderName = "Conflicts", DuplicateIssuesName = "Duplicate Issues" });

            var note = item("IPM.StickyNote", "Milk");
            var otherNote = item("IPM.StickyNote", "Bread");
            // Two sticky notes with different bodies under UsrKeepBothItems: the return equals
            // that selection as a short, and both notes remain.
            Assert.Equal((short)EUsrSelection.UsrKeepBothItems, manager.ProceedDuplicates(note, new[] { otherNote }, EUsrSelection.UsrKeepBothItems));
            Assert.True(kept(note) && kept(otherNote));

            var received = item("IPM.Task", "New notes");
            var existing = item("IPM.Task", "Old notes");
            // UsrLeaveReceivedItem keeps the first argument and deletes the item in the array; the
            // call returns 4.
            Assert.Equal(4, manager.ProceedDuplicates(received, new[] { existing }, EUsrSelection.UsrLeaveReceivedItem));
            Assert.True(kept(received));
            Assert.False(kept(existing));

            // older is saved before newer, so under UsrLeaveNewerItem the later-saved item
            // survives and the return is 8.
            var older = item("IPM.Task", "Old notes");
            var newer = item("IPM.Task", "New notes");
            Assert.Equal(8, manager.ProceedDuplicates(newer, new[] { older }, EUsrSelection.UsrLeaveNewerItem));
            Assert.True(kept(newer));
            Assert.False(kept(older));
        }
    }
}
