/*
 * Makes throwaway items in the default Tasks folder for the sync tests.
 */
using Redemption;

namespace SyncManager.Tests
{
    /// <summary>
    /// Items of the Outlook stand-in's Tasks folder.
    /// </summary>
    internal static class OutlookItems
    {
        /// <summary>
        /// Logs on a new session for each call. With save false, the item has its subject and body
        /// set but was never saved.
        /// </summary>
        public static RDOMail New(string messageClass, bool save = true)
        {
            var session = RedemptionLoader.new_RDOSession();
            session.Logon();
            var item = session.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Items.Add(messageClass);
            item.Subject = "Report";
            item.Body = "Quarterly numbers";
            if (save)
            {
                item.Save();
            }
            return item;
        }
    }
}
