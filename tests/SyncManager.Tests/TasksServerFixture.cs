using System;
using System.Net;
using System.Net.Sockets;

using Google.Apis.Tasks.v1;

namespace SyncManager.Tests
{
    /// <summary>
    /// One stand-in Tasks server for the test process, on a free loopback port, with the client pointed at it.
    /// </summary>
    internal static class TasksServerFixture
    {
        private static readonly Lazy<TasksStandIn.TasksServer> Server = new Lazy<TasksStandIn.TasksServer>(() =>
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            var server = new TasksStandIn.TasksServer(port);
            server.Start();
            Environment.SetEnvironmentVariable(TasksService.BaseUriVariable, server.BaseUri);
            return server;
        });

        public static void EnsureStarted()
        {
            var started = Server.Value;
        }
    }
}
