/*
 * Event data for a change that has been applied: a text description of the item and the
 * SaveChangeAction that was used, both set once in the constructor and read-only afterwards.
 */
namespace BrivoRio.SyncManager.Providers.Base
{
    using System;

    using Microsoft.Synchronization;

    public class ChangeAppliedEventArgs : EventArgs
    {
        #region Constructors and Destructors

        public ChangeAppliedEventArgs(string itemInfo, SaveChangeAction action)
        {
            ItemInfo = itemInfo;
            this.Action = action;
        }

        #endregion

        #region Public Properties

        public string ItemInfo { get; private set; }

        public SaveChangeAction Action { get; private set; }

        #endregion
    }
}
