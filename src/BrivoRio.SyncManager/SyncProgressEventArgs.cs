/*
 * Event argument types raised by SyncEngine. Each carries the id of the folder it concerns plus a
 * payload: a progress percentage and message, an error message, a numeric custom message code, or
 * wipe progress. SyncEngine fills FolderId from LocalFolder.Id wherever it sets one.
 */
using System;

using Microsoft.Synchronization;

namespace BrivoRio.SyncManager
{
    public class SyncProgressEventArgs : EventArgs
    {
        public SyncProgressEventArgs(string folderId, float progress, string message)
        {
            Message = message;
            // Holds the whole-number percentage that SyncEngine computes by integer division,
            // stored as a float.
            Progress = progress;
            FolderId = folderId;
        }

        public string Message { get; set; }
        public string FolderId { get; set; }
        public float Progress { get; set; }
    }

    public class SyncErrorEventArgs : EventArgs
    {
        public SyncErrorEventArgs(string folderId, string message)
        {
            Message = message;
            FolderId = folderId;
        }

        public string Message { get; set; }
        public string FolderId { get; set; }
    }

    public class FolderCompletedEventArgs : EventArgs
    {
        public FolderCompletedEventArgs(string folderId)
        {
            FolderId = folderId;
        }

        public string FolderId { get; set; }
    }

    public class CustomMessageEventArgs : EventArgs
    {
        public CustomMessageEventArgs(string folderId, int messageCode)
        {
            FolderId = folderId;
		    MessageCode = messageCode;
        }

        public string FolderId { get; set; }
        public int MessageCode { get; set; }
    }

    public class FolderWipedEventArgs : EventArgs
    {
        public FolderWipedEventArgs(string folderId)
        {
            FolderId = folderId;
        }

        public string FolderId { get; set; }
    }

    public class FolderWipeProgressArgs : EventArgs
    {
        /// <summary>
        /// Has no constructor. SyncEngine's OnFolderWipeProgress leaves this unset, and forwarded
        /// provider args keep whatever value the provider gave it.
        /// </summary>
        public string FolderId { get; set; }

        /// <summary>
        /// Current counts completed work against Total, both as unsigned 64-bit counts.
        /// </summary>
        public struct Progress
        {
            public ulong Total;
            public ulong Current;
        }

        public Progress CurrentProgress { get; set; }
    }
}
