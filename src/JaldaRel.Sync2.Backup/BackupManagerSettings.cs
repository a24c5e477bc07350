/*
 * Reads the "BackupManager" configuration section. It holds a required working path, a lock
 * timeout that defaults to ten hours, and a change threshold that defaults to 20.
 */
using System;
using System.Configuration;

namespace JaldaRel.Sync2.Backup
{
    internal sealed class BackupManagerSettings : ConfigurationSection
    {
        public BackupManagerSettings()
        {
        }

        [ConfigurationProperty("WorkingPath", IsRequired = true)]
        public string WorkingPath
        {
            get
            {
                // Expanded on every read, so "%TEMP%\backup" becomes a path under the current
                // user's temp folder.
                return Environment.ExpandEnvironmentVariables((string)this["WorkingPath"]);
            }
        }

        [ConfigurationProperty("TimeoutAfter", DefaultValue = "10:00:00", IsRequired = false)]
        public TimeSpan TimeoutAfter
        {
            get
            {
                return (TimeSpan)this["TimeoutAfter"];
            }
        }

        [ConfigurationProperty("MaxChangedItems", DefaultValue = "20", IsRequired = false)]
        public int MaxChangedItems
        {
            get
            {
                return (int)this["MaxChangedItems"];
            }
        }
    }
}
