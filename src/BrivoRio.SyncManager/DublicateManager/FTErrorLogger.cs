/*
 * Records exceptions and messages as appended lines in files under DuplicatesManager.PersonalDir,
 * doing nothing when that directory is missing or unset. Log chooses between recording and
 * rethrowing from the static SaveDebugInfo flag, which DuplicatesManager.LogOn sets; errors while
 * writing go to the console instead of leaving the logger.
 */
using System;
using System.IO;
using System.Text;

namespace BrivoRio.SyncManager.DublicateManager
{
    internal class FTErrorLogger
    {
        public static bool SaveDebugInfo { get; set; }

        public static void Log(Exception ex)
        {
            if (FTErrorLogger.SaveDebugInfo)
            {
                FTErrorLogger.LogMerge(ex);

                return;
            }

            // With debug info off the exception is rethrown, so a caller's catch block ends here
            // and its fallback return value is never reached.
            throw ex;
        }

        public static void LogInfo(string message)
        {
            try
            {
                // The file goes inside PersonalDir, with or without a trailing separator.
                StringBuilder logFilePath = new StringBuilder(DuplicatesManager.PersonalDir);

                if (!Directory.Exists(logFilePath.ToString()))
                {
                    return;
                }

                logFilePath = new StringBuilder(Path.Combine(logFilePath.ToString(), "Lib4Dups.log"));

                using (StreamWriter logFile = new StreamWriter(logFilePath.ToString(), true))
                {
                    logFile.WriteLine(message);
                }
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.Message + Environment.NewLine + exc.StackTrace);
            }
        }

        private static void LogMerge(Exception ex)
        {
            try
            {
                StringBuilder logFilePath = new StringBuilder(DuplicatesManager.PersonalDir);

                if (!Directory.Exists(logFilePath.ToString()))
                    return;

                // Errors go to Lib4Dups.err and LogInfo messages to Lib4Dups.log; each is opened
                // for append and closed after every write.
                logFilePath = new StringBuilder(Path.Combine(logFilePath.ToString(), "Lib4Dups.err"));

                using (StreamWriter logFile = new StreamWriter(logFilePath.ToString(), true))
                {
                    logFile.WriteLine(ex.Message + Environment.NewLine + ex.StackTrace);
                }
            }
            catch(Exception exc)
            {
                Console.WriteLine(exc.Message + Environment.NewLine + exc.StackTrace);
            }
        }
    }
}
