/*
 * Wraps one Google Tasks API Task as a SyncItem. It reads subject, notes, dates, completion state
 * and hidden flag from the task, and its Hash comes from the server's update time. CopyTo writes
 * these values into an Outlook RDOTaskItem. Missing dates become the 4501-01-01 sentinel there,
 * the same value GoogleTasksClient treats as no date.
 */
namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    using System;
    using System.Globalization;

    using BrivoRio.SyncManager.Model;
    using BrivoRio.SyncManager.Providers.Base;
    using BrivoRio.SyncManager.Providers.Outlook;

    using Redemption;

    using Task = global::Google.Apis.Tasks.v1.Data.Task;

    public sealed class SyncTaskItem : SyncItem
    {
        #region Static Fields

        /// <summary>
        /// Written to Outlook date fields when the Google task has no date.
        /// </summary>
        private static readonly DateTime NullDate = new DateTime(4501, 1, 1);

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// The item snapshots the id, title, notes and raw update time at construction. Later
        /// changes to the same Task object are not reflected in these properties.
        /// </summary>
        public SyncTaskItem(Task task)
        {
            this.Task = task;
            this.ProviderId = task.Id;
            Subject = task.Title;
            Body = task.Notes;
            this.Updated = task.UpdatedRaw;
        }

        #endregion

        #region Public Properties

        public string Updated { get; private set; }

        public override bool IsHidden
        {
            get
            {
                return this.Task.Hidden ?? false;
            }
        }

        /// <summary>
        /// Parses the raw completion text with the current culture. A value ending in Z is parsed
        /// with Kind Local, and ToUniversalTime turns it back into the UTC instant. A value with no
        /// offset is returned as Unspecified. Empty or unparseable text gives null.
        /// </summary>
        public DateTime? Completed
        {
            get
            {
                if (!string.IsNullOrEmpty(Task.CompletedRaw))
                {
                    DateTime outputDateTime;
                    if (DateTime.TryParse(Task.CompletedRaw, out outputDateTime))
                    {
                        if (outputDateTime.Kind == DateTimeKind.Local)
                        {
                            return outputDateTime.ToUniversalTime();
                        }
                        return outputDateTime;
                    }
                }
                return null;
            }
        }

        public DateTime? DueDate
        {
            get
            {
                if (!string.IsNullOrEmpty(Task.DueRaw))
                {
                    DateTime outputDateTime;
                    if (DateTime.TryParse(Task.DueRaw, out outputDateTime))
                    {
                        if (outputDateTime.Kind == DateTimeKind.Local)
                        {
                            return outputDateTime.ToUniversalTime();
                        }
                        return outputDateTime;
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// The ticks of the parsed update time as a decimal string, so the hash changes whenever
        /// the server's update timestamp changes. It throws if UpdatedRaw is null or cannot be
        /// parsed.
        /// </summary>
        public override string Hash
        {
            get
            {
                return Convert.ToString(DateTime.Parse(this.Task.UpdatedRaw).Ticks);
            }
        }

        public bool IsCompleted
        {
            get
            {
                // Completion follows only the status text, compared without regard to case. It
                // does not depend on the completion time.
                return string.Compare(this.Task.Status, "completed", true, CultureInfo.InvariantCulture) == 0;
            }
        }

        public override string MessageClass
        {
            get
            {
                // The getter always returns the Outlook task class. An assignment goes to the
                // inherited setter and has no effect on what is read back.
                return "IPM.Task";
            }
        }

        public Task Task { get; private set; }

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// Throws ArgumentException unless the target is a SyncRawItem wrapping an RDOTaskItem.
        /// Only subject, body, due date, completion flag and completion date are copied.
        /// </summary>
        public override void CopyTo(SyncItem item)
        {
            var rawItem = item as SyncRawItem;
            if (!(item is SyncRawItem))
            {
                throw new ArgumentException("Item should be SyncRawItem");
            }

            var destinationItem = rawItem.RdoItem as RDOTaskItem;
            if (destinationItem == null)
            {
                throw new ArgumentException("RDOTaskItem expected", "item");
            }

            destinationItem.Subject = Subject;
            destinationItem.Body = Body;
            // A missing due date or completion date is written as the sentinel, which
            // GoogleTasksClient.CreateTask reads back as unset.
            destinationItem.DueDate = DueDate ?? NullDate;
            destinationItem.Complete = IsCompleted;
            destinationItem.DateCompleted = Completed ?? NullDate;
        }

        public override void Save()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Always returns false, so the filter never excludes a task.
        /// </summary>
        public override bool IsFiltered(Filter taskFilter)
        {
            return false;
        }

        protected override void DisposeManagedResources()
        {
        }

        protected override void DisposeUnmanagedResources()
        {
        }

        #endregion
    }
}
