/*
 * Finds items in an Outlook store folder, through Redemption, that duplicate a received item and
 * resolves them. It can delete one side, merge a task into the existing copy, or move the received
 * item into a Conflicts folder. ManageDuplicates calls FindDuplicates, which restricts the parent
 * folder's table with a filter built by GetFilter, then ProceedDuplicates, which tests
 * IsIdenticalItems before acting on the user's selection through Merge, LeaveItem or
 * LeaveItemByDate; Merge and LeaveItemByDate can end in Conflict. Before a task merge changes an
 * item, Backup copies that item, or after a per-folder limit the whole folder, into a Backups
 * folder that GetBackupConflictFolder finds or creates and whose EntryID it caches in the
 * registry. Instance fields carry state from call to call: the EntryIDs already received,
 * per-folder merge counts, and the item pair last written to the merge log. Most methods log
 * exceptions and swallow them, returning 0, false or null instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrivoRio.SyncManager.DublicateManager;
using Microsoft.Win32;
using Redemption;

namespace BrivoRio.SyncManager.DublicateManager
{
    /// <summary>
    /// Keeps its state in instance fields, so the exclusion of earlier received items, the backup
    /// counters and the log header tracking only span calls made on the same instance.
    /// </summary>
    internal class Lib4Dups
    {
        /// <summary>
        /// Returned by Merge and Conflict when the received item is null or the duplicate list is
        /// empty.
        /// </summary>
        private const short ErrUnknown = -100;
        /// <summary>
        /// Returned by Conflict once the received item has been moved into the Conflicts folder and
        /// stamped with its identifier and links.
        /// </summary>
        private const short InfConflict = 9;
        /// <summary>
        /// Returned by FindDuplicates when at least one duplicate is found, and by
        /// ProceedDuplicates when IsIdenticalItems matches and the received item is removed.
        /// </summary>
        private const short InfIdentical = 1;
        /// <summary>
        /// Returned when no duplicates exist, and also by several paths after an exception has been
        /// logged.
        /// </summary>
        private const short InfNoduplicates = 0;
        /// <summary>
        /// Keyed by the EntryID of the folder whose item is being merged; each FolderInfo counts
        /// the single-item backups made there and whether the whole folder has been backed up.
        /// Backup creates the dictionary on first use.
        /// </summary>
        private Dictionary<string, FolderInfo> mergedItems;
        /// <summary>
        /// EntryIDs of every item passed to FindDuplicates on this instance; entries are added and
        /// never removed by the code shown, so an item received earlier is never reported as a
        /// duplicate of a later one.
        /// </summary>
        private List<string> receivedItemsList;
        /// <summary>
        /// Together with lastLoggedItemId, the pair of EntryIDs that last got a header in the merge
        /// log, letting LogMerge group its messages under one header per pair.
        /// </summary>
        private string lastLoggedBaseId;
        private string lastLoggedItemId;

        /// <summary>
        /// Two null bodies count as equal and exactly one null body as different; otherwise both
        /// bodies pass through CleanBody and are compared ignoring case, so "Hello World\r\n"
        /// equals "helloworld", while a tab still counts as a difference.
        /// </summary>
        public static bool CompareBody(IRDOMail item1, IRDOMail item2)
        {
            if (item1.Body == null && item2.Body == null) return true;
            else if (item1.Body != null && item2.Body == null) return false;
            else if (item2.Body != null && item1.Body == null) return false;

            return string.Compare(CleanBody(item1), CleanBody(item2), StringComparison.OrdinalIgnoreCase) == 0;

        }

        /// <summary>
        /// Поиск дубликатов объекта
        /// </summary>
        public short FindDuplicates(RDOMail receivedItem, out RDOMail[] foundItems,
            string folderID = "", string storeID = "",
            EUsrSelection userSelection = EUsrSelection.UsrMergeItems, string sID = "")
        {

            // Assigned before the try so the out parameter holds null on every early return and in
            // the catch path.
            foundItems = null;
            try
            {
                var resultsList = new List<RDOMail>();

                // A null received item yields no duplicates with foundItems still null;
                // ManageDuplicates then returns this 0 unchanged.
                if (receivedItem == null) return InfNoduplicates;
                FTErrorLogger.LogInfo("Received item subject = " + receivedItem.Subject);
                // The received EntryID is recorded before searching, so this item and every item
                // received earlier on this instance are kept out of the result lists below; the
                // Contains check prevents double entries.
                if (receivedItemsList == null) receivedItemsList = new List<string>();
                if (!receivedItemsList.Contains(receivedItem.EntryID))
                {
                    receivedItemsList.Add(receivedItem.EntryID);
                }

                // The search only covers the received item's own parent folder.
                var oFolder = (RDOFolder) receivedItem.Parent;
                FTErrorLogger.LogInfo("Folder name = " + oFolder.Name);
                var oItems = oFolder.Items;
                // The filter belongs to the folder's MAPI table, so restricting it narrows what
                // enumerating oItems returns and what oItems.Count reports.
                var mapiTable = oItems.MAPITable;
                var oFilter = mapiTable.Filter;
                // GetFilter fills the filter in place: for tasks it requires the same subject and
                // start and due dates within a second, for other classes it adds no conditions.
                GetFilter(receivedItem, oFilter);
                if (oFilter == null)
                {
                    FTErrorLogger.LogInfo("Filter is nothing");
                    return InfNoduplicates;
                }
                // Applies the restriction; the Count and the enumeration below see only the
                // filtered rows.
                oFilter.Restrict();
                FTErrorLogger.LogInfo("Subject = " + receivedItem.Subject + " " + oFolder.Name + " count = " + oItems.Count);
                if (oItems.Count == 0) return InfNoduplicates;
                foreach (RDOMail foundItem in oItems)
                {
                    // The received item matches its own filter, so its EntryID is skipped here, as
                    // are all items received earlier on this instance.
                    if (foundItem.EntryID != receivedItem.EntryID && !receivedItemsList.Contains(foundItem.EntryID))
                    {
                        resultsList.Add(foundItem);
                        FTErrorLogger.LogInfo("Added item to list subject = " + foundItem.Subject);
                    }
                }

                short iResult = 0;
                // Only 0 or 1 comes out of this method; the caller reads foundItems for the actual
                // matches.
                if (resultsList.Count > 0) iResult = InfIdentical;
                foundItems = resultsList.ToArray();
                // The folder, items, table and filter COM references are released explicitly; the
                // RDOMail objects placed in foundItems are left alive for the caller.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oFilter);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oItems);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oFolder);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(mapiTable);
                return iResult;
            }
            catch (Exception exc)
            {
                // A failure anywhere above is logged and reported as no duplicates; foundItems
                // stays null unless the array had already been built.
                FTErrorLogger.Log(exc);
            }

            return InfNoduplicates;
        }

        /// <summary>
        /// Resolves the Backups or Conflicts folder in two levels, first the top Duplicate Issues
        /// folder and then the requested subfolder inside it. Each level is tried by the EntryID
        /// cached in the registry, then by its localized name, and is created only when
        /// bDoNotCreate is false. The EntryIDs found are written back to the registry for the next
        /// call; any exception is logged and null returned.
        /// </summary>
        public RDOFolder GetBackupConflictFolder(bool bBackupFolder = true, bool bDoNotCreate = false)
        {
            try
            {
                string sDeletedItems = string.Empty;
                RDOFolder oDuplicateIssuesFolder = null;
                RDOFolder oResultsFolder = null;
                string sFolder;

                // The cached EntryID is resolved against the default store only; a stale or
                // missing ID simply leaves the folder null for the name lookup below.
                string sFolderID = DuplicatesManager.Registry.GetValue(DuplicatesManager.RegistryPathDefault,
                    "DuplicateIssues", "");

                try
                {
                    if (!string.IsNullOrEmpty(sFolderID))
                        oDuplicateIssuesFolder = (RDOFolder) DuplicatesManager.RdoSession.GetFolderFromID(sFolderID,
                            DuplicatesManager.RdoSession.Stores.DefaultStore.EntryID, Type.Missing);
                }
                catch
                {
                }

                try
                {
                    // Falls back to a folder with the localized name directly under the parent of
                    // the Inbox.
                    if (oDuplicateIssuesFolder == null)
                        oDuplicateIssuesFolder = DuplicatesManager
                            .RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Parent.Folders.Item(
                                DuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"));
                }
                catch
                {
                }

                try
                {
                    if (oDuplicateIssuesFolder != null &&
                        oDuplicateIssuesFolder.Parent.EntryID ==
                        DuplicatesManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems).
                            EntryID)
                    {
                        // the folder lies in the Mailbox root Deleted Items folder: save its entryid,
                        // so that we can detect and avoid folders inside it
                        sDeletedItems = oDuplicateIssuesFolder.EntryID;
                        // Clearing the reference forces the creation step below to make a new
                        // Duplicate Issues folder, so one inside Deleted Items is never used.
                        oDuplicateIssuesFolder = null;
                    }
                }
                catch
                {
                }

                try
                {
                    if (oDuplicateIssuesFolder == null && !bDoNotCreate)
                        oDuplicateIssuesFolder = (RDOFolder) DuplicatesManager
                            .RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Parent.Folders.Add(
                                DuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"));
                }
                catch
                {
                }

                // With creation allowed, ending up without the folder is an error; with
                // bDoNotCreate set the method goes on with a null folder.
                if (oDuplicateIssuesFolder == null && !bDoNotCreate)
                    throw new Exception("Can't get and create \'Duplicate Issues\' folder");

                // bBackupFolder picks the subfolder: true for Backups, used by Backup and
                // BackupFolder, false for Conflicts, used by Conflict.
                if (bBackupFolder)
                {
                    sFolder = DuplicatesManager.GetLocalizedText("CLib4Dups", "BackupsFolder");
                    sFolderID = Convert.ToString(DuplicatesManager.Registry.GetValue(
                        DuplicatesManager.RegistryPathDefault, "BackupsFolder", ""));
                }
                else
                {
                    sFolder = DuplicatesManager.GetLocalizedText("CLib4Dups", "ConflictsFolder");
                    sFolderID = Convert.ToString(DuplicatesManager.Registry.GetValue(
                        DuplicatesManager.RegistryPathDefault, "ConflictsFolder", ""));
                }

                try
                {
                    if (!string.IsNullOrEmpty(sFolderID))
                        oResultsFolder = (RDOFolder) DuplicatesManager.RdoSession.GetFolderFromID(sFolderID,
                            DuplicatesManager.RdoSession.Stores.DefaultStore.EntryID, Type.Missing);
                }
                catch
                {
                }

                try
                {
                    // The name lookup goes through the Duplicate Issues folder, so when that
                    // folder is null this throws and the empty catch leaves oResultsFolder null.
                    if (oResultsFolder == null) oResultsFolder = oDuplicateIssuesFolder.Folders.Item(sFolder);
                }
                catch
                {
                }

                // detect and avoid folders in the Deleted Items folder of the Mailbox root
                if (oResultsFolder != null && oResultsFolder.Parent != null)
                {
                    // Rejects a subfolder whose parent is the Deleted Items folder itself, or the
                    // Duplicate Issues folder found inside Deleted Items, whose EntryID
                    // sDeletedItems holds.
                    if (oResultsFolder.Parent.EntryID ==
                        DuplicatesManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems).
                            EntryID)
                        oResultsFolder = null;
                    if (oResultsFolder != null && oResultsFolder.Parent.EntryID == sDeletedItems)
                        oResultsFolder = null;
                }

                try
                {
                    if (oResultsFolder == null && !bDoNotCreate)
                        oResultsFolder = (RDOFolder) oDuplicateIssuesFolder.Folders.Add(sFolder);
                }
                catch
                {
                }

                if (oResultsFolder == null && !bDoNotCreate)
                    throw new Exception("Can't get and create \'" + (bBackupFolder ? "Backups" : "Conflicts") +
                                        "\' folder");

                // Both EntryIDs are stored on every successful pass, refreshing the cache after a
                // name lookup or creation; if either folder is null here, as can happen with
                // bDoNotCreate, the dereference throws and the catch returns null.
                DuplicatesManager.Registry.SetValue(DuplicatesManager.RegistryPathDefault, "DuplicateIssues",
                    oDuplicateIssuesFolder.EntryID, RegistryValueKind.String);
                if (bBackupFolder)
                    DuplicatesManager.Registry.SetValue(DuplicatesManager.RegistryPathDefault, "BackupsFolder",
                        oResultsFolder.EntryID, RegistryValueKind.String);
                else
                    DuplicatesManager.Registry.SetValue(DuplicatesManager.RegistryPathDefault, "ConflictsFolder",
                        oResultsFolder.EntryID, RegistryValueKind.String);

                return oResultsFolder;
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
                return null;
            }
        }

        /// <summary>
        /// Обработка конфликтов (поиск и слияние дубликатов)
        /// </summary>
        public short ManageDuplicates(RDOMail receivedItem,
            string folderID = "", string storeID = "",
            EUsrSelection userSelection = EUsrSelection.UsrMergeItems, string sID = "")
        {
            try
            {
                RDOMail[] foundItems;
                // Runs the search and then resolves duplicates only if the search returned some.
                var iRes = FindDuplicates(receivedItem, out foundItems, "", "", userSelection);

                if (foundItems == null || foundItems.Length == 0)
                    return iRes;

                // The code returned now comes from ProceedDuplicates: 1 for identical items, a
                // selection value, 9 after a conflict, or 0.
                return ProceedDuplicates(receivedItem, foundItems, userSelection);
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return 0;
        }

        /// <summary>
        /// Слияние дубликатов
        /// </summary>
        /// <param name="receivedItem">объект, процесс обмена над которым вызывает слияние.</param>
        /// <param name="foundItemsList">список объектов - дубликатов.</param>
        /// <param name="sIdentificator">Уникальный идентификатор объекта receivedItem. По умолчанию = "", используется только для Conflict.</param>
        /// <returns>Короткое целочисленное (0 в случае неудачи), отражающее результат процесса слияния.
        /// -100 => ERR_UNKNOWN (неизвестная ошибка).
        /// 0 => INF_NODUPLICATES (дубликаты не найдены или найдены, но не сливались).
        /// 2 => INF_MERGED (успешное слияние созданного объекта и найденных дубликатов).
        /// 9 => INF_CONFLICT (объекты отличаются; создаваемый объект перемещается в специальную папку conflict).</returns>
        public short Merge(RDOMail receivedItem, ICollection<RDOMail> foundItemsList, string sIdentificator = "")
        {

            // Only found items with the received item's message class take part, and once a task
            // merge succeeds the method returns at once, so the remaining found items are left
            // alone.
            try
            {
                var bMerged = false;
                var bCallConflict = false;

                // Null or empty input is reported as -100 rather than 0, so callers can tell it
                // from a clean no-merge result.
                if (receivedItem == null || foundItemsList.Count == 0)
                {
                    return ErrUnknown;
                }

                foreach (var oItem in foundItemsList)
                {
                    // Items of another message class are skipped; if none matches, nothing changes
                    // and 0 is returned.
                    if (oItem.MessageClass == receivedItem.MessageClass)
                    {
                        var oBaseItem = oItem;
                        var oMergeItem = receivedItem;

                        // Task merge: the existing item is the base that absorbs values from the
                        // received item, and the received item is deleted afterwards.
                        switch (receivedItem.MessageClass)
                        {
                            case "IPM.Task":
                            {
                                var oMergeItemTask = (RDOTaskItem) oMergeItem;
                                var oBaseItemTask = (RDOTaskItem) oBaseItem;
                                // The existing item is backed up before any property changes;
                                // Backup may copy only this item, copy the whole folder, or do
                                // nothing, depending on its limits and the store kind.
                                Backup(oItem);
                                // Importance keeps the higher of the two values: a received High
                                // replaces a base Normal, but a received Low leaves Normal in
                                // place.
                                if (oMergeItemTask.Importance > oBaseItemTask.Importance)
                                {
                                    oBaseItemTask.Importance = oMergeItemTask.Importance;
                                    LogMerge(oBaseItemTask, oMergeItemTask, DuplicatesManager.DebugMode, "Merged Importance");
                                }

                                // Sensitivity follows the same rule, taking the received value
                                // only when it is greater.
                                if (oMergeItemTask.Sensitivity > oBaseItemTask.Sensitivity)
                                {
                                    oBaseItemTask.Sensitivity = oMergeItemTask.Sensitivity;
                                    LogMerge(oBaseItemTask, oMergeItemTask, DuplicatesManager.DebugMode, "Merged Sensitivity");
                                }

                                // Categories missing from the base are appended in memory and
                                // persisted by the Save below.
                                MergeCategories(oMergeItemTask, oBaseItemTask);
                                // bChanged is true only when MergeAttachments failed with a logged
                                // exception; in that case the base is not saved, the received item
                                // is not deleted and bMerged stays false.
                                var bChanged = !MergeAttachments((RDOMail) oMergeItemTask, oBaseItemTask);
                                var sBaseBody = CleanBody(oBaseItemTask);
                                var sMergeBody = CleanBody(oMergeItemTask);

                                // The received body is copied, with its format, only when the base
                                // body is empty after CleanBody; a base body of "\r\n  " is
                                // replaced, while any non-empty base body is kept even if it
                                // differs.
                                if ((sBaseBody.Length == 0) && (sMergeBody.Length != 0))
                                {
                                    oBaseItemTask.Body = oMergeItemTask.Body;
                                    oBaseItemTask.BodyFormat = oMergeItemTask.BodyFormat;
                                    LogMerge(oBaseItemTask, oMergeItemTask, DuplicatesManager.DebugMode, "Merged Notes");
                                }

                                // Saving the base must come before deleting the received item, so
                                // the merged values are stored before their source is gone.
                                if (!bChanged)
                                {
                                    oBaseItemTask.Save();
                                    oMergeItemTask.Delete();
                                    bMerged = true;
                                }

                                break;
                            }
                            // These classes are recognized but not merged: nothing changes, no
                            // conflict is flagged, and the loop moves on to the next found item.
                            case "IPM.Appointment":
                            case "IPM.Contact":
                            case "IPM.Mail":
                            case "IPM.Note":
                            case "IPM.Activity":
                            case "IPM.Post":
                                break;
                            // Any other message class marks a conflict, handled after the loop
                            // ends.
                            default:
                                LogMerge(oBaseItem, oMergeItem, DuplicatesManager.DebugMode,
                                    "Can't merge, called conflict, MessageClass = " + receivedItem.MessageClass);
                                bCallConflict = true;
                                break;
                        }
                        // bMerged is only set in the task branch, so this return means a task was
                        // merged.
                        if (bMerged)
                            return (short) EUsrSelection.UsrMergeItems;
                    }
                }
                // Conflict runs only when no task merge returned first and at least one same-class
                // item had an unhandled class.
                if (bCallConflict)
                    return Conflict(receivedItem, foundItemsList, sIdentificator);
            }
            catch (Exception ex)
            {
                FTErrorLogger.Log(ex);
            }

            return InfNoduplicates;
        }

        public short ProceedDuplicates(RDOMail receivedItem, ICollection<RDOMail> duplicates,
            EUsrSelection userSelection = EUsrSelection.UsrMergeItems, string sIdentificator = "")
        {
            // Stays 0 for a selection not listed below or when an exception is logged.
            short iResult = 0;
            try
            {
                // Identical items take priority over the user's selection: LeaveItem deletes the
                // received item and 1 is returned whatever LeaveItem reported.
                if (IsIdenticalItems(receivedItem, duplicates))
                {
                    LeaveItem(receivedItem, duplicates, true, sIdentificator);
                    return InfIdentical;
                }

                switch (userSelection)
                {
                    case EUsrSelection.UsrMergeItems:
                        iResult = Merge(receivedItem, duplicates, sIdentificator);
                        break;
                    case EUsrSelection.UsrLeaveExistingItem:
                        iResult = LeaveItem(receivedItem, duplicates, true, sIdentificator);
                        break;
                    case EUsrSelection.UsrLeaveReceivedItem:
                        iResult = LeaveItem(receivedItem, duplicates, false, sIdentificator);
                        break;
                    // Keep both changes no items and returns the selection's own numeric value.
                    case EUsrSelection.UsrKeepBothItems:
                        iResult = (short) userSelection;
                        break;
                    // The older and newer choices compare LastModificationTime in LeaveItemByDate.
                    case EUsrSelection.UsrLeaveOlderItem:
                        iResult = LeaveItemByDate(receivedItem, duplicates, true, sIdentificator);
                        break;
                    case EUsrSelection.UsrLeaveNewerItem:
                        iResult = LeaveItemByDate(receivedItem, duplicates, false, sIdentificator);
                        break;
                }
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return iResult;
        }

        /// <summary>
        /// Removes only CR, LF and space characters; tabs and other whitespace remain. A null body
        /// becomes an empty string, so callers can take Length without a null check.
        /// </summary>
        private static string CleanBody(IRDOMail item1)
            => (item1.Body ?? string.Empty).Replace("\r", string.Empty).Replace("\n", string.Empty).Replace(" ", string.Empty);


        /// <summary>
        /// Maps a folder's default item type to the rdoDefaultFolders value that CopyOlFolder
        /// passes to Folders.Add as the new folder's type. Distribution lists share the Contacts
        /// type, posts and unknown types the Inbox type, and a null folder is logged and yields 0.
        /// </summary>
        private static int GetFolderType(RDOFolder oFolder)
        {
            try
            {
                if (oFolder == null) throw new ArgumentNullException();

                switch ((rdoItemType) oFolder.DefaultItemType)
                {
                    case rdoItemType.olAppointmentItem:
                        return (int)rdoDefaultFolders.olFolderCalendar;
                    case rdoItemType.olContactItem:
                        return (int)rdoDefaultFolders.olFolderContacts;
                    case rdoItemType.olDistributionListItem:
                        return (int)rdoDefaultFolders.olFolderContacts;
                    case rdoItemType.olJournalItem:
                        return (int)rdoDefaultFolders.olFolderJournal;
                    case rdoItemType.olMailItem:
                        return (int)rdoDefaultFolders.olFolderInbox;
                    case rdoItemType.olNoteItem:
                        return (int)rdoDefaultFolders.olFolderNotes;
                    case rdoItemType.olPostItem:
                        return (int)rdoDefaultFolders.olFolderInbox;
                    case rdoItemType.olTaskItem:
                        return (int)rdoDefaultFolders.olFolderTasks;

                    default:
                        return (int)rdoDefaultFolders.olFolderInbox;
                }
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return 0;
        }

        /// <summary>
        /// Refuses backups for IMAP4, Hotmail and EAS stores and for items with no store; every
        /// other store kind allows them, and the store reference is released in finally on every
        /// path.
        /// </summary>
        private bool IsBackupSupported(IRDOMail item)
        {
            IRDOStore oStore = null;
            try
            {
                oStore = item.Store;
                if (oStore == null)
                    return false;

                switch (oStore.StoreKind)
                {
                    case TxStoreKind.skIMAP4:
                    case TxStoreKind.skHotmail:
                    case TxStoreKind.skEAS:
                        return false;
                }
            }
            finally
            {
                if (oStore != null)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oStore);
            }

            return true;
        }

        /// <summary>
        /// Same store-kind rule as the item overload, applied to whole folders in BackupFolder.
        /// </summary>
        private bool IsBackupSupported(IRDOFolder folder)
        {
            IRDOStore oStore = null;
            try
            {
                oStore = folder.Store;
                if (oStore == null)
                    return false;
                switch (oStore.StoreKind)
                {
                    case TxStoreKind.skIMAP4:
                    case TxStoreKind.skHotmail:
                    case TxStoreKind.skEAS:
                        return false;
                }
            }
            finally
            {
                if (oStore != null)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oStore);
            }

            return true;
        }

        /// <summary>
        /// Создание резервной копии
        /// </summary>
        private void Backup(IRDOMail item)
        {
            // Stores where backups are refused are skipped before any other work.
            if (!IsBackupSupported(item))
                return;

            try
            {
                FolderInfo oFolderInfo = null;
                RDOMail oBackupItem = null; //--копия объекта в бэкап-папке

                if (item == null) return;

                // The registry value BackupDuringMerge defaults to "1"; any other value turns
                // merge backups off.
                var oCurrentFolder = (RDOFolder)item.Parent;
                //--проверка параметра, отвечающего за создание резервной копии перед процессом объединения
                if (DuplicatesManager.Registry.GetValue(DuplicatesManager.RegistryPathDefault, "BackupDuringMerge", "1") != "1")
                    return;

                // The dictionary is created on the first call, when no folder can have an entry
                // yet, so the key lookup is only needed later.
                if (mergedItems == null)
                {
                    mergedItems = new Dictionary<string, FolderInfo>();
                }
                else if(mergedItems.ContainsKey(oCurrentFolder.EntryID))
                    oFolderInfo = mergedItems[oCurrentFolder.EntryID];
                
                if (oFolderInfo == null)
                {
                    oFolderInfo = new FolderInfo
                    {
                        EntryID = oCurrentFolder.EntryID, //--идентификатор текущей папки
                        StoreID = oCurrentFolder.StoreID //--идентификатор хранилища
                    };
                }
                else
                {
                    if (oFolderInfo.Backed)
                        return;
                    else
                    {
                        // The entry is removed now and added back below, so Add can store the
                        // updated FolderInfo under the same key without a duplicate-key error.
                        mergedItems.Remove(oCurrentFolder.EntryID);
                        // SafeMergeLimit, default 15, caps single-item backups per folder. With
                        // 15, calls 1 to 15 each copy one item and raise MergeCount to 15; call 16
                        // sees 15 equal the limit, marks the folder Backed and copies the whole
                        // folder; later calls return at the Backed check. A non-numeric value
                        // makes int.Parse throw, which is logged and skips the backup.
                        var mergeCount = int.Parse(DuplicatesManager.Registry.GetValue(DuplicatesManager.RegistryPathDefault, "SafeMergeLimit", "15"));
                        if (oFolderInfo.MergeCount == mergeCount)
                        {
                            oFolderInfo.Backed = true;
                            mergedItems.Add(oFolderInfo.EntryID, oFolderInfo);
                            //--для предотвращения бэкапирования только одного объекта, последующие процессы объединения будут игнорированы
                            //--и вместо этого будет сделана резервная копия папки целиком.
                            BackupFolder(oCurrentFolder);
                            //--процедура бэкапирования папки
                            return;
                        }
                    }
                }
                // A new entry, or one still below the limit: this merge is counted and only the
                // item is copied.
                oFolderInfo.MergeCount++;
                mergedItems.Add(oFolderInfo.EntryID, oFolderInfo);
                var oBackupConflictFolder = GetBackupConflictFolder(true, false);
                if (oBackupConflictFolder == null) return;
                // CopyTo does not hand back the new copy here, so it is looked up in the backup
                // folder next.
                item.CopyTo(oBackupConflictFolder);
                
                try
                {
                    // The last item by index is taken as the fresh copy; if the lookup throws, the
                    // copy simply stays as it is.
                    oBackupItem = oBackupConflictFolder.Items[oBackupConflictFolder.Items.Count];
                }
                catch
                {
                }

                if (oBackupItem != null)
                {
                    oBackupItem.UnRead = true;
                    // Save persists the UnRead change on the copy in the store.
                    oBackupItem.Save();
                }

                oCurrentFolder = null;
                oBackupConflictFolder = null;
                oFolderInfo = null;
            }
            catch (Exception ex)
            {
                FTErrorLogger.Log(ex);
            }
        }
        /// <summary>
        /// Метод бэкапирования папки
        /// </summary>
        /// <param name="oFolder">папка, для бэкапирования</param>
        private void BackupFolder(RDOFolder oFolder)
        {
            if (!IsBackupSupported(oFolder))
                return;

            try
            {
                RDOFolder oResultsFolder = null, oBackupFolder = null;
                string subName = null;
                DateTime dtCurrent = default(DateTime);
                string sDateTime = null;

                if (oFolder == null) return;

                // Whole-folder copies go into the same Backups subfolder as single-item copies.
                oResultsFolder = GetBackupConflictFolder(true, false);

                if (oResultsFolder == null) return;

                dtCurrent = DateTime.Now;
                // A 12-hour timestamp with the AM/PM designator where the culture has one, else a
                // 24-hour one.
                if (!string.IsNullOrEmpty(dtCurrent.ToString("tt")))
                {
                    // At 2:05 PM in a culture with an AM/PM designator the time part reads 2_5_PM;
                    // the 24-hour form below would give 14_05 instead.
                    sDateTime = dtCurrent.ToString("yyyy_MM_dd_h_m_tt");
                }
                else
                {
                    sDateTime = dtCurrent.ToString("yyyy_MM_dd_HH_mm");
                }

                subName = oFolder.Name;
                // If a backup with this folder name already exists, the copy is made elsewhere
                // (in UpdFolder, or else beside the results folder), renamed with a timestamp and
                // moved in. The source folder itself stays where it is.
                if (oResultsFolder.Folders.Item(subName) != null)
                {
                    //--если в папке-хранилище уже есть копии папок с таким же названием ищем и создаем папку
                    //--с именем, соответствующим копируемой папке
                    try
                    {
                        // DuplicatesManager.UpdFolder is resolved by its EntryID and StoreID to a
                        // staging destination; any failure leaves oBackupFolder null and the copy
                        // is staged beside the results folder instead.
                        oBackupFolder = (RDOFolder) DuplicatesManager.RdoSession.GetFolderFromID(
                            DuplicatesManager.UpdFolder.EntryID, DuplicatesManager.UpdFolder.StoreID);
                    }
                    catch
                    {
                    }
                    if (oBackupFolder == null)
                    {
                        // CopyOlFolder returns null when the destination already holds a folder
                        // with the same name, so the copy is made outside oResultsFolder, renamed
                        // with the timestamp and only then moved in; a null copy makes the next
                        // line throw, which the outer catch logs.
                        var oCopy = CopyOlFolder(oFolder, oResultsFolder.Parent);
                        oCopy.Name = (subName + "_" + sDateTime);
                        oCopy.MoveTo(oResultsFolder);
                    }
                    else
                    {
                        var oCopy = CopyOlFolder(oFolder, oBackupFolder);
                        oCopy.Name = (subName + "_" + sDateTime);
                        oCopy.MoveTo(oResultsFolder);
                    }
                }
                else
                {
                    // No name clash, so the copy is made in place and then renamed, for example
                    // Tasks becoming Tasks_ followed by the timestamp.
                    var oCopy = CopyOlFolder(oFolder, oResultsFolder);
                    oCopy.Name = (subName + "_" + sDateTime);
                }
            }
            catch (Exception ex)
            {
                FTErrorLogger.Log(ex);
            }
        }
        /// <summary>
        /// Проверка аттачей на соответствие
        /// </summary>
        /// <param name="oReceivedItem">входящий объект</param>
        /// <param name="oItem">объект в Outlook</param>
        /// <returns></returns>
        private bool CheckAttachments(RDOMail oReceivedItem, RDOMail oItem)
        {
            // Attachments are compared by file name only, ignoring case; contents and sizes are
            // not checked.
            try
            {
                var bFoundSame = false;

                // The non-short-circuit | evaluates both operands; either null means the items are
                // not treated as equal.
                if (oReceivedItem == null | oItem == null) return false;

                // Equal counts are required first, so checking names one way, from received to
                // existing, is enough to decide the result below.
                if (oReceivedItem.Attachments.Count != oItem.Attachments.Count)
                    return false;

                if (oReceivedItem.Attachments.Count == 0)
                    return true;

                // Every received name must appear among the existing attachments: the inner loop
                // stops at the first match, and the method returns false at the first name with
                // none.
                foreach (RDOAttachment oRecAtt in oReceivedItem.Attachments)
                {
                    foreach (RDOAttachment oOldAtt in oItem.Attachments)
                    {
                        if (
                            string.Compare(oRecAtt.FileName, oOldAtt.FileName,
                                StringComparison.OrdinalIgnoreCase) != 0)
                        {
                            bFoundSame = false;
                        }
                        else
                        {
                            bFoundSame = true;
                            break;
                        }
                    }
                    if (!bFoundSame)
                        return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                FTErrorLogger.Log(ex);
                return false;
            }
        }
        /// <summary>
        /// Проверка повторений
        /// </summary>
        /// <param name="receivedItem">входящий объект</param>
        /// <param name="existingItem">объект в Outlook</param>
        /// <returns></returns>
        private bool CheckRecurrence(RDOMail receivedItem, RDOMail existingItem)
        {
            // Stays false unless the full pattern comparison succeeds; the catch returns it
            // unchanged.
            var bEquals = false;
            RDORecurrencePattern oRecurrencePattern1 = null;
            RDORecurrencePattern oRecurrencePattern2 = null;
            rdoRecurrenceType? iRecType1 = null;
            rdoRecurrenceType? iRecType2 = null;

            try
            {
                if (receivedItem == null | existingItem == null)
                    return false;


                // Appointments skip pattern reading, leaving both types null, which the check
                // below treats as equal.
                switch (receivedItem.MessageClass)
                {
                    case "IPM.Appointment":
                        break;
                    case "IPM.Task":
                        // Patterns are read only for recurring tasks; a failure here leaves the
                        // types null, so that side is treated like a non-recurring task.
                        try
                        {
                            var oRecurrenceItem = (RDOTaskItem) receivedItem;
                            if (oRecurrenceItem.IsRecurring)
                            {
                                oRecurrencePattern1 = (RDORecurrencePattern) oRecurrenceItem.GetRecurrencePattern();
                                iRecType1 = oRecurrencePattern1.RecurrenceType;
                            }

                            var oRecurrenceItemExisting = (RDOTaskItem) existingItem;
                            if (oRecurrenceItemExisting.IsRecurring)
                            {
                                oRecurrencePattern2 =
                                    (RDORecurrencePattern) oRecurrenceItemExisting.GetRecurrencePattern();
                                iRecType2 = oRecurrencePattern2.RecurrenceType;
                            }
                        }
                        catch
                        {
                        }

                        break;
                    // Any other message class counts as not equal.
                    default:
                        return false;
                }

                // With neither side recurring, null equals null and the result is true; with only
                // one side recurring, the result is false.
                if (!(iRecType1.HasValue && iRecType2.HasValue)) //--если хотя бы одна не повторяющаяся
                    return iRecType1 == iRecType2;

                // Both recurring: the types must match, then every listed field; Description is
                // compared ignoring case, and Exceptions only by count.
                if (oRecurrencePattern1.RecurrenceType == oRecurrencePattern2.RecurrenceType)
                {
                    if (
                        oRecurrencePattern1.DayOfMonth == oRecurrencePattern2.DayOfMonth &&
                        oRecurrencePattern1.DayOfWeekMask == oRecurrencePattern2.DayOfWeekMask &&
                        string.Compare(oRecurrencePattern1.Description, oRecurrencePattern2.Description,
                            StringComparison.OrdinalIgnoreCase) == 0 &&
                        oRecurrencePattern1.Duration == oRecurrencePattern2.Duration &&
                        oRecurrencePattern1.EndTime == oRecurrencePattern2.EndTime &&
                        oRecurrencePattern1.Exceptions.Count == oRecurrencePattern2.Exceptions.Count &&
                        oRecurrencePattern1.Instance == oRecurrencePattern2.Instance &&
                        oRecurrencePattern1.Interval == oRecurrencePattern2.Interval &&
                        oRecurrencePattern1.MonthOfYear == oRecurrencePattern2.MonthOfYear &&
                        oRecurrencePattern1.NoEndDate == oRecurrencePattern2.NoEndDate &&
                        oRecurrencePattern1.Occurrences == oRecurrencePattern2.Occurrences &&
                        oRecurrencePattern1.PatternEndDate == oRecurrencePattern2.PatternEndDate &&
                        oRecurrencePattern1.PatternStartDate == oRecurrencePattern2.PatternStartDate &&
                        oRecurrencePattern1.REgenerate == oRecurrencePattern2.REgenerate &&
                        oRecurrencePattern1.StartTime == oRecurrencePattern2.StartTime)
                    {
                        bEquals = true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                FTErrorLogger.Log(ex);
            }

            return bEquals;
        }
        /// <summary>
        /// Процесс конфликта
        /// </summary>
        /// <param name="receivedItem">входящий объект</param>
        /// <param name="foundItemsList">список найденых дубликатов</param>
        /// <param name="sIdentificator">индентификатор</param>
        /// <returns></returns>
        private short Conflict(RDOMail receivedItem, ICollection<RDOMail> foundItemsList, string sIdentificator = "")
        {
            // Stores where backups are refused get no conflict handling either: 0 is returned and
            // the received item stays where it was.
            if (!IsBackupSupported(receivedItem))
                return 0;

            try
            {
                RDOFolder oBackupConflictFolder = null;

                TableFilter oFilter = null;

                RDOItems oTableItems = null;
                MAPIUtils oMapiUtils = null;
                var iPropID = 0;

                // no merge => INF_CONFLICT;
                if (receivedItem == null | foundItemsList.Count == 0)
                    return ErrUnknown;

                // false selects the Conflicts subfolder rather than Backups.
                oBackupConflictFolder = GetBackupConflictFolder(false, false);

                if (oBackupConflictFolder == null)
                    return 0;
                // The named string property Lib4Dups_Identification is resolved to a property tag,
                // and adding 30 (0x1E) sets the MAPI 8-bit string type on it.
                iPropID = receivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}",
                    "Lib4Dups_Identification") + 30;
                oTableItems = oBackupConflictFolder.Items;
                // The filter on the conflicts folder becomes an AND holding one content condition:
                // items whose identification value equals sIdentificator as a whole string,
                // ignoring case.
                oFilter = oTableItems.MAPITable.Filter;

                // see: http://www.dimastr.com/redemption/rdotableitems.htm
                // Restriction types defined in mapidefs.h are:
                // RES_AND = $0000; RES_OR = $0001; RES_NOT = $0002;
                // RES_CONTENT = $0003; RES_PROPERTY = $0004; RES_COMPAREPROPS = $0005;
                // RES_BITMASK = $0006; RES_SIZE = $0007; RES_EXIST = $0008;
                // RES_SUBRESTRICTION = $0009; RES_COMMENT = $000A


                var oRes = (RestrictionAnd) oFilter.SetKind(RestrictionKind.RES_AND);
                var oContent = (RestrictionContent) oRes.Add(RestrictionKind.RES_CONTENT);
                oContent.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                oContent.ulPropTag = iPropID;
                oContent.lpProp = sIdentificator;

                oFilter.Restrict();
                // Any conflict item already stamped with the same identifier is deleted first, so
                // the conflicts folder holds at most one copy per identifier; from the last one
                // down, so no index shifts past one not yet seen. Without an identifier no item is
                // known to be the same conflict, and none is deleted.
                for (var i = string.IsNullOrEmpty(sIdentificator) ? 0 : oTableItems.Count; i > 0; i--)
                {
                    try
                    {
                        oTableItems[i].Delete();
                    }
                    catch
                    {
                    }
                }
                // Move returns the moved item, so receivedItem is reassigned and the later
                // property writes go to the copy in the Conflicts folder.
                receivedItem = receivedItem.Move(oBackupConflictFolder);
                LogMerge(receivedItem, receivedItem, DuplicatesManager.DebugMode, "Item moved to Conflicts folder");

                // A MAPIUtils COM object is created from its class ID to write properties directly
                // through the item's MAPIOBJECT.
                oMapiUtils =
                    (MAPIUtils)
                        Activator.CreateInstance(
                            Type.GetTypeFromCLSID(new Guid("4A5E947E-C407-4DCC-A0B5-5658E457153B")));

                receivedItem.UnRead = true;
                // Stamping the identifier lets a later conflict with the same identifier find and
                // delete this item in the loop above.
                oMapiUtils.HrSetOneProp(receivedItem.MAPIOBJECT, iPropID, sIdentificator,
                    true);

                // Each original gets its own numbered property: with two duplicates,
                // Lib4Dups_LinkToOriginal_1 and _2 hold their EntryIDs in list order, each tag
                // again typed as an 8-bit string by adding 30.
                var iItemNumber = 0;
                foreach (var oOriginal in foundItemsList)
                {
                    LogMerge(receivedItem, receivedItem, DuplicatesManager.DebugMode, "Original ID = " + oOriginal.EntryID);
                    iItemNumber++;
                    iPropID = receivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}",
                        "Lib4Dups_LinkToOriginal_" + iItemNumber) + 30;
                    oMapiUtils.HrSetOneProp(receivedItem.MAPIOBJECT, iPropID, oOriginal.EntryID,
                        true);

                }

                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBackupConflictFolder);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oFilter);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oTableItems);
                oMapiUtils.Cleanup();
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oMapiUtils);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRes);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oContent);

                return InfConflict;
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return 0;
        }
        /// <summary>
        /// Копируем папку Outlook
        /// </summary>
        /// <param name="oFolder">копируемая папка</param>
        /// <param name="oDestinationFolder">папка, в которую нужно скопировать</param>
        /// <returns></returns>
        private RDOFolder CopyOlFolder(RDOFolder oFolder, IRDOFolder oDestinationFolder)
        {
            // Returns null when either argument is null, which is logged, or when the destination
            // already has a folder of this name; otherwise it returns the copy.
            try
            {
                RDOFolder oSubFolder = null;

                if (oFolder == null || oDestinationFolder == null) throw new ArgumentNullException();

                string folderName = oFolder.Name;
                try
                {
                    oSubFolder = oDestinationFolder.Folders.Item(folderName);
                }
                catch
                {
                }

                if (oSubFolder != null)
                    return null;

                // A folder without subfolders is copied whole by CopyTo and the copy is then found
                // by name in the destination.
                if (oFolder.Folders.Count == 0)
                {
                    oFolder.CopyTo(oDestinationFolder);
                    return oDestinationFolder.Folders.Item(folderName);
                }

                // With subfolders, a new folder of the matching type is created and only the
                // folder's own items are copied into it.
                var oNewFolder = oDestinationFolder.Folders.Add(folderName, GetFolderType(oFolder));
                foreach (var o in oFolder.Items)
                {
                    ((RDOMail) o).CopyTo(oNewFolder);
                }
                return oNewFolder;
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return null;
        }
        /// <summary>
        /// Создание фильтра. позволяющего сократить количество просматриваемых объектов при поиске дубликатов.
        /// </summary>
        /// <param name="oItem">входящий объект</param>
        /// <param name="oFilter">фильтр</param>
        private void GetFilter(RDOMail oItem, TableFilter oFilter)
        {
            try
            {
                // A null argument is logged and the filter is left unchanged.
                if (oItem == null || oFilter == null) throw new ArgumentNullException();

                // The root is set to AND before the class switch; only IPM.Task adds conditions,
                // so for every other class the root stays an AND with no children.
                var oRes = (RestrictionAnd) oFilter.SetKind(RestrictionKind.RES_AND);
                switch (oItem.MessageClass)
                {
                    case "IPM.Appointment":
                        break;
                    case "IPM.Contact":
                        break;
                    case "IPM.DistList":
                        break;
                    case "IPM.Activity":
                        break;
                    case "IPM.Mail":
                        break;
                    case "IPM.Note":
                        break;
                    case "IPM.Post":
                        break;
                    case "IPM.StickyNote":
                        break;
                    case "IPM.Task":
                        // All task conditions sit in a nested AND under the root, so a matching
                        // task must satisfy every one of them.
                        var oResTask = (RestrictionAnd) oRes.Add(RestrictionKind.RES_AND);
                        var oSubjectContent = (RestrictionContent) oResTask.Add(RestrictionKind.RES_CONTENT);
                        // The whole subject has to match, ignoring case and non-spacing
                        // characters.
                        oSubjectContent.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE | ContentFuzzyLevel.FL_IGNORENONSPACE;
                        // 0x0037001E is the MAPI subject property tag with the 8-bit string type,
                        // matching the string set as lpProp next.
                        oSubjectContent.ulPropTag = 0x0037001E;
                        oSubjectContent.lpProp = oItem.Subject;
                        // Failures in this block are swallowed, so the filter keeps the subject
                        // condition and any date conditions added before the failure.
                        try
                        {
                            // The date is a named property in the task property set, and adding
                            // 0x40 gives its tag the MAPI time type. If the received task has a
                            // value, a match must lie within one second either way: 10:00:00 gives
                            // the inclusive range 09:59:59 to 10:00:01.
                            if (oItem[oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33028) + 0x40] !=
                                null)
                            {
                                var date = Convert.ToDateTime(oItem[oItem.GetIDsFromNames(
                                    "{00062003-0000-0000-C000-000000000046}", 33028) + 0x40]);
                                var oTaskStartTime = (RestrictionProperty)
                                    oResTask.Add(RestrictionKind.RES_PROPERTY);
                                oTaskStartTime.relop = PropsRelop.RELOP_LE;
                                oTaskStartTime.ulPropTag = oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33028) + 0x40;
                                oTaskStartTime.lpProp = date.AddSeconds(1);

                                var oTaskStartTime1 = (RestrictionProperty)
                                    oResTask.Add(RestrictionKind.RES_PROPERTY);
                                oTaskStartTime1.relop = PropsRelop.RELOP_GE;
                                oTaskStartTime1.ulPropTag = oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33028) + 0x40;
                                oTaskStartTime1.lpProp = date.AddSeconds(-1);
                            }
                            else
                            {
                                // Without a value, matching tasks must lack the property entirely,
                                // so a dated task never matches an undated one.
                                var oNotTaskStartTime = (RestrictionExist)
                                    ((RestrictionNot) oResTask.Add(RestrictionKind.RES_NOT))
                                    .SetKind(RestrictionKind.RES_EXIST);
                                oNotTaskStartTime.ulPropTag = oItem.GetIDsFromNames(
                                                                  "{00062003-0000-0000-C000-000000000046}",
                                                                  33028) + 0x40;
                                // not exists name (PidLidTaskStartDate)
                            }

                            // Same one-second window, or required absence, for the second date
                            // property.
                            if (oItem[oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33029) + 0x40] !=
                                null)
                            {
                                var date = Convert.ToDateTime(oItem[
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33029) + 0x40]);
                                var oTaskDueDate = (RestrictionProperty) oResTask.Add(RestrictionKind.RES_PROPERTY);
                                oTaskDueDate.relop = PropsRelop.RELOP_LE;
                                oTaskDueDate.ulPropTag = oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33029) + 0x40;
                                oTaskDueDate.lpProp = date.AddSeconds(1);

                                var oTaskDueDate1 = (RestrictionProperty)
                                    oResTask.Add(RestrictionKind.RES_PROPERTY);
                                oTaskDueDate1.relop = PropsRelop.RELOP_GE;
                                oTaskDueDate1.ulPropTag = oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33029) + 0x40;
                                oTaskDueDate1.lpProp = date.AddSeconds(-1);
                            }
                            else
                            {
                                var oNotTaskDueDate = (RestrictionExist)
                                    ((RestrictionNot) oResTask.Add(RestrictionKind.RES_NOT))
                                    .SetKind(RestrictionKind.RES_EXIST);
                                oNotTaskDueDate.ulPropTag = oItem.GetIDsFromNames(
                                                                "{00062003-0000-0000-C000-000000000046}",
                                                                33029) + 0x40;
                                // not exists name (PidLidTaskDueDate)
                            }
                        }
                        catch
                        {
                        }
                        break;

                    default:
                        break;
                }
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }
        }

        /// <summary>
        /// Проверка объекта на идентичность дубликату
        /// </summary>
        /// <param name="receivedItem">присланный объект</param>
        /// <param name="foundItemsList">список дубликатов</param>
        /// <returns></returns>
        private bool IsIdenticalItems(RDOMail receivedItem, ICollection<RDOMail> foundItemsList)
        {
            // Returns true as soon as one found item of the same class matches; classes with no
            // rule here never count as identical.
            try
            {
                if (foundItemsList.Count == 0)
                    return false;

                foreach (var oCurItem in foundItemsList)
                {
                    // Items of another message class are skipped.
                    if (oCurItem.MessageClass == receivedItem.MessageClass)
                    {
                        switch (receivedItem.MessageClass)
                        {
                            case "IPM.Appointment":
                                break;
                            case "IPM.Contact":
                                break;
                            case "IPM.Activity":
                                break;
                            case "IPM.Mail":
                                break;
                            case "IPM.Note":
                                break;
                            case "IPM.Post":
                                break;
                            case "IPM.DistList":
                                break;
                            case "IPM.Task":

                                // Tasks compare scheduling, status, work and billing fields;
                                // Owner, Companies, Mileage and BillingInformation ignore case,
                                // Categories must match exactly, and the body is compared through
                                // CompareBody.
                                var oTaskItem = (RDOTaskItem) oCurItem;
                                var oTaskReceived = (RDOTaskItem) receivedItem;

                                if (oTaskItem.DueDate == oTaskReceived.DueDate &&
                                    oTaskItem.Sensitivity == oTaskReceived.Sensitivity &&
                                    oTaskItem.Status == oTaskReceived.Status &&
                                    oTaskItem.PercentComplete == oTaskReceived.PercentComplete &&
                                    string.Compare(oTaskItem.Owner, oTaskReceived.Owner,
                                        StringComparison.OrdinalIgnoreCase) == 0 &&
                                    oTaskItem.Importance == oTaskReceived.Importance &&
                                    oTaskItem.Categories == oTaskReceived.Categories &&
                                    oTaskItem.DateCompleted == oTaskReceived.DateCompleted &&
                                    oTaskItem.TotalWork == oTaskReceived.TotalWork &&
                                    oTaskItem.ActualWork == oTaskReceived.ActualWork &&
                                    string.Compare(oTaskItem.Companies, oTaskReceived.Companies,
                                        StringComparison.OrdinalIgnoreCase) == 0 &&
                                    string.Compare(oTaskItem.Mileage, oTaskReceived.Mileage,
                                        StringComparison.OrdinalIgnoreCase) == 0 &&
                                    string.Compare(oTaskItem.BillingInformation, oTaskReceived.BillingInformation,
                                        StringComparison.OrdinalIgnoreCase) == 0 &&
                                    oTaskItem.FlagStatus == receivedItem.FlagStatus &&
                                    CompareBody(oTaskItem, receivedItem))
                                {
                                    // Only when both items have a reminder on do differing
                                    // reminder times make them differ; a reminder on only one side
                                    // is not checked here.
                                    if (oTaskItem.ReminderSet == receivedItem.ReminderSet &&
                                        receivedItem.ReminderSet &&
                                        oTaskItem.ReminderTime != receivedItem.ReminderTime)
                                    {
                                        return false;
                                    }
                                    // The non-short-circuit | runs both checks; failing either,
                                    // for example same attachments but a different recurrence
                                    // interval, makes the items differ.
                                    if (!CheckAttachments(receivedItem, oCurItem) |
                                        !CheckRecurrence(receivedItem, oCurItem))
                                    {
                                        return false;
                                    }

                                    return true;
                                }

                                // A task whose fields differ falls through to the next found item.
                                break;

                            case "IPM.StickyNote":
                                // Sticky notes, and any IPM.Document* class, count as identical
                                // when subject and body match, ignoring case.
                                if (string.Equals(oCurItem.Subject, receivedItem.Subject, StringComparison.OrdinalIgnoreCase) && CompareBody(oCurItem, receivedItem))
                                {
                                    return true;
                                }

                                break;

                            default:
                                if (receivedItem.MessageClass.StartsWith("IPM.Document") &&
                                    string.Equals(oCurItem.Subject, receivedItem.Subject, StringComparison.OrdinalIgnoreCase) && CompareBody(oCurItem, receivedItem))
                                {
                                    return true;
                                }

                                break;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return false;
        }
        /// <summary>
        /// Процесс оставления исходного объекта untouched
        /// </summary>
        /// <param name="receivedItem">входящий объект</param>
        /// <param name="foundItemsList">список найденых дубликатов</param>
        /// <param name="bLeaveExisting">True - оставить найденный объект | False - оставить входящий объект</param>
        /// <param name="sIdentificator">индентификатор</param>
        /// <returns></returns>
        private short LeaveItem(RDOMail receivedItem, ICollection<RDOMail> foundItemsList, bool bLeaveExisting = false,
            string sIdentificator = "")
        {
            short iResult = 0;
            try
            {
                // Null or empty input returns 0 without deleting anything.
                if (receivedItem == null || foundItemsList.Count == 0)
                {
                    return 0;
                }

                if (bLeaveExisting) // true - leave existing item
                {
                    // Only the first duplicate is looked at: the received item is deleted, and the
                    // method returns 3; a failed delete is logged and returns 0.
                    foreach (var oItem in foundItemsList)
                    {
                        try
                        {
                            receivedItem.Delete();
                        }
                        catch (Exception exc)
                        {
                            FTErrorLogger.Log(exc);
                            return 0;
                        }
                        return (short) EUsrSelection.UsrLeaveExistingItem;
                    }
                }
                else
                {
                    // Leave received: only the first duplicate is deleted and the
                    // UsrLeaveReceivedItem value is returned; a failed delete reaches the outer
                    // catch and returns 0.
                    foreach (var oItem in foundItemsList)
                    {
                        oItem.Delete();
                        return (short) EUsrSelection.UsrLeaveReceivedItem;
                    }
                }
                return Conflict(receivedItem, foundItemsList, sIdentificator);
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return iResult;
        }
        /// <summary>
        /// Процесс оставления объекта по дате изменения
        /// </summary>
        /// <param name="receivedItem">входящий объект</param>
        /// <param name="foundItemsList">список найденых дубликатов</param>
        /// <param name="bLeaveOlder">True - оставить более старый объект | False - оставить более новый объект</param>
        /// <param name="sIdentificator">индентификатор</param>
        /// <returns></returns>
        private short LeaveItemByDate(RDOMail receivedItem, ICollection<RDOMail> foundItemsList,
            bool bLeaveOlder = false, string sIdentificator = "")
        {
            short iResult = 0;

            try
            {
                // Null or empty input returns 0 without deleting anything.
                if (receivedItem == null | foundItemsList.Count == 0)
                {
                    return iResult;
                }

                // The first duplicate whose comparison and delete both succeed decides the result;
                // an exception is swallowed and the next duplicate is tried.
                foreach (var oItem in foundItemsList)
                {
                    try
                    {
                        if (bLeaveOlder)
                        {
                            // Leave older: the received item is deleted only if it is strictly
                            // newer, and on equal times the existing item is deleted. With
                            // received modified at 10:05 and existing at 10:00, the received item
                            // goes.
                            if (receivedItem.LastModificationTime > oItem.LastModificationTime)
                            {
                                receivedItem.Delete();
                            }
                            else
                            {
                                oItem.Delete();
                            }

                            return (short) EUsrSelection.UsrLeaveOlderItem;
                        }

                        // Leave newer: the received item is deleted only if it is strictly older;
                        // equal times again delete the existing item.
                        if (receivedItem.LastModificationTime < oItem.LastModificationTime)
                        {
                            receivedItem.Delete();
                        }
                        else
                        {
                            oItem.Delete();
                        }
                        return (short) EUsrSelection.UsrLeaveNewerItem;
                    }
                    catch
                    {
                    }
                }
                // Reached only when every duplicate threw, so the received item is sent to the
                // Conflicts folder instead.
                iResult = Conflict(receivedItem, foundItemsList, sIdentificator);
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

            return iResult;
        }
        /// <summary>
        /// Логирование действий
        /// </summary>
        /// <param name="oBaseItem">базовый объект</param>
        /// <param name="oItem">объект, с которым мерджим</param>
        /// <param name="bLog">вкл/выкл логирование</param>
        /// <param name="sMessage">сообщение, необходимо для разных целей |</param>
        private void LogMerge(IRDOMail oBaseItem, IRDOMail oItem, bool bLog, string sMessage)
        {
            try
            {
                // Writes only when bLog is set, which callers pass as DuplicatesManager.DebugMode,
                // and both items exist; the non-short-circuit | reads all three conditions.
                if (oBaseItem == null | oItem == null | !bLog) return;
                // The log file under DuplicatesManager.PersonalDir is opened in append mode and
                // closed on every call.
                using (var sw = new StreamWriter(Path.Combine(DuplicatesManager.PersonalDir, "Lib4Dups.log"), true))
                {
                    // A header block is written when either EntryID differs from the previous
                    // call. Later messages about the same pair are appended under the header
                    // already written.
                    if (oBaseItem.EntryID != lastLoggedBaseId | oItem.EntryID != lastLoggedItemId)
                    {
                        sw.WriteLine("=======================================================");
                        sw.WriteLine(DateTime.Now.ToString());
                        sw.WriteLine("Base item = " + oBaseItem.Subject + " ID = " + oBaseItem.EntryID);
                        sw.WriteLine("Temp item = " + oItem.Subject + " ID = " + oItem.EntryID);
                        sw.WriteLine("-------------------------------------------------------");
                        lastLoggedBaseId = oBaseItem.EntryID;
                        lastLoggedItemId = oItem.EntryID;
                    }
                    if (!string.IsNullOrEmpty(sMessage))
                    {
                        sw.WriteLine(sMessage);
                    }
                }
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
            }
        }
        /// <summary>
        /// Объединение аттачей дубликатов
        /// </summary>
        /// <param name="oReceivedItem">объект пришедший с синхронизации</param>
        /// <param name="oBaseItem">объект в Outlook</param>
        /// <returns></returns>
        private bool MergeAttachments(RDOMail oReceivedItem, IRDOMail oBaseItem)
        {
            // Returns true on success, including when there is nothing to add, and false only
            // after a logged exception, which Merge treats as a change that blocks saving.
            try
            {
                var bFoundPretender = false;

                // Either item null yields false, which Merge also treats as a failure.
                if (oReceivedItem == null | oBaseItem == null) return false;
                if (oReceivedItem.Attachments.Count == 0)
                    return true;

                // Each received attachment whose file name, ignoring case, is not on the base item
                // is added; names already present are skipped, so different content under the same
                // name is not merged.
                foreach (RDOAttachment oRecAtt in oReceivedItem.Attachments)
                {
                    foreach (RDOAttachment oOldAtt in oBaseItem.Attachments)
                    {
                        if (
                            string.Compare(oRecAtt.FileName, oOldAtt.FileName,
                                StringComparison.OrdinalIgnoreCase) != 0)
                        {
                            bFoundPretender = false;
                        }
                        else
                        {
                            bFoundPretender = true;
                            break;
                        }
                    }

                    if (!bFoundPretender)
                    {
                        LogMerge(oBaseItem, oReceivedItem, DuplicatesManager.DebugMode, "Add attachment = " + oRecAtt.FileName);
                        // The attachment is added to the base item in memory only; Merge saves the
                        // base afterwards.
                        oBaseItem.Attachments.Add(oRecAtt);
                        // Workaround of Redemption 5.6 bug:
                        oBaseItem.Attachments.Item(oBaseItem.Attachments.Count).Position = oBaseItem.Body.Length;
                    }
                }
                return true;
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
                return false;
            }
        }
        /// <summary>
        /// Объединение категорий дубликатов
        /// </summary>
        /// <param name="oOldItem">объект пришедший с синхронизации</param>
        /// <param name="oBaseItem">объект в Outlook</param>
        /// <returns></returns>
        private bool MergeCategories(IRDOMail oOldItem, IRDOMail oBaseItem)
        {
            try
            {
                short iterator = 0;
                var bMergedCategories = false;
                // The categories string is split and joined with the separator returned by
                // Helper.GetListSep.
                var sListSep = Helper.GetListSep();

                if (!string.IsNullOrEmpty(oOldItem.Categories))
                {
                    // Empty tokens are dropped, so with ";" as separator "A;;B" yields A and B.
                    var listCategories = oOldItem.Categories.Split(new string[] { sListSep }, StringSplitOptions.RemoveEmptyEntries);
                    if (listCategories.Length != 0)
                    {

                        // With ";" as separator, base "Red;Blue" and received "Blue;Green": Blue
                        // is found after trimming and skipped, Green is appended, giving
                        // "Red;Blue;Green". Comparison is case-sensitive, so "blue" would be added
                        // as a new category.
                        for (iterator = 0; iterator < listCategories.Length; iterator++)
                        {
                            // Whole names are compared, so a category that is part of a longer
                            // existing name is still added; an empty list takes no separator.
                            if (Array.Exists((oBaseItem.Categories ?? "").Split(new[] { sListSep }, StringSplitOptions.None), c => c.Trim() == listCategories[iterator].Trim())) continue;
                            oBaseItem.Categories += (string.IsNullOrEmpty(oBaseItem.Categories) ? "" : sListSep) + listCategories[iterator];
                            bMergedCategories = true;
                        }
                    }
                    else if (!oBaseItem.Categories.Contains(listCategories[iterator]))
                    {
                        oBaseItem.Categories += sListSep + listCategories[iterator];
                        bMergedCategories = true;
                    }
                }

                // Logged only when something was added; the base item is not saved here, and Merge
                // saves it.
                if (bMergedCategories)
                {
                    LogMerge(oBaseItem, oOldItem, DuplicatesManager.DebugMode, "Merged Categories");
                }

                return true;
            }
            catch (Exception exc)
            {
                FTErrorLogger.Log(exc);
                return false;
            }
        }
    }
}
