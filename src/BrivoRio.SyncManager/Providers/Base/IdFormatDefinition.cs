/*
 * Supplies the sync ID format group that states how long replica IDs and item IDs are for the
 * providers in this namespace. Both formats are fixed length, so every ID a provider creates under
 * this group must have exactly that size.
 */
namespace BrivoRio.SyncManager.Providers.Base
{
    using Microsoft.Synchronization;

    public static class IdFormatDefinition
    {
        #region Static Fields

        /// <summary>
        /// Both replica and item IDs are fixed-length 16-byte values, which is the size of a Guid.
        /// GoogleTasksProvider builds its replica ID from a Guid folder id with new
        /// SyncId(folderId).
        /// </summary>
        private static readonly SyncIdFormatGroup FormatsGroup = new SyncIdFormatGroup
                                                                     {
                                                                         ReplicaIdFormat =
                                                                         {
                                                                             IsVariableLength
                                                                                 =
                                                                                 false, 
                                                                             Length
                                                                                 =
                                                                                 16
                                                                         }, 
                                                                         ItemIdFormat =
                                                                         {
                                                                             IsVariableLength
                                                                                 =
                                                                                 false, 
                                                                             Length
                                                                                 =
                                                                                 16
                                                                         }
                                                                     };

        #endregion

        #region Public Properties

        /// <summary>
        /// Returns the same static instance on every call. A caller that changes its formats
        /// changes them for every other caller in the process.
        /// </summary>
        public static SyncIdFormatGroup IdFormats
        {
            get
            {
                return FormatsGroup;
            }
        }

        #endregion
    }
}
