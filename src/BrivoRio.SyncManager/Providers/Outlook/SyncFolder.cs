/*
 * Wraps one Redemption folder and does the COM-level work for the Outlook provider: creating,
 * finding, deleting and wiping items, and finding and merging duplicates through a
 * DuplicatesManager that logs on the first time it is used. Each RDOItems collection, store and
 * temporary item it obtains is released with Marshal.ReleaseComObject after use, while items
 * returned as SyncRawItem belong to the caller. Duplicates and DuplicatesEnumerator carry
 * duplicate search results, and disposing that enumerator disposes all the wrapped items.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using Redemption;
using Microsoft.Win32;

using BrivoRio.SyncManager.Providers.Base;
using BrivoRio.SyncManager.DublicateManager;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    /// <summary>
    /// Represents folder that is synchronized by synchronizer
    /// </summary>
    public sealed class SyncFolder : IEnumerable, IDisposable
    {
        /// <summary>
        /// Created and logged on the first time the DuplicatesManager property is read, and
        /// released by Dispose.
        /// </summary>
        private DuplicatesManager duplicatesManager;

        public SyncFolder(IRDOFolder folder)
        {
            this.Folder = folder;
        }

        /// <summary>
        /// The finalizer passes false, which skips every release, so only an explicit Dispose frees
        /// the COM folder and the duplicates manager.
        /// </summary>
        ~SyncFolder()
        {
            Dispose(false);
        }

        public IRDOFolder Folder { get; private set; }

        public string Name
        {
            get { return this.Folder.Name; }
        }

        public string EntryId
        {
            get { return this.Folder.EntryID; }
        }

        public string StoreId
        {
            get { return this.Folder.StoreID; }
        }

        public DuplicatesManager DuplicatesManager
        {
            get
            {
                if (this.duplicatesManager == null)
                {
                    this.duplicatesManager = new DuplicatesManager();

                    RDOSession session = this.Folder.Session;
                    FTLocalization localization = new FTLocalization();
                    localization.BackupFolderName = "Backup";
                    localization.ConflictsFolderName = "Conflicts";
                    localization.DuplicateIssuesName = "Duplicate Issues";

                    // Log-on uses the folder's own session and this folder, along with names for
                    // the backup, conflicts and duplicate-issues folders.
                    this.duplicatesManager.LogOn(session, "bravebex.synchronizer", String.Empty, this.Folder, true, localization);
                }

                return this.duplicatesManager;
            }
        }

        public SyncRawItem CreateItem(SyncItem data)
        {
            if (data == null)
            {
                throw new ArgumentNullException("data");
            }

            RDOItems items = this.Folder.Items;
            RDOMail item = items.Add(data.MessageClass);
            // The items collection is released at once because only the newly added item is kept.
            Marshal.ReleaseComObject(items);

            var result = new SyncRawItem(item);
            // The new item is filled from the source but stays unsaved until the caller calls
            // Save.
            data.CopyTo(result);
            return result;
        }

        public void DeleteItem(string entryId)
        {
            RDOMail item = null;
            RDOItems items = null;
            try
            {
                items = this.Folder.Items;
                // The entry ID is escaped before it goes into the quoted query. If no item is
                // found, nothing happens.
                item = items.Find(String.Format("SELECT EntryId FROM Folder " +
                                                            " WHERE EntryId = '{0}'", EscapeQueryValue(entryId)));
                if (item != null)
                {
                    item.Delete();
                }
            }
            finally
            {
                if (items != null)
                {
                    Marshal.ReleaseComObject(items);
                }
                if (item != null)
                {
                    Marshal.ReleaseComObject(item);
                }
            }
        }

        public void Wipe()
        {
            RDOItems items = null;
            try
            {
                items = this.Folder.Items;

                // Entry IDs are gathered first and then removed in one RemoveMultiple call, so the
                // collection is not changed while it is being enumerated.
                List<string> ids = new List<string>();
                IEnumerator enumerator = items.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    RDOMail next = null;
                    try
                    {
                        // An item whose entry ID cannot be read is skipped without notice, and
                        // each enumerated object is released in finally.
                        next = enumerator.Current as RDOMail;
                        if (next != null)
                        {
                            ids.Add(next.EntryID);
                        }
                    }
                    catch
                    {

                    }
                    finally
                    {
                        if (next != null)
                        {
                            Marshal.ReleaseComObject(next);
                        }
                    }
                }

                items.RemoveMultiple(ids.ToArray(), 0);
            }
            finally
            {
                if (items != null)
                {
                    Marshal.ReleaseComObject(items);
                }
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.Folder != null)
                {
                    Marshal.ReleaseComObject(this.Folder);
                    this.Folder = null;
                }
                if (this.duplicatesManager != null)
                {
                    this.duplicatesManager.Dispose();
                    this.duplicatesManager = null;
                }
            }
        }

        public IEnumerable<SyncRawItem> FindDuplicates(SyncRawItem targetItem)
        {
            if (targetItem == null)
            {
                throw new ArgumentException("targetItem");
            }

            // For excluded store kinds, an empty sequence is returned instead of a Duplicates
            // instance, so no wrappers need disposing.
            if (!IsFolderSupported(targetItem.RdoItem))
            {
                return Enumerable.Empty<SyncRawItem>();
            }

            RDOMail[] objs;

            var result = new List<SyncRawItem>();
            // Only this folder is searched, identified by its entry and store IDs. Each match is
            // wrapped, and the returned Duplicates owns the wrappers.
            if (this.DuplicatesManager.FindDuplicates(targetItem.RdoItem, out objs, this.Folder.EntryID, this.Folder.StoreID, EUsrSelection.UsrMergeItems, "") > 0)
            {
                result.AddRange(objs.Select(item => new SyncRawItem(item)));
            }

            return new Duplicates(result);
        }

        public ItemEnum GetEnumerator()
        {
            return new ItemEnum(Folder);
        }

        public SyncRawItem GetItem(string entryId)
        {
            RDOItems items = this.Folder.Items;
            try
            {
                // If Find yields null, the SyncRawItem constructor throws ArgumentNullException.
                // The items collection is still released.
                var item = new SyncRawItem(items.Find(String.Format("SELECT EntryId, LastModificationTime FROM Folder "+
                                                                            " WHERE EntryId = '{0}'", EscapeQueryValue(entryId))));
                return item;
            }
            finally
            {
                Marshal.ReleaseComObject(items);
            }
        }

        public void MergeDuplicates(SyncRawItem remoteItem, SyncRawItem localItem)
        {
            // The remote item is processed against a one-element list that holds the local item.
            // Results 1 and 2 count as success, and any other value throws with that value in the
            // message.
            short result = this.DuplicatesManager.ProceedDuplicates(remoteItem.RdoItem, 
                new List<RDOMail>() { localItem.RdoItem }, EUsrSelection.UsrMergeItems, "");
            if (result != 1 && result != 2)
            {
                throw new Exception(string.Format("Merging failed ({0})", result));
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        private static string EscapeQueryValue(string value)
        {
            // Null becomes empty and each single quote is doubled, so a'b becomes a''b and stays
            // inside the quoted literal.
            return (value ?? String.Empty).Replace("'", "''");
        }

        private bool IsFolderSupported(RDOMail item)
        {
            // A value of 1 enables duplicate handling for every store kind. Otherwise, or with no
            // such key, IMAP4, Hotmail and EAS stores are excluded.
            if (1 == Convert.ToInt32(Registry.GetValue("HKEY_CURRENT_USER\\Software\\braveBex\\Sync2", "EnableDupManagementForImap", 0)))
            {
                return true;
            }
            
            // The store is read only when the registry override is off, and it is released
            // whatever the outcome. Store kinds other than the three listed are supported.
            RDOStore store = null;
            try
            {
                store = item.Store;
                switch (store.StoreKind)
                {
                    case TxStoreKind.skIMAP4:
                    case TxStoreKind.skHotmail:
                    case TxStoreKind.skEAS:
                        return false;
                }
            }
            finally
            {
                if (store != null)
                {
                    Marshal.ReleaseComObject(store);
                }
            }
            return true;
        }
    }

    /// <summary>
    /// Holds the wrapped duplicate items. Each GetEnumerator call makes a new enumerator over this
    /// same list.
    /// </summary>
    public class Duplicates : IEnumerable<SyncRawItem>
    {
        public List<SyncRawItem> items;

        public Duplicates(List<SyncRawItem> items)
        {
            this.items = items;
        }
        public IEnumerator<SyncRawItem> GetEnumerator()
        {
            return new DuplicatesEnumerator(this);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }

    /// <summary>
    /// Index-based enumerator that also owns the items. Disposing it, as foreach does when the loop
    /// ends, disposes every wrapped item, including ones the loop never reached.
    /// </summary>
    class DuplicatesEnumerator : IEnumerator<SyncRawItem>
    {
        internal bool IsDisposed { get; private set; }
        private readonly Duplicates duplicates;
        private int index = -1;

        public DuplicatesEnumerator(Duplicates duplicates)
        {
            this.duplicates = duplicates;
        }

        ~DuplicatesEnumerator()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool isDisposing)
        {
            // Items are disposed only on the first explicit Dispose. A repeat call or the
            // finalizer only sets IsDisposed.
            if (!IsDisposed & isDisposing)
            {
                foreach (var item in this.duplicates.items)
                {
                    item.Dispose();
                }
            }
            IsDisposed = true;
        }

        public bool MoveNext()
        {
            // The index starts at -1, so the first call moves to 0. With two items, the third call
            // reaches 2 and returns false.
            index++;
            return index < this.duplicates.items.Count;
        }

        public void Reset()
        {
            index = -1;
        }

        public SyncRawItem Current
        {
            get
            {
                try
                {
                    // An out-of-range index, either before the first MoveNext or after the end, is
                    // reported as InvalidOperationException.
                    return this.duplicates.items[index];
                }
                catch
                {
                    throw new InvalidOperationException();
                }
            }
        }

        object IEnumerator.Current
        {
            get
            {
                return this.Current;
            }
        }
    }
}
