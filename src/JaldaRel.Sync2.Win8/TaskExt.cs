/*
 * Wraps a ready value in an already-completed task, so a synchronous result can stand where a Task
 * is returned.
 */
using System.Threading.Tasks;

namespace JaldaRel.Sync2.Win8
{
    internal static class TaskExt
    {
        public static Task<T> FromResult<T>(T result)
        {
            var tcs = new TaskCompletionSource<T>();
            tcs.SetResult(result);
            return tcs.Task;
        }
    }
}
