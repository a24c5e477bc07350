/*
 * Small static helpers: a fresh GUID string, and the current culture's list separator, such as ","
 * for en-US.
 */
using System;
using System.Globalization;

namespace BrivoRio.SyncManager.DublicateManager
{
    internal class Helper
    {
        public static string CreateGuid()
        {
            return Guid.NewGuid().ToString();
        }


        public static string GetListSep()
        {
            return CultureInfo.CurrentCulture.TextInfo.ListSeparator;
        }
    }
}
