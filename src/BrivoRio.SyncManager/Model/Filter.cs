/*
 * Holds the criteria that SyncProviderBase passes to each local item's IsFiltered check; items
 * that are filtered out are skipped.
 */
using System;

namespace BrivoRio.SyncManager.Model
{
    public class Filter
    {
        public DateFrom DateFrom { get; set; }

        public String[] IncludesCategories { get; set; }

        public String[] ExcludedCategories { get; set; }

        public Boolean SyncPrivate { get; set; }
    }
}
