// Stand-in for Outlook as Redemption's COM library reaches it. This is not Redemption: it is a plain
// in-memory message store that every session of the process shares. A logged-on session sees one
// default store whose default folders hang under one root folder. Nothing here does MAPI work.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public static class RedemptionLoader
    {
        public static RDOSession new_RDOSession()
        {
            return new RDOSession();
        }
    }

    public interface IRDOSession
    {
        RDOStores Stores { get; }

        bool CompareEntryIDs(string entryId1, string entryId2);

        RDOFolder GetFolderFromID(string entryId, object storeId = null, object flags = null);

        RDOFolder GetDefaultFolder(rdoDefaultFolders folderType);
    }

    public class RDOSession : IRDOSession
    {
        private static readonly object SharedLock = new object();
        private static RDOStore sharedStore;
        private bool loggedOn;

        public RDOStores Stores
        {
            get { return new RDOStores(DefaultStore); }
        }

        private RDOStore DefaultStore
        {
            get
            {
                if (!loggedOn)
                {
                    throw new InvalidOperationException("The session is not logged on");
                }
                lock (SharedLock)
                {
                    return sharedStore ?? (sharedStore = new RDOStore());
                }
            }
        }

        public void Logon()
        {
            // Only sets a flag. No profile is opened, and Logoff leaves the shared store in place,
            // unlike Redemption, whose Logon opens a MAPI profile.
            loggedOn = true;
        }

        public void Logoff()
        {
            loggedOn = false;
        }

        public bool CompareEntryIDs(string entryId1, string entryId2)
        {
            // A case-insensitive string match, whereas Redemption asks the store provider, which
            // can treat entry IDs of different bytes as the same object.
            return string.Equals(entryId1, entryId2, StringComparison.OrdinalIgnoreCase);
        }

        public RDOFolder GetFolderFromID(string entryId, object storeId = null, object flags = null)
        {
            // storeId and flags are ignored, and only the one default store is searched;
            // Redemption opens the folder in the store that storeId names.
            return DefaultStore.GetFolderFromID(entryId);
        }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders folderType)
        {
            return DefaultStore.GetDefaultFolder(folderType);
        }

        /// <summary>
        /// Opens a file written by RDOMail.SaveAs; the item belongs to no folder until copied into one.
        /// </summary>
        public RDOMail GetMessageFromMsgFile(string path, bool create = false)
        {
            // Reads only the XML written by SaveAs, not an Outlook .msg file. It ignores create,
            // which in Redemption makes a new .msg file.
            return RDOMail.Load(path);
        }
    }

    public interface IRDOStores
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("ItemAt")]
        RDOStore this[int index] { get; }

        RDOStore Item(object index);

        RDOStore UnwrapStore(object store);

        RDOStore DefaultStore { get; }

        RDOStore GetStoreFromID(string storeId);
    }

    /// <summary>
    /// 1-based, as COM collections are; it holds the one default store.
    /// </summary>
    public class RDOStores : IRDOStores, IEnumerable
    {
        private readonly RDOStore store;

        internal RDOStores(RDOStore store)
        {
            this.store = store;
        }

        public int Count
        {
            // Fixed at 1, whereas Redemption counts every store in the profile.
            get { return 1; }
        }

        public RDOStore DefaultStore
        {
            get { return store; }
        }

        [System.Runtime.CompilerServices.IndexerName("ItemAt")]
        public RDOStore this[int index]
        {
            get { return Item(index); }
        }

        public RDOStore Item(object index)
        {
            if (Convert.ToInt32(index) != 1)
            {
                throw new ArgumentOutOfRangeException("index");
            }
            return store;
        }

        public RDOStore UnwrapStore(object store)
        {
            return (RDOStore)store;
        }

        public RDOStore GetStoreFromID(string storeId)
        {
            if (!string.Equals(storeId, store.EntryID, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Store not found: " + storeId);
            }
            return store;
        }

        public IEnumerator GetEnumerator()
        {
            yield return store;
        }
    }

    public interface IRDOStore
    {
        string EntryID { get; }

        bool Default { get; }

        TxStoreKind StoreKind { get; }

        RDOFolder GetDefaultFolder(rdoDefaultFolders folderType);

        RDOFolder GetFolderFromID(string entryId);

        RDOMail GetMessageFromID(string entryId);
    }

    /// <summary>
    /// Knows every folder and every saved item by EntryID.
    /// </summary>
    public class RDOStore : IRDOStore
    {
        private readonly Dictionary<string, RDOFolder> folders = new Dictionary<string, RDOFolder>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, RDOMail> messages = new Dictionary<string, RDOMail>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<rdoDefaultFolders, RDOFolder> defaultFolders = new Dictionary<rdoDefaultFolders, RDOFolder>();

        internal RDOStore()
        {
            // The store makes its own logged-on session, so a folder's Session is this one, not
            // the session it was reached through as in Redemption.
            Session = new RDOSession();
            Session.Logon();
            EntryID = NewEntryId();
            RootFolder = new RDOFolder(this, null, "Top of Information Store", (int)rdoItemType.olMailItem);
            AddDefault(rdoDefaultFolders.olFolderInbox, "Inbox");
            AddDefault(rdoDefaultFolders.olFolderSentMail, "Sent Items");
            AddDefault(rdoDefaultFolders.olFolderDeletedItems, "Deleted Items");
            AddDefault(rdoDefaultFolders.olFolderCalendar, "Calendar");
            AddDefault(rdoDefaultFolders.olFolderContacts, "Contacts");
            AddDefault(rdoDefaultFolders.olFolderJournal, "Journal");
            AddDefault(rdoDefaultFolders.olFolderNotes, "Notes");
            AddDefault(rdoDefaultFolders.olFolderTasks, "Tasks");
        }

        public string EntryID { get; private set; }

        public bool Default
        {
            get { return true; }
        }

        public TxStoreKind StoreKind
        {
            // A fixed value, whereas Redemption reports the kind of the actual store.
            get { return TxStoreKind.skPstUnicode; }
        }

        private RDOFolder RootFolder { get; set; }

        internal RDOSession Session { get; private set; }

        internal object SyncRoot
        {
            get { return folders; }
        }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders folderType)
        {
            RDOFolder folder;
            if (!defaultFolders.TryGetValue(folderType, out folder))
            {
                throw new ArgumentException("No default folder " + folderType);
            }
            return folder;
        }

        public RDOFolder GetFolderFromID(string entryId)
        {
            lock (SyncRoot)
            {
                RDOFolder folder;
                if (entryId == null || !folders.TryGetValue(entryId, out folder))
                {
                    throw new ArgumentException("Folder not found: " + entryId);
                }
                return folder;
            }
        }

        public RDOMail GetMessageFromID(string entryId)
        {
            lock (SyncRoot)
            {
                RDOMail message;
                if (entryId == null || !messages.TryGetValue(entryId, out message))
                {
                    throw new ArgumentException("Message not found: " + entryId);
                }
                return message;
            }
        }

        internal static string NewEntryId()
        {
            return "00000000" + Guid.NewGuid().ToString("N").ToUpperInvariant();
        }

        internal void Register(RDOFolder folder)
        {
            lock (SyncRoot)
            {
                folders[folder.EntryID] = folder;
            }
        }

        internal void Register(RDOMail message)
        {
            lock (SyncRoot)
            {
                messages[message.EntryID] = message;
            }
        }

        internal void Unregister(RDOMail message)
        {
            lock (SyncRoot)
            {
                messages.Remove(message.EntryID);
            }
        }

        private void AddDefault(rdoDefaultFolders kind, string name)
        {
            defaultFolders[kind] = RootFolder.Folders.Add(name, (int)kind);
        }
    }

    public interface IRDOFolder
    {
        string Name { get; set; }

        string EntryID { get; }

        string StoreID { get; }

        RDOSession Session { get; }

        RDOFolder Parent { get; }

        RDOFolders Folders { get; }

        RDOItems Items { get; }

        RDOStore Store { get; }

        int DefaultItemType { get; }

        RDOFolder CopyTo(object destinationFolder);

        void MoveTo(object destinationFolder);
    }

    public class RDOFolder : IRDOFolder
    {
        internal RDOFolder(RDOStore store, RDOFolder parent, string name, int defaultItemType)
        {
            Store = store;
            Parent = parent;
            Name = name;
            DefaultItemType = defaultItemType;
            EntryID = RDOStore.NewEntryId();
            Folders = new RDOFolders(this);
            Items = new RDOItems(this);
            store.Register(this);
        }

        public string Name { get; set; }

        public string EntryID { get; private set; }

        public string StoreID
        {
            get { return Store.EntryID; }
        }

        public RDOSession Session
        {
            get { return Store.Session; }
        }

        public RDOFolder Parent { get; internal set; }

        public RDOFolders Folders { get; private set; }

        public RDOItems Items { get; private set; }

        public RDOStore Store { get; private set; }

        public int DefaultItemType { get; private set; }

        /// <summary>
        /// Copies the folder with its items and subfolders into the destination folder.
        /// </summary>
        public RDOFolder CopyTo(object destinationFolder)
        {
            var copy = ((RDOFolder)destinationFolder).Folders.Add(Name, DefaultItemType);
            foreach (RDOMail item in Items.ToList())
            {
                item.CopyTo(copy);
            }
            foreach (RDOFolder folder in Folders.ToList())
            {
                folder.CopyTo(copy);
            }
            return copy;
        }

        public void MoveTo(object destinationFolder)
        {
            var destination = (RDOFolder)destinationFolder;
            Parent.Folders.Remove(this);
            destination.Folders.Attach(this);
        }

    }

    /// <summary>
    /// Subfolders of one folder, 1-based; Item also takes a folder name and gives null for an unknown one.
    /// </summary>
    public class RDOFolders : IEnumerable
    {
        private readonly RDOFolder owner;
        private readonly List<RDOFolder> list = new List<RDOFolder>();

        internal RDOFolders(RDOFolder owner)
        {
            this.owner = owner;
        }

        public int Count
        {
            get { return list.Count; }
        }

        public RDOFolder Item(object index)
        {
            var name = index as string;
            if (name != null)
            {
                return list.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
            }
            return list[Convert.ToInt32(index) - 1];
        }

        public RDOFolder Add(string name, object type = null)
        {
            if (Item(name) != null)
            {
                throw new InvalidOperationException("A folder named '" + name + "' already exists");
            }
            var folder = new RDOFolder(owner.Store, owner, name, type == null ? owner.DefaultItemType : FolderItemType(Convert.ToInt32(type)));
            list.Add(folder);
            return folder;
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }

        internal List<RDOFolder> ToList()
        {
            return list.ToList();
        }

        internal void Remove(RDOFolder folder)
        {
            list.Remove(folder);
        }

        internal void Attach(RDOFolder folder)
        {
            folder.Parent = owner;
            list.Add(folder);
        }

        /// <summary>
        /// Folders.Add takes a default-folder kind (olFolderCalendar, ...); the folder keeps the item type
        /// that kind holds.
        /// </summary>
        private static int FolderItemType(int folderKind)
        {
            switch ((rdoDefaultFolders)folderKind)
            {
                case rdoDefaultFolders.olFolderCalendar:
                    return (int)rdoItemType.olAppointmentItem;
                case rdoDefaultFolders.olFolderContacts:
                    return (int)rdoItemType.olContactItem;
                case rdoDefaultFolders.olFolderJournal:
                    return (int)rdoItemType.olJournalItem;
                case rdoDefaultFolders.olFolderNotes:
                    return (int)rdoItemType.olNoteItem;
                case rdoDefaultFolders.olFolderTasks:
                    return (int)rdoItemType.olTaskItem;
                default:
                    return (int)rdoItemType.olMailItem;
            }
        }
    }
}
