/*
 * Adapts ItemEnum to yield SyncItem values by wrapping each folder item in a SyncRawItem. The
 * wrapper is created lazily on the first read of Current at a position and cached there. MoveNext
 * and Reset dispose it, so at most one wrapper is alive at a time. Dispose releases both the
 * cached wrapper and the underlying ItemEnum.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using BrivoRio.SyncManager.Providers.Base;

using Redemption;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public sealed class OutlookItemsEnumerator : IEnumerator<SyncItem>
    {
        private SyncItem current;

        public OutlookItemsEnumerator(IRDOFolder folder)
        {
            ItemsEnum = new ItemEnum(folder);
        }

        public ItemEnum ItemsEnum { get; set; }

        public SyncItem Current
        {
            get
            {
                // Repeated reads of Current at one position return the same wrapper rather than
                // building a new one.
                if (current == null)
                    current = new SyncRawItem(ItemsEnum.Current);

                return current;
            }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public bool MoveNext()
        {
            DisposeCurrent();

            return ItemsEnum.MoveNext();
        }

        public void Reset()
        {
            DisposeCurrent();

            ItemsEnum.Reset();
        }

        ~OutlookItemsEnumerator()
        {
            Dispose(false);
        }

        private void Dispose(bool disposing)
        {
            // On the finalizer path nothing is touched, since the wrapped managed objects may
            // already have been finalized.
            if (!disposing)
                return;

            if(current!=null)
                current.Dispose();

            if(ItemsEnum!=null)
                ItemsEnum.Dispose();
        }

        private void DisposeCurrent()
        {
            if (current != null)
            {
                current.Dispose();
                current = null;
            }
        }
    }
}
