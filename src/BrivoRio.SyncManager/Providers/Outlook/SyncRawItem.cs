/*
 * Wraps one Redemption RDOMail as a SyncItem for the Outlook provider. The constructor takes a
 * snapshot of the subject, body, message class and parent folder name, while identity, hash and
 * flags are read live from the COM item. CopyTo moves properties and read/sent state between two
 * such wrappers, IsFiltered decides whether a task is left out of a sync, and disposal releases
 * the COM object.
 */
using System;

using Redemption;

using NLog;

using BrivoRio.SyncManager.Providers.Base;
using BrivoRio.SyncManager.Model;

namespace BrivoRio.SyncManager.Providers.Outlook
{
    public sealed class SyncRawItem : SyncItem
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public SyncRawItem(RDOMail rdoMail)
        {
            if (rdoMail == null)
            {
                throw new ArgumentNullException("rdoMail");
            }

            this.RdoItem = rdoMail;
            // These values are copied once, so later changes to the COM item do not show up in
            // them.
            this.Subject = rdoMail.Subject;
            this.Body = rdoMail.Body;
            this.MessageClass = rdoMail.MessageClass;

            RDOFolder parent = rdoMail.Parent as RDOFolder;
            if (parent != null)
            {
                // Container stays unset when the parent is not a folder.
                this.Container = parent.Name;
            }
        }

        public uint Flags
        {
            get { return Convert.ToUInt32(this.RdoItem[MAPITags.PR_MESSAGE_FLAGS]); }
        }

        public override string Hash
        {
            get
            {
                // The hash changes when either the modification time or the message flags change.
                // For example, ticks 100 with flags 9 give "100|9".
                return String.Format("{0}|{1}", LastModification, Flags);
            }
        }

        public override bool IsHidden
        {
            get { return false; }
        }

        public override string ProviderId
        {
             get { return RdoItem.EntryID; }
        }

        public UInt64 LastModification
        {
            get { return (ulong)RdoItem.LastModificationTime.Ticks; }
        }

        public RDOMail RdoItem { get; set; }

        public override void CopyTo(SyncItem item)
        {
            SyncRawItem itemRaw = item as SyncRawItem;
            if (itemRaw == null)
            {
                throw new ArgumentException();
            }

            this.RdoItem.CopyTo(itemRaw.RdoItem);
           
            // After the bulk property copy, the property with this tag is forced to false, and
            // then the source's read and sent state is applied.
            itemRaw.RdoItem[0x0E1F000B] = false;

            SetItemFlags(itemRaw.RdoItem, this.Flags);
        }

        public override void Save()
        {
            RdoItem.Save();
        }

        /// <summary>
        /// Returns true when the item should be left out. Any item that is not a task is always
        /// left out, and a task with sensitivity 2 is left out unless SyncPrivate is set.
        /// </summary>
        public override bool IsFiltered(Filter syncFilter)
        {
            IRDOTaskItem item = this.RdoItem as IRDOTaskItem;
            if (item == null)
            {
                return true;
            }

            if (item.Sensitivity == 2 && !syncFilter.SyncPrivate)
            {
                return true;
            }

            DateTime? startDate = null;
            switch (syncFilter.DateFrom)
            {
                case DateFrom.LastWeek:
                    startDate = DateTime.Now.AddDays(-7);
                    break;
                case DateFrom.LastMonth:
                    startDate = DateTime.Now.AddMonths(-1);
                    break;
                case DateFrom.Last3Months:
                    startDate = DateTime.Now.AddMonths(-3);
                    break;
                case DateFrom.Last6Months:
                    startDate = DateTime.Now.AddMonths(-6);
                    break;
                case DateFrom.Last2Weeks:
                    startDate = DateTime.Now.AddDays(-14);
                    break;
                case DateFrom.Last3Days:
                    startDate = DateTime.Now.AddDays(-3);
                    break;
            }

            if ((!startDate.HasValue) || item.LastModificationTime >= startDate)
            {
                // Every non-blank included category must appear in the task's category string,
                // matched as a substring, or the task is left out. Any non-blank excluded category
                // that appears also leaves it out.
                if (syncFilter.IncludesCategories != null)
                {
                    foreach (string category in syncFilter.IncludesCategories)
                    {
                        if (category == null || category.Trim() == String.Empty)
                        {
                            continue;
                        }

                        if (String.IsNullOrEmpty(item.Categories) || !item.Categories.Contains(category))
                        {
                            return true;
                        }
                    }
                }

                if (syncFilter.ExcludedCategories != null)
                {
                    foreach (string category in syncFilter.ExcludedCategories)
                    {
                        if (category == null || category.Trim() == String.Empty)
                        {
                            continue;
                        }

                        if (!String.IsNullOrEmpty(item.Categories) && item.Categories.Contains(category))
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
            return true;
        }

        protected override void DisposeManagedResources()
        {
            if (this.RdoItem != null)
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.RdoItem);
                this.RdoItem = null;
            }
        }

        protected override void DisposeUnmanagedResources()
        {
            
        }

        private static void SetItemFlags(IRDOMail item, uint flags)
        {
            try
            {
                // If bit 1 is set in the source flags, the target becomes read, and if bit 8 is
                // set, it becomes not sent. So flags 9 give UnRead false and Sent false, and flags
                // 0 give both true. Failures are only logged.
                item.UnRead = !((flags & 1) == 1);
                item.Sent = !((flags & 8) == 8);
            }
            catch (Exception ex)
            {
               Log.Debug("Unable to set item '{0}' flags. '{1}'", item.Subject, ex.Message); 
            }
        }
    }
}
