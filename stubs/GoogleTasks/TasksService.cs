// Replacement for the Google.Apis.Tasks.v1 client library, which no registry here serves: the types and
// members the sync manager calls, as requests of the served Google.Apis package that go over HTTP as JSON
// to the Tasks REST paths. The base address comes from the GOOGLE_TASKS_BASE_URI environment variable, so
// it talks to the stand-in Tasks server on this machine and never to Google.
using System;
using System.Collections.Generic;

using Google.Apis.Discovery;
using Google.Apis.Requests;
using Google.Apis.Services;
using Google.Apis.Tasks.v1.Data;
using Google.Apis.Util;

namespace Google.Apis.Tasks.v1
{
    public class TasksService : BaseClientService
    {
        public const string BaseUriVariable = "GOOGLE_TASKS_BASE_URI";

        public TasksService(Initializer initializer)
            : base(initializer)
        {
            Tasklists = new TasklistsResource(this);
            Tasks = new TasksResource(this);
        }

        public TasklistsResource Tasklists { get; private set; }

        public TasksResource Tasks { get; private set; }

        public override string Name
        {
            get { return "tasks"; }
        }

        /// <summary>
        /// The Tasks server's address, from GOOGLE_TASKS_BASE_URI.
        /// </summary>
        public override string BaseUri
        {
            get
            {
                var baseUri = Environment.GetEnvironmentVariable(BaseUriVariable);
                if (string.IsNullOrEmpty(baseUri))
                {
                    throw new InvalidOperationException(BaseUriVariable + " does not name the Tasks server");
                }
                return baseUri.EndsWith("/") ? baseUri : baseUri + "/";
            }
        }

        public override string BasePath
        {
            get { return ""; }
        }

        public override IList<string> Features
        {
            get { return new string[0]; }
        }
    }

    /// <summary>
    /// One Tasks REST call: its method, path and the path and query parameters it carries.
    /// </summary>
    public abstract class TasksRequest<TResponse> : ClientServiceRequest<TResponse>
    {
        private readonly string httpMethod;
        private readonly string restPath;
        private readonly object body;

        protected TasksRequest(IClientService service, string httpMethod, string restPath, object body)
            : base(service)
        {
            this.httpMethod = httpMethod;
            this.restPath = restPath;
            this.body = body;
            InitParameters();
        }

        public override string MethodName
        {
            // Gives the class name, such as "ListRequest" or "TaskRequest`1", whereas the
            // library's requests give the REST method name, such as "list".
            get { return GetType().Name; }
        }

        public override string HttpMethod
        {
            get { return httpMethod; }
        }

        public override string RestPath
        {
            get { return restPath; }
        }

        protected override object GetBody()
        {
            return body;
        }

        protected void AddParameter(string name, string type)
        {
            RequestParameters.Add(name, new Parameter { Name = name, IsRequired = type == "path", ParameterType = type });
        }
    }

    public class TasklistsResource
    {
        private const string ListsPath = "tasks/v1/users/@me/lists";
        private readonly IClientService service;

        public TasklistsResource(IClientService service)
        {
            this.service = service;
        }

        public ListRequest List()
        {
            return new ListRequest(service);
        }

        public InsertRequest Insert(TaskList body)
        {
            return new InsertRequest(service, body);
        }

        public class ListRequest : TasksRequest<TaskLists>
        {
            /// <summary>
            /// Takes no parameters at all, unlike the library's ListRequest, which has maxResults
            /// and pageToken.
            /// </summary>
            public ListRequest(IClientService service)
                : base(service, "GET", ListsPath, null)
            {
            }
        }

        public class InsertRequest : TasksRequest<TaskList>
        {
            public InsertRequest(IClientService service, TaskList body)
                : base(service, "POST", ListsPath, body)
            {
            }
        }
    }

    public class TasksResource
    {
        private const string TasksPath = "tasks/v1/lists/{tasklist}/tasks";
        private const string TaskPath = TasksPath + "/{task}";
        private readonly IClientService service;

        public TasksResource(IClientService service)
        {
            this.service = service;
        }

        public ListRequest List(string tasklist)
        {
            return new ListRequest(service, tasklist);
        }

        /// <summary>
        /// The library has separate GetRequest, PatchRequest and DeleteRequest types; here the
        /// single TaskRequest class serves all three calls.
        /// </summary>
        public TaskRequest<Task> Get(string tasklist, string task)
        {
            return new TaskRequest<Task>(service, "GET", null, tasklist, task);
        }

        public InsertRequest Insert(Task body, string tasklist)
        {
            return new InsertRequest(service, body, tasklist);
        }

        public TaskRequest<Task> Patch(Task body, string tasklist, string task)
        {
            return new TaskRequest<Task>(service, "PATCH", body, tasklist, task);
        }

        public TaskRequest<string> Delete(string tasklist, string task)
        {
            return new TaskRequest<string>(service, "DELETE", null, tasklist, task);
        }

        public class ListRequest : TasksRequest<Data.Tasks>
        {
            public ListRequest(IClientService service, string tasklist)
                : base(service, "GET", TasksPath, null)
            {
                Tasklist = tasklist;
                // Registers only these five parameters; the library's ListRequest also has others,
                // such as maxResults, dueMin and updatedMin.
                AddParameter("tasklist", "path");
                AddParameter("showCompleted", "query");
                AddParameter("showHidden", "query");
                AddParameter("showDeleted", "query");
                AddParameter("pageToken", "query");
            }

            [RequestParameter("tasklist", RequestParameterType.Path)]
            public string Tasklist { get; private set; }

            [RequestParameter("showCompleted", RequestParameterType.Query)]
            public bool? ShowCompleted { get; set; }

            [RequestParameter("showHidden", RequestParameterType.Query)]
            public bool? ShowHidden { get; set; }

            [RequestParameter("showDeleted", RequestParameterType.Query)]
            public bool? ShowDeleted { get; set; }

            [RequestParameter("pageToken", RequestParameterType.Query)]
            public string PageToken { get; set; }
        }

        /// <summary>
        /// A call on one task: get and patch answer with the task, delete with nothing.
        /// </summary>
        public class TaskRequest<TResponse> : TasksRequest<TResponse>
        {
            public TaskRequest(IClientService service, string httpMethod, Task body, string tasklist, string task)
                : base(service, httpMethod, TaskPath, body)
            {
                Tasklist = tasklist;
                TaskId = task;
                AddParameter("tasklist", "path");
                AddParameter("task", "path");
            }

            [RequestParameter("tasklist", RequestParameterType.Path)]
            public string Tasklist { get; private set; }

            [RequestParameter("task", RequestParameterType.Path)]
            public string TaskId { get; private set; }
        }

        public class InsertRequest : TasksRequest<Task>
        {
            public InsertRequest(IClientService service, Task body, string tasklist)
                : base(service, "POST", TasksPath, body)
            {
                Tasklist = tasklist;
                AddParameter("tasklist", "path");
            }

            [RequestParameter("tasklist", RequestParameterType.Path)]
            public string Tasklist { get; private set; }
        }
    }
}
