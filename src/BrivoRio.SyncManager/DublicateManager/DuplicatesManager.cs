/*
 * Wraps a duplicate-handling library behind a log-on step. LogOn stores the session, hidden
 * folder, title, log directory, debug flag and localization in static members shared by every
 * instance, opens a current-user registry helper and creates the per-instance Lib4Dups object.
 * FindDuplicates, Merge and ProceedDuplicates check for that object and for required arguments,
 * then forward to it. Failures go to FTErrorLogger.Log, which returns only when debug info is
 * saved; then these methods return -100 or a placeholder name, otherwise the exception reaches the
 * caller. Dispose drops this instance's state and releases the shared COM objects.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using Redemption;


namespace BrivoRio.SyncManager.DublicateManager
{
    public class DuplicatesManager : IDisposable
    {
        /// <summary>
        /// Static, so it holds whatever the most recent LogOn on any instance passed, and any
        /// instance's Dispose(true) clears it; GetLocalizedText reads it without an instance.
        /// </summary>
        private static FTLocalization localization;
        // To detect redundant calls
        private bool disposedValue = false;

        /// <summary>
        /// Null until LogOn reaches its creation and again after Dispose; each forwarding method
        /// treats null as not logged on and takes the error path.
        /// </summary>
        private Lib4Dups lib4Dups;


        public DuplicatesManager()
        {
            IsLoggedOn = false;
        }

        
        public static bool DebugMode { 
            get; 
            private set;
        }

        public static string PersonalDir
        {
            get;
            private set;
        }

        public static RDOSession RdoSession
        {
            get;
            private set;
        }

        public static string RegistryPathDefault
        {
            get;
            private set;
        }


        internal static FTRegistry Registry
        {
            get;
            private set;
        }

        public static string Title
        {
            get;
            private set;
        }

        /// <summary>
        /// Set only when LogOn gets a non-null hidden folder; an object that is not an RDOFolder
        /// becomes null through the as-cast, and a null argument keeps the earlier value.
        /// </summary>
        public static RDOFolder UpdFolder
        {
            get;
            private set;
        }

        /// <summary>
        /// Per instance, unlike the static members; true only after every step in LogOn succeeded,
        /// so a failed LogOn leaves it false even though some statics were already replaced.
        /// </summary>
        public bool IsLoggedOn
        {
            get;
            private set;
        }

        /// <summary>
        /// Maps the three known folder keys to names from the stored localization; any other key
        /// returns "&lt;-----&gt;", and so does a call before LogOn, but only when debug info is
        /// saved, because Log otherwise rethrows.
        /// </summary>
        public static string GetLocalizedText(string trash, string folderName)
        {
            try
            {
                if(localization == null)
                    throw new Exception("Please logon first and pass localization params");

                switch (folderName)
                {
                    case "BackupsFolder":
                        return localization.BackupFolderName;
                    case "ConflictsFolder":
                        return localization.ConflictsFolderName;
                    case "DuplicateIssues":
                        return localization.DuplicateIssuesName;

                    default:
                        return "<----->";
                }
            }
            catch(Exception exc)
            {
                FTErrorLogger.Log(exc);
                return "<----->";
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public short FindDuplicates(RDOMail receivedItem,
                                            out RDOMail[] duplicates,
                                            string folderID = "",
                                            string storeID = "",
                                            EUsrSelection userSelection = EUsrSelection.UsrMergeItems,
                                            string sIdentificator = "")
        {
            // Assigned first so the out parameter is null on every error path that returns -100.
            duplicates = null;
            try
            {
                if (lib4Dups == null)
                    throw new ArgumentException("Please logon first");

                if (receivedItem == null)
                    throw new ArgumentNullException("receivedItem");

                return lib4Dups.FindDuplicates(receivedItem, out duplicates, folderID, storeID, userSelection, sIdentificator);
            }
            catch(Exception exc)
            {
                FTErrorLogger.Log(exc);
                return -100;
            }
        }

        public void LogOn(RDOSession rdoSession, string applicationName, string logPath, object hiddenFolder, bool saveDebugInfo, FTLocalization localization)
        {
            // Cleared first so a failed or repeated log-on never leaves a stale true.
            IsLoggedOn = false;

            // Checked outside the try, so a null localization always throws to the caller instead
            // of going through the logger.
            if (localization == null)
                throw new ArgumentNullException("localization");

            DuplicatesManager.localization = localization;

            try
            {
                RdoSession = rdoSession;
                if (hiddenFolder != null)
                    UpdFolder = hiddenFolder as RDOFolder;
                Title = applicationName;
                PersonalDir = logPath;

                // Set before the registry and library steps, so a failure there is saved or
                // rethrown according to the new setting rather than an earlier one.
                FTErrorLogger.SaveDebugInfo = saveDebugInfo;
                DebugMode = saveDebugInfo;
                // For example, applicationName "Sync" gives "Software\braveBex\Sync\default".
                RegistryPathDefault = @"Software\braveBex\" + Title + @"\default";

                Registry = new FTRegistry();
                Registry.Init(FTRegistry.RegistryLocation.CurrentUser);

                lib4Dups = new Lib4Dups();

                IsLoggedOn = true;
            }
            catch(Exception exc)
            {
                FTErrorLogger.Log(exc);
            }

        }

        public short Merge(RDOMail receivedItem, RDOMail existingItem, string sIdentificator = "")
        {
            try
            {
                if (lib4Dups == null)
                    throw new Exception("Please, logon first");
                if (receivedItem == null)
                    throw new Exception("Received item is nothing");
                if (existingItem == null)
                    throw new Exception("Existing item is nothing");

                // The library takes an array of existing items, so the single item is passed as a
                // one-element array.
                RDOMail[] existingItems = new RDOMail[1];
                existingItems[0] = existingItem;

                return lib4Dups.Merge(receivedItem, existingItems, sIdentificator);
            }
            catch(Exception exc)
            {
                FTErrorLogger.Log(exc);
                return -100;
            }
        }

        public short ProceedDuplicates(RDOMail receivedItem,
                                            ICollection<RDOMail> duplicates,
                                            EUsrSelection userSelection = EUsrSelection.UsrMergeItems,
                                            string sIdentificator = "")
        {
            try
            {
                if (lib4Dups == null)
                    throw new Exception("Please, logon first");
                if (receivedItem == null)
                    throw new Exception("Received item is nothing");
                if (duplicates == null)
                    throw new Exception("Existing item is nothing");

                return lib4Dups.ProceedDuplicates(receivedItem, duplicates, userSelection, sIdentificator);
            }
            catch(Exception exc)
            {
                FTErrorLogger.Log(exc);
                return -100;
            }
        }

        #region IDisposable Support
        /// <summary>
        /// The COM releases run outside the disposing branch, and they act on static members shared
        /// by all instances; those are cleared, so no instance uses or releases them again.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {

                if (disposing)
                {
                    lib4Dups = null;

                    localization = null;
                    Registry = null;
                }
                if(UpdFolder != null)
                    Marshal.ReleaseComObject(UpdFolder);
                if(RdoSession != null)
                    Marshal.ReleaseComObject(RdoSession);
                UpdFolder = null;
                RdoSession = null;

            }
            this.disposedValue = true;
        }
        #endregion
    }
}
