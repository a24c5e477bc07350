// Replacement for the data classes of the Google.Apis.Tasks.v1 client library (see TasksService.cs): the
// JSON resources of the Tasks REST API, with the members the sync manager reads and writes.
using System;
using System.Collections.Generic;

using Google.Apis.Requests;
using Google.Apis.Util;

using Newtonsoft.Json;

namespace Google.Apis.Tasks.v1.Data
{
    /// <summary>
    /// Carries only some of the library's Task fields, for example without Parent, Position,
    /// Deleted or Kind, so Newtonsoft.Json drops those JSON members when reading and this class
    /// never sends them.
    /// </summary>
    public class Task : IDirectResponseSchema
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("title")]
        public string Title { get; set; }

        [JsonProperty("notes")]
        public string Notes { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("due")]
        public string DueRaw { get; set; }

        [JsonProperty("completed")]
        public string CompletedRaw { get; set; }

        [JsonProperty("updated")]
        public string UpdatedRaw { get; set; }

        [JsonProperty("hidden")]
        public bool? Hidden { get; set; }

        [JsonIgnore]
        public DateTime? Due
        {
            get { return Utilities.GetDateTimeFromString(DueRaw); }
        }

        [JsonIgnore]
        public DateTime? Updated
        {
            get { return Utilities.GetDateTimeFromString(UpdatedRaw); }
        }

        [JsonProperty("etag")]
        public string ETag { get; set; }
    }

    public class TaskList : IDirectResponseSchema
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("title")]
        public string Title { get; set; }

        [JsonProperty("etag")]
        public string ETag { get; set; }
    }

    public class TaskLists : IDirectResponseSchema
    {
        [JsonProperty("items")]
        public IList<TaskList> Items { get; set; }

        [JsonProperty("nextPageToken")]
        public string NextPageToken { get; set; }

        [JsonProperty("etag")]
        public string ETag { get; set; }
    }

    public class Tasks : IDirectResponseSchema
    {
        [JsonProperty("items")]
        public IList<Task> Items { get; set; }

        [JsonProperty("nextPageToken")]
        public string NextPageToken { get; set; }

        [JsonProperty("etag")]
        public string ETag { get; set; }
    }
}
