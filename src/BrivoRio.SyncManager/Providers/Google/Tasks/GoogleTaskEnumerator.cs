/*
 * Adapts the sequence returned by GoogleTasksClient.FetchTasks into an IEnumerator of SyncItem by
 * forwarding every call to one inner enumerator.
 */
using System.Collections;
using System.Collections.Generic;

using NLog;

using BrivoRio.SyncManager.Providers.Base;

namespace BrivoRio.SyncManager.Providers.Google.Tasks
{
    public class GoogleTaskEnumerator : IEnumerator<SyncItem>
    {
        private readonly IEnumerator<SyncItem> enumerator;

        public GoogleTaskEnumerator(GoogleTasksClient client)
        {
            this.Client = client;
            // FetchTasks is called only once, here. MoveNext, Reset, Current and Dispose all act
            // on this one inner enumerator, so assigning Client later does not change what is
            // enumerated.
            this.enumerator = client.FetchTasks().GetEnumerator();
        }

        public GoogleTasksClient Client { get; set; }

        public void Dispose()
        {
            enumerator.Dispose();
        }

        public bool MoveNext()
        {
            return enumerator.MoveNext();
        }

        public void Reset()
        {
            this.enumerator.Reset();
        }

        public SyncItem Current
        {
            get { return this.enumerator.Current; }
        }

        object IEnumerator.Current
        {
            get { return this.enumerator.Current; }
        }
    }
}
