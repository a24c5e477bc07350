/*
 * Extension that tells whether a sequence has any element by calling MoveNext once on a new
 * enumerator.
 */
using System.Collections;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public static class Helpers
    {
        public static bool IsEmpty(this IEnumerable list)
        {
            return !list.GetEnumerator().MoveNext();
        }
    }
}
