/*
 * Exception type with only a parameterless constructor, so it carries no message or inner
 * exception.
 */
using System;

namespace BrivoRio.SyncManager
{
    public class RedemptionException : Exception
    {
        public RedemptionException() : base()
        {
        }
    }
}
