// Stand-in for Google's Tasks service, which can't be had here: a small HTTP server on loopback that keeps
// task lists and tasks in memory and answers the Tasks REST paths the client replacement calls. Sign-in is
// not rebuilt: any non-empty bearer token is accepted, a request without one gets 401.
// Start: TasksServer.exe <port>
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TasksStandIn
{
    public sealed class TasksServer : IDisposable
    {
        private const int PageSize = 20;
        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<string, TaskListEntry> lists = new Dictionary<string, TaskListEntry>();
        private int lastId;

        public TasksServer(int port)
        {
            BaseUri = string.Format(CultureInfo.InvariantCulture, "http://127.0.0.1:{0}/", port);
            listener.Prefixes.Add(BaseUri);
        }

        public string BaseUri { get; private set; }

        public static void Main(string[] args)
        {
            using (var server = new TasksServer(int.Parse(args[0], CultureInfo.InvariantCulture)))
            {
                server.Start();
                Console.WriteLine("Tasks server listening on " + server.BaseUri);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    lock (lists)
                    {
                        Answer(context, Handle(context.Request));
                    }
                }
                catch (HttpError error)
                {
                    Answer(context, error.Status, new JObject { ["error"] = new JObject { ["code"] = error.Status, ["message"] = error.Message } });
                }
                catch (Exception ex)
                {
                    Answer(context, 500, new JObject { ["error"] = new JObject { ["code"] = 500, ["message"] = ex.Message } });
                }
            }
        }

        private JToken Handle(HttpListenerRequest request)
        {
            var authorization = request.Headers["Authorization"] ?? "";
            if (!authorization.StartsWith("Bearer ", StringComparison.Ordinal) || authorization.Substring(7).Trim().Length == 0)
            {
                throw new HttpError(401, "Request is missing a valid bearer token");
            }

            var path = request.Url.AbsolutePath.TrimEnd('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            var method = request.HttpMethod;
            // ["", "tasks", "v1", "users", "@me", "lists"]
            if (path.Length == 6 && path[3] == "users" && path[5] == "lists" && Prefixed(path))
            {
                // Task lists come back whole with no nextPageToken, and pageToken and maxResults
                // are ignored, unlike the Tasks API, which pages task lists.
                if (method == "GET")
                    return new JObject { ["kind"] = "tasks#taskLists", ["items"] = new JArray(lists.Values.Select(l => l.Resource)) };
                if (method == "POST")
                    return InsertList(Body(request));
            }
            // ["", "tasks", "v1", "lists", "{tasklist}", "tasks", ("{task}")]
            if ((path.Length == 6 || path.Length == 7) && path[3] == "lists" && path[5] == "tasks" && Prefixed(path))
            {
                var list = FindList(path[4]);
                if (path.Length == 6 && method == "GET")
                    return ListTasks(list, request.QueryString);
                if (path.Length == 6 && method == "POST")
                    return InsertTask(list, Body(request));
                if (path.Length == 7)
                {
                    var task = FindTask(list, path[6]);
                    if (method == "GET")
                        return task;
                    if (method == "PATCH")
                        return PatchTask(task, Body(request));
                    if (method == "DELETE")
                    {
                        task["deleted"] = true;
                        Stamp(task);
                        return null;
                    }
                }
            }
            // Any route not matched above lands here, so getting, updating or deleting a task
            // list, PUT on a task, and moving or clearing tasks all answer 404, though the Tasks
            // API supports each of them.
            throw new HttpError(404, "Not found: " + method + " " + request.Url.AbsolutePath);
        }

        private static bool Prefixed(string[] path)
        {
            return path[1] == "tasks" && path[2] == "v1";
        }

        private JObject InsertList(JObject body)
        {
            var entry = new TaskListEntry { Resource = new JObject { ["kind"] = "tasks#taskList", ["id"] = NewId(), ["title"] = (string)body["title"] } };
            Stamp(entry.Resource);
            lists.Add((string)entry.Resource["id"], entry);
            return entry.Resource;
        }

        /// <summary>
        /// Completed tasks are shown unless showCompleted=false; hidden and deleted ones only when asked.
        /// Pages hold 20 tasks; pageToken is the index of a page's first task.
        /// </summary>
        private static JObject ListTasks(TaskListEntry list, System.Collections.Specialized.NameValueCollection query)
        {
            // maxResults, dueMin, dueMax, completedMin, completedMax and updatedMin are never
            // read, so every matching task is paged 20 at a time, unlike the Tasks API, which
            // filters by those bounds and takes its page size from maxResults.
            var showCompleted = Flag(query["showCompleted"], true);
            var showHidden = Flag(query["showHidden"], false);
            var showDeleted = Flag(query["showDeleted"], false);
            var shown = list.Tasks.Where(t =>
                (showCompleted || (string)t["status"] != "completed") &&
                (showHidden || !(bool)(t["hidden"] ?? false)) &&
                (showDeleted || !(bool)(t["deleted"] ?? false))).ToList();

            int start;
            if (!int.TryParse(query["pageToken"] ?? "0", NumberStyles.None, CultureInfo.InvariantCulture, out start))
            {
                throw new HttpError(400, "Invalid pageToken");
            }
            var result = new JObject { ["kind"] = "tasks#tasks", ["items"] = new JArray(shown.Skip(start).Take(PageSize)) };
            if (start + PageSize < shown.Count)
            {
                result["nextPageToken"] = (start + PageSize).ToString(CultureInfo.InvariantCulture);
            }
            return result;
        }

        private JObject InsertTask(TaskListEntry list, JObject body)
        {
            // The parent and previous query parameters are ignored and no position is assigned, so
            // tasks stay in insertion order, unlike the Tasks API, which places a new task under
            // its parent after the given sibling.
            var task = new JObject { ["kind"] = "tasks#task", ["id"] = NewId(), ["status"] = "needsAction" };
            PatchTask(task, body);
            list.Tasks.Add(task);
            return task;
        }

        /// <summary>
        /// The fields sent replace the stored ones; an empty due or completed date clears it.
        /// </summary>
        private static JObject PatchTask(JObject task, JObject body)
        {
            foreach (var property in body.Properties())
            {
                if (property.Name == "id" || property.Name == "kind" || property.Name == "updated")
                    continue;
                if ((property.Name == "due" || property.Name == "completed") && (string)property.Value == "")
                    task.Remove(property.Name);
                else
                    task[property.Name] = property.Value;
            }
            Stamp(task);
            return task;
        }

        private TaskListEntry FindList(string id)
        {
            TaskListEntry list;
            if (!lists.TryGetValue(id, out list))
            {
                throw new HttpError(404, "Task list not found: " + id);
            }
            return list;
        }

        private static JObject FindTask(TaskListEntry list, string id)
        {
            var task = list.Tasks.FirstOrDefault(t => (string)t["id"] == id);
            if (task == null)
            {
                throw new HttpError(404, "Task not found: " + id);
            }
            return task;
        }

        private string NewId()
        {
            return "id" + (++lastId).ToString(CultureInfo.InvariantCulture);
        }

        private static void Stamp(JObject resource)
        {
            resource["updated"] = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture);
        }

        private static bool Flag(string value, bool defaultValue)
        {
            return value == null ? defaultValue : string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
        }

        private static JObject Body(HttpListenerRequest request)
        {
            var body = request.Headers["Content-Encoding"] == "gzip" ? new GZipStream(request.InputStream, CompressionMode.Decompress) : request.InputStream;
            using (var reader = new JsonTextReader(new StreamReader(body, Encoding.UTF8)) { DateParseHandling = DateParseHandling.None })
            {
                return JObject.Load(reader);
            }
        }

        private static void Answer(HttpListenerContext context, JToken body)
        {
            Answer(context, body == null ? 204 : 200, body);
        }

        private static void Answer(HttpListenerContext context, int status, JToken body)
        {
            var response = context.Response;
            response.StatusCode = status;
            if (body != null)
            {
                var bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None));
                response.ContentType = "application/json; charset=UTF-8";
                response.ContentLength64 = bytes.Length;
                response.OutputStream.Write(bytes, 0, bytes.Length);
            }
            response.Close();
        }

        private sealed class TaskListEntry
        {
            public TaskListEntry()
            {
                Tasks = new List<JObject>();
            }

            public JObject Resource { get; set; }

            public List<JObject> Tasks { get; private set; }
        }

        private sealed class HttpError : Exception
        {
            public HttpError(int status, string message)
                : base(message)
            {
                Status = status;
            }

            public int Status { get; private set; }
        }
    }
}
