/*
 * Wraps the Google Tasks API for one task list. It lists the available lists, converts local task
 * items into API Task objects, and inserts, patches, deletes, lists and wipes tasks. Single-task
 * calls go through RetryAgent. After each successful insert or patch, the task is fetched again
 * and the fresh copy is stored in taskCache. GetTask reads only from that cache, so it can return
 * only tasks this instance added or updated since it was created. Listing and wiping page through
 * the list with PageToken and skip tasks that have no title, notes or due date.
 */
namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;

    using BrivoRio.SyncManager.Authorization;
    using BrivoRio.SyncManager.Model;
    using BrivoRio.SyncManager.Providers.Base;
    using BrivoRio.SyncManager.Providers.Outlook;
    using BrivoRio.SyncManager.Storage;

    using global::Google.Apis.Requests;
    using global::Google.Apis.Services;
    using global::Google.Apis.Tasks.v1;
    using global::Google.Apis.Tasks.v1.Data;

    using NLog;

    using Redemption;

    using Task = global::Google.Apis.Tasks.v1.Data.Task;

    public class GoogleTasksClient : IProviderAdmin
    {
        /// <summary>
        /// Runs a call up to three times. After each failure it sleeps 1, 4 and then 10 seconds, so
        /// a call that fails every time waits 15 seconds in total. It then rethrows the last
        /// exception. The first success returns straight away.
        /// </summary>
        private static class RetryAgent 
        {
            public static TResult ExecuteAction<TResult>(Func<TResult> action)
            {
                Exception error = null;
                var delay = new[] { 1, 4, 10 };
                var attempt = 0;
                while (attempt < 3)
                {
                    try
                    {
                        return action();
                    }
                    catch (Exception ex)
                    {
                        error = ex;
                        Thread.Sleep(TimeSpan.FromSeconds(delay[attempt]));
                    }
                    attempt ++;
                }

                throw error;
            }

            /// <summary>
            /// Overload for void calls: it wraps the action in a function that returns null so both
            /// overloads share the same retry loop.
            /// </summary>
            public static void ExecuteAction(Action action)
            {
                ExecuteAction<object>(
                                      () =>
                                          {
                                              action();
                                              return null;
                                          });
            }
        }
        #region Static Fields

        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Marks "no date" for the Redemption task fields. Dates are compared with it by year only,
        /// so any date in that year is treated as missing.
        /// </summary>
        private static readonly DateTime NullDate = new DateTime(4501, 1, 1);

        #endregion

        #region Fields

        private readonly string account;

        /// <summary>
        /// Holds the latest server copy of each task, keyed by Google task id. AddItem and
        /// UpdateItem fill it, DeleteTask removes entries, and GetTask reads it.
        /// </summary>
        private readonly ObjectCache<SyncTaskItem> taskCache = new ObjectCache<SyncTaskItem>();

        private readonly string taskListId;

        /// <summary>
        /// Optional callback invoked once for each non-empty task that WipeTasks is about to
        /// delete. GoogleTasksProvider sets it to its own handler.
        /// </summary>
        public Action<FolderWipeProgressArgs.Progress> WipeProgress;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Builds the TasksService from a bearer access token. A construction failure is logged
        /// before it is thrown again.
        /// </summary>
        public GoogleTasksClient(string taskListId, Guid account, StorageFactory factory, string accessToken)
        {
            this.account = account.ToString();
            this.taskListId = taskListId;
            try
            {
                this.Service = new TasksService(
                    new BaseClientService.Initializer() { HttpClientInitializer = new SimpleHttpInitializer(accessToken), ApplicationName = "Sync2", });
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw ex;
            }
        }

        #endregion

        #region Public Properties

        public TasksService Service { get; private set; }

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// Returns null when the task lists cannot be read. Otherwise it returns every list as a
        /// folder.
        /// </summary>
        public ProviderInfo? GetProviderInfo()
        {
            var availableFolders = this.GetAvailableFolders();
            if (availableFolders == null)
            {
                return null;
            }

            return new ProviderInfo { AvailableFolders = availableFolders.ToArray() };
        }

        #endregion

        #region Methods

        private IEnumerable<ProviderFolder> GetAvailableFolders()
        {
            IList<TaskList> taskListResult = null;
            // Any exception from the list call is swallowed, which leaves the result null. A
            // service failure and an account with no lists both end in the same null return.
            try
            {
                taskListResult = this.Service.Tasklists.List().Execute().Items;
            }
            catch
            {
            }

            if (taskListResult == null)
            {
                Log.Debug("No TaskLists found");
                return null;
            }

            // Only a list titled exactly "Default List" is flagged as the default folder. The
            // match is case-sensitive.
            return
                taskListResult.Select(
                    taskList =>
                    new ProviderFolder
                        {
                            Id = taskList.Id, 
                            Name = taskList.Title, 
                            IsDefault = taskList.Title == "Default List"
                        });
        }

        /// <summary>
        /// Builds an API task from a Google-side item. Dates are set only when present, so a task
        /// without a Completed value keeps whatever status the server assigns.
        /// </summary>
        public static Task CreateTask(SyncTaskItem sourceItem)
        {
            if (sourceItem == null)
            {
                throw new ArgumentNullException("sourceItem");
            }

            var task = new Task
                           {
                               Title = sourceItem.Subject
                               , 
                               Notes = sourceItem.Body
                           };
            if (sourceItem.DueDate.HasValue)
            {
                // The date is serialized as an XML date-time in UTC. A Local value is converted to
                // UTC first.
                task.DueRaw = System.Xml.XmlConvert.ToString(sourceItem.DueDate.Value, System.Xml.XmlDateTimeSerializationMode.Utc);
            }

            if (sourceItem.Completed.HasValue)
            {
                task.Status = "completed";
                task.CompletedRaw = System.Xml.XmlConvert.ToString(sourceItem.Completed.Value, System.Xml.XmlDateTimeSerializationMode.Utc);
            }

            return task;
        }

        /// <summary>
        /// Builds an API task from an Outlook task wrapped in SyncRawItem. It throws if the wrapped
        /// object is not an RDOTaskItem.
        /// </summary>
        public static Task CreateTask(SyncRawItem sourceItem)
        {
            if (sourceItem == null)
            {
                throw new ArgumentNullException("sourceItem");
            }

            var rdoTask = sourceItem.RdoItem as RDOTaskItem;
            if (rdoTask == null)
            {
                throw new ArgumentException("Expect RDOTaskItem");
            }

            var task = new Task
                           {
                               Title = rdoTask.Subject, 
                               Notes = rdoTask.Body
                           };

            // A due date in the sentinel year is left unset, so the field stays null.
            if (rdoTask.DueDate.Year != NullDate.Year)
            {
                task.DueRaw = System.Xml.XmlConvert.ToString(rdoTask.DueDate, System.Xml.XmlDateTimeSerializationMode.Utc);
            }

            if (rdoTask.DateCompleted.Year != NullDate.Year)
            {
                task.Status = "completed";
                task.CompletedRaw = System.Xml.XmlConvert.ToString(rdoTask.DateCompleted, System.Xml.XmlDateTimeSerializationMode.Utc);
            }
            else
            {
                // Sets needsAction and an empty completion time explicitly, so a patch can move a
                // completed task back to open.
                task.Status = "needsAction";
                task.CompletedRaw = string.Empty;
            }

            return task;
        }

        /// <summary>
        /// Inserts the item, then fetches the new task again. The returned SyncTaskItem and the
        /// cache entry both use that second copy, so its Updated value is what gets hashed into the
        /// metadata.
        /// </summary>
        public SyncItem AddItem(SyncItem item)
        {
            Log.Debug("Adding new task Title = '{0}'", item.Subject);
            
            // A non-raw item becomes null here, and CreateTask throws ArgumentNullException for
            // it.
            var task = CreateTask(item as SyncRawItem);
            if (task == null)
            {
                throw new ArgumentException("item should be SyncRawItem");
            }
            
            try
            {
                var newTask = RetryAgent.ExecuteAction(() => this.Service.Tasks.Insert(task, this.taskListId).Execute());

                var newVersionTask = RetryAgent.ExecuteAction(() => this.Service.Tasks.Get(taskListId, newTask.Id).Execute());
                // A difference only gets logged. The re-fetched version is used either way.
                if (!newTask.IsSameModification(newVersionTask))
                {
                    Log.Debug("Item '{0}' update time changed after insert");
                }

                Log.Debug("Created item '{0}'. Updated: '{1}'", newTask.Title, newTask.Updated);
                var addedItem = new SyncTaskItem(newVersionTask);
                taskCache.AddOrUpdate(newTask.Id, addedItem);
                return addedItem;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unable to add task");
                throw;
            }
        }

        /// <summary>
        /// The cache entry is removed only after the delete call succeeds, so a failed delete
        /// leaves the cached copy in place.
        /// </summary>
        public void DeleteTask(string id)
        {
            Log.Debug("Deleting task Id = '{0}'", id);

            try
            {
                RetryAgent.ExecuteAction(() => this.Service.Tasks.Delete(taskListId, id).Execute());
                taskCache.TryRemove(id);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unable to delete Task");
                throw;
            }
        }

        /// <summary>
        /// Lazy iterator: each page is requested only when enumeration reaches it. Completed and
        /// hidden tasks are included, deleted ones are not. Results are not added to taskCache.
        /// </summary>
        public IEnumerable<SyncItem> FetchTasks()
        {
            var listRequest = this.Service.Tasks.List(this.taskListId);
            listRequest.ShowCompleted = true;
            listRequest.ShowHidden = true;
            listRequest.ShowDeleted = false;

            Tasks tasks;
            do
            {
                tasks = listRequest.Execute();
                // The next page token is stored before the null-items check. The continue jumps to
                // the loop condition, so a page with no items still moves on to the next page or
                // ends the loop.
                listRequest.PageToken = tasks.NextPageToken;
                if (tasks.Items == null)
                {
                    continue;
                }

                foreach (var task in tasks.Items.Where(t => !IsEmptyTask(t)))
                {
                    yield return new SyncTaskItem(task);
                }
            }
            while (!string.IsNullOrEmpty(tasks.NextPageToken));
            yield break;
        }

        public string CreateTaskList(string name)
        {
            Log.Debug("Creating task list '{0}'", name);
            return this.Service.Tasklists.Insert(new TaskList() { Title = name }).Execute().Id;
        }

        /// <summary>
        /// Reads only from taskCache and makes no API call. A task not added or updated through
        /// this instance comes back as null.
        /// </summary>
        public SyncItem GetTask(string id)
        {
            Log.Debug("Fetching Task Id = '{0}'", id);
            
            try
            {
                SyncTaskItem result;
                if (taskCache.TryGet(id, out result))
                {
                    return result;
                }

                Log.Debug("Task Id = '{0}'not fond in Cache", id);
                return null;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unable to Get Task");
                throw;
            }
        }

        /// <summary>
        /// Patches the task with the fields built from the Outlook item, then fetches the task
        /// again to cache and return the server's current version.
        /// </summary>
        public SyncItem UpdateItem(string taskId, SyncRawItem syncItem)
        {
            Log.Debug("Updating task Id = '{0}'.", taskId);

            try
            {
                var task = CreateTask(syncItem);
                // With no Outlook due date, CreateTask leaves DueRaw null, and a null field is
                // left out of the JSON patch body, so the old due date would remain. An empty
                // string is sent so the due date is cleared.
                if (((RDOTaskItem)syncItem.RdoItem).DueDate.Year == NullDate.Year)
                {
                    task.DueRaw = string.Empty;
                }

                RetryAgent.ExecuteAction(() => this.Service.Tasks.Patch(task, taskListId, taskId).Execute());
                var newVersionTask = RetryAgent.ExecuteAction(() => this.Service.Tasks.Get(taskListId, taskId).Execute());
                var item = new SyncTaskItem(newVersionTask);
                taskCache.AddOrUpdate(newVersionTask.Id, item);
                return item;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unable to Update task");
                throw;
            }
        }

        /// <summary>
        /// Deletes every non-empty task in the list, page by page. There is no retry here. Each
        /// failed delete is logged as a warning and skipped, so the wipe keeps going.
        /// </summary>
        public void WipeTasks()
        {
            var listRequest = this.Service.Tasks.List(this.taskListId);
            listRequest.ShowCompleted = true;
            listRequest.ShowHidden = true;
            listRequest.ShowDeleted = false;

            Tasks tasks;
            do
            {
                tasks = listRequest.Execute();
                // The wipe stops at the first page whose Items is null.
                if (tasks.Items == null)
                {
                    return;
                }
                foreach (var task in tasks.Items.Where(t => !IsEmptyTask(t)))
                {
                    // Progress is reported before each delete attempt, so failed deletes are
                    // counted too.
                    if (WipeProgress != null)
                    {
                        WipeProgress(new FolderWipeProgressArgs.Progress());
                    }

                    try
                    {
                        this.Service.Tasks.Delete(this.taskListId, task.Id).Execute();
                    }
                    catch (Exception ex)
                    {
                        Log.Warn(ex, "Unable to delete task");
                    }
                }

                listRequest.PageToken = tasks.NextPageToken;
            }
            while (!string.IsNullOrEmpty(tasks.NextPageToken));
        }

        #endregion

        /// <summary>
        /// A task with no title, no due date and no notes counts as empty and is ignored when
        /// listing and wiping.
        /// </summary>
        private static bool IsEmptyTask(Task task)
        {
            return string.IsNullOrEmpty(task.Title) && !task.Due.HasValue && string.IsNullOrEmpty(task.Notes);
        }
    }

    internal static class GoogleApiExtensions
    {
        /// <summary>
        /// Two tasks count as the same modification when both lack an Updated time, or when both
        /// have one and the times are equal. Only one having a value counts as different.
        /// </summary>
        public static bool IsSameModification(this Task task1, Task task2)
        {
            DateTime? update1 = task1.Updated;
            DateTime? update2 = task2.Updated;

            if (update1.HasValue != update2.HasValue)
            {
                return false;
            }

            return !update1.HasValue || update1.GetValueOrDefault() == update2.GetValueOrDefault();
        }
    }
}
