/*
 * Enumerates the items of a Redemption folder as RDOMail objects by wrapping the enumerator of the
 * folder's Items collection. Items that are not RDOMail come back from Current as null because of
 * the as cast. Disposing releases the Items COM object once.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using Redemption;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public class ItemEnum : IEnumerator<RDOMail>
    {
        private readonly IEnumerator enumerator;
        private readonly RDOItems items;
        private bool isDisposed;

        public ItemEnum(IRDOFolder folder)
        {
            if (folder == null)
                throw new ArgumentNullException("folder");

            items = folder.Items;
            enumerator = items.GetEnumerator();
        }

        public RDOMail Current
        {
            get
            {
                return enumerator.Current as RDOMail;
            }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public void Dispose()
        {
            // The flag keeps a second Dispose from calling ReleaseComObject on the same wrapper
            // again.
            if (isDisposed)
                return;

            Marshal.ReleaseComObject(items);

            isDisposed = true;
        }

        public bool MoveNext()
        {
            return enumerator.MoveNext();
        }

        public void Reset()
        {
            enumerator.Reset();
        }
    }
}
