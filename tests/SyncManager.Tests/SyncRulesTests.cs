/*
 * Specifies how single items cross between Outlook and Google Tasks. It covers which items
 * SyncRawItem.IsFiltered drops under a Filter and how SyncTaskItem.CopyTo fills an Outlook task.
 * It also covers how GoogleTasksClient.CreateTask builds a remote task, plus ObjectCache's
 * first-wins add and the SyncTaskItem hash. Items from OutlookItems.New start with subject
 * "Report" and body "Quarterly numbers".
 */
using System;

using BrivoRio.SyncManager.Model;
using BrivoRio.SyncManager.Providers.Google.Tasks;
using BrivoRio.SyncManager.Providers.Outlook;

using Redemption;

using Xunit;

using Task = Google.Apis.Tasks.v1.Data.Task;

namespace SyncManager.Tests
{
    public class SyncRulesTests
    {
        /// <summary>
        /// What Outlook reports for a cleared DueDate or DateCompleted, as the copy tests assert.
        /// </summary>
        private static readonly DateTime NullDate = new DateTime(4501, 1, 1);

        [Fact]
        public void ItemsThatAreNotTasksAreFiltered()
        {
            // Only task items pass: under a default Filter an IPM.Note is filtered and an IPM.Task
            // is not.
            Assert.True(new SyncRawItem(OutlookItems.New("IPM.Note")).IsFiltered(new Filter()));
            Assert.False(new SyncRawItem(OutlookItems.New("IPM.Task")).IsFiltered(new Filter()));
        }

        [Fact]
        public void PrivateTasksAreSyncedOnlyWithSyncPrivate()
        {
            var item = OutlookItems.New("IPM.Task");
            // The test treats Sensitivity 2 as private: such an item is filtered by default and
            // kept once SyncPrivate is set.
            item.Sensitivity = 2;

            Assert.True(new SyncRawItem(item).IsFiltered(new Filter()));
            Assert.False(new SyncRawItem(item).IsFiltered(new Filter { SyncPrivate = true }));
        }

        [Fact]
        public void TasksChangedBeforeTheWindowAreFiltered()
        {
            var recent = new SyncRawItem(OutlookItems.New("IPM.Task"));
            // A never-saved item fails a six-month window but passes DateFrom.All, while a
            // just-saved item passes a three-day window.
            var neverSaved = new SyncRawItem(OutlookItems.New("IPM.Task", save: false));

            Assert.False(recent.IsFiltered(new Filter { DateFrom = DateFrom.Last3Days }));
            Assert.True(neverSaved.IsFiltered(new Filter { DateFrom = DateFrom.Last6Months }));
            Assert.False(neverSaved.IsFiltered(new Filter { DateFrom = DateFrom.All }));
        }

        [Fact]
        public void CategoriesIncludeAndExcludeTasks()
        {
            var item = OutlookItems.New("IPM.Task");
            item.Categories = "Work, Travel";
            var raw = new SyncRawItem(item);

            // Every non-blank include entry must be among the item's categories. Blank and null
            // entries are skipped, so {" ", null, "Work"} passes, while {"Work", "Home"} filters
            // the item because Home is missing.
            Assert.False(raw.IsFiltered(new Filter { IncludesCategories = new[] { " ", null, "Work" } }));
            Assert.True(raw.IsFiltered(new Filter { IncludesCategories = new[] { "Work", "Home" } }));
            // Any excluded category the item has filters it; blank exclude entries are skipped.
            Assert.True(raw.IsFiltered(new Filter { ExcludedCategories = new[] { "Travel" } }));
            Assert.False(raw.IsFiltered(new Filter { ExcludedCategories = new[] { "", "Home" } }));
            // An item without categories is filtered once any include list is set.
            Assert.True(new SyncRawItem(OutlookItems.New("IPM.Task")).IsFiltered(new Filter { IncludesCategories = new[] { "Work" } }));
        }

        [Fact]
        public void RemoteTaskFillsTheOutlookTask()
        {
            var remote = new SyncTaskItem(new Task
            {
                Title = "Call",
                Notes = "About the offer",
                DueRaw = "2026-12-20T00:00:00.000Z",
                Status = "completed",
                CompletedRaw = "2026-12-18T09:30:00.000Z",
                UpdatedRaw = "2026-12-18T09:30:05.000Z"
            });
            var task = (RDOTaskItem)OutlookItems.New("IPM.Task");

            // Title goes to Subject and notes to Body, the raw stamps become UTC dates, and status
            // "completed" sets Complete. Copying onto a non-task item throws ArgumentException.
            remote.CopyTo(new SyncRawItem(task));

            Assert.Equal("Call", task.Subject);
            Assert.Equal("About the offer", task.Body);
            Assert.Equal(new DateTime(2026, 12, 20, 0, 0, 0, DateTimeKind.Utc), task.DueDate);
            Assert.True(task.Complete);
            Assert.Equal(new DateTime(2026, 12, 18, 9, 30, 0, DateTimeKind.Utc), task.DateCompleted);
            Assert.Throws<ArgumentException>(() => remote.CopyTo(new SyncRawItem(OutlookItems.New("IPM.Note"))));
        }

        [Fact]
        public void RemoteTaskWithoutDatesClearsTheOutlookDates()
        {
            // An unparsable DueRaw and no completion stamp leave both dates null on the remote
            // item.
            var remote = new SyncTaskItem(new Task { Title = "Call", Status = "needsAction", DueRaw = "not a date" });
            var task = (RDOTaskItem)OutlookItems.New("IPM.Task");
            task.DueDate = DateTime.Today;
            task.Complete = true;

            // The target had a due date and was complete; the copy resets both dates to NullDate
            // and clears Complete instead of keeping the old values.
            remote.CopyTo(new SyncRawItem(task));

            Assert.Null(remote.DueDate);
            Assert.Null(remote.Completed);
            Assert.Equal(NullDate, task.DueDate);
            Assert.Equal(NullDate, task.DateCompleted);
            Assert.False(task.Complete);
        }

        [Fact]
        public void OutlookTaskCopiedToAnotherLeavesTheSourceAsItWas()
        {
            const int RtfInSync = 0x0E1F000B;
            var source = OutlookItems.New("IPM.Task");
            // Set only on the source, to check that CopyTo leaves it unchanged there and does not
            // carry it to the target.
            source[RtfInSync] = true;
            var target = OutlookItems.New("IPM.Task", save: false);

            new SyncRawItem(source).CopyTo(new SyncRawItem(target));

            Assert.Equal(true, source[RtfInSync]);
            Assert.Equal(false, target[RtfInSync]);
        }

        [Fact]
        public void CacheTakesAnIdOnlyOnce()
        {
            var cache = new ObjectCache<string>();

            // A second TryAdd for the same id returns false and keeps the first value.
            Assert.True(cache.TryAdd("id", "first"));
            Assert.False(cache.TryAdd("id", "second"));
            string value;
            Assert.True(cache.TryGet("id", out value));
            Assert.Equal("first", value);
        }

        [Fact]
        public void HashFollowsTheUpdateStamp()
        {
            // Hash depends on UpdatedRaw: equal stamps hash alike, a one-second difference changes
            // it, and a null stamp throws.
            Func<string, string> hash = updated => new SyncTaskItem(new Task { UpdatedRaw = updated }).Hash;

            Assert.Equal(hash("2026-12-18T09:30:05.000Z"), hash("2026-12-18T09:30:05.000Z"));
            Assert.NotEqual(hash("2026-12-18T09:30:05.000Z"), hash("2026-12-18T09:30:06.000Z"));
            Assert.Throws<ArgumentNullException>(() => hash(null));
        }

        [Fact]
        public void OutlookTaskWithDatesBecomesACompletedRemoteTask()
        {
            var task = (RDOTaskItem)OutlookItems.New("IPM.Task");
            task.DueDate = new DateTime(2026, 12, 20, 10, 0, 0, DateTimeKind.Utc);
            task.DateCompleted = new DateTime(2026, 12, 19, 8, 15, 0, DateTimeKind.Utc);

            // Dates are written as UTC with a trailing Z and no fractional seconds, and a
            // completion date makes the status "completed".
            var remote = GoogleTasksClient.CreateTask(new SyncRawItem(task));

            Assert.Equal("Report", remote.Title);
            Assert.Equal("Quarterly numbers", remote.Notes);
            Assert.Equal("2026-12-20T10:00:00Z", remote.DueRaw);
            Assert.Equal("completed", remote.Status);
            Assert.Equal("2026-12-19T08:15:00Z", remote.CompletedRaw);
        }

        [Fact]
        public void OutlookTaskWithoutDatesBecomesAnOpenRemoteTask()
        {
            // With no dates, DueRaw stays null and CompletedRaw is an empty string, not null. A
            // non-task item throws ArgumentException.
            var remote = GoogleTasksClient.CreateTask(new SyncRawItem(OutlookItems.New("IPM.Task")));

            Assert.Null(remote.DueRaw);
            Assert.Equal("needsAction", remote.Status);
            Assert.Equal(string.Empty, remote.CompletedRaw);
            Assert.Throws<ArgumentException>(() => GoogleTasksClient.CreateTask(new SyncRawItem(OutlookItems.New("IPM.Note"))));
        }
    }
}
