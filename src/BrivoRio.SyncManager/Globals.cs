/*
 * Exposes the fixed application name "Sync2" through a read-only static property.
 */
namespace BrivoRio.SyncManager
{
    public static class Globals
    {
        public static string ApplicationName
        {
            get { return "Sync2"; }
        }
    }
}
