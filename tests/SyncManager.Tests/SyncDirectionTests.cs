/*
 * Pins down SyncDirectionUI, the display wrapper around a SyncDirectionOrder, and the mapping from
 * SyncDirection to SyncDirectionOrder.
 */
using BrivoRio.SyncManager;
using BrivoRio.SyncManager.Model;

using Microsoft.Synchronization;

using Xunit;

namespace SyncManager.Tests
{
    public class SyncDirectionTests
    {
        [Fact]
        public void LabelsNameEachOrder()
        {
            // Labels are compared exactly, including the capital "To" in the download label and
            // the lower-case "to" in the upload one.
            Assert.Equal("Google To Outlook", new SyncDirectionUI(SyncDirectionOrder.Download).ToString());
            Assert.Equal("Outlook to Google", new SyncDirectionUI(SyncDirectionOrder.Upload).ToString());
            Assert.Equal("Two-way", new SyncDirectionUI(SyncDirectionOrder.DownloadAndUpload).ToString());
        }

        [Fact]
        public void LabelsAreEqualWhenTheirOrdersMatch()
        {
            var upload = new SyncDirectionUI(SyncDirectionOrder.Upload);

            // Equality and hash code follow the wrapped order, so two wrappers of Upload are equal
            // and hash alike.
            Assert.Equal(upload, new SyncDirectionUI(SyncDirectionOrder.Upload));
            Assert.Equal(upload.GetHashCode(), new SyncDirectionUI(SyncDirectionOrder.Upload).GetHashCode());
            Assert.NotEqual(upload, new SyncDirectionUI(SyncDirectionOrder.Download));
            // A bare SyncDirectionOrder is not equal to a wrapper of the same order.
            Assert.False(upload.Equals(SyncDirectionOrder.Upload));
        }

        [Fact]
        public void EachDirectionMapsToItsOrder()
        {
            // Each of the three SyncDirection values maps to the order of the same name.
            Assert.Equal(SyncDirectionOrder.Upload, SyncDirection.Upload.GetDirectionOrder());
            Assert.Equal(SyncDirectionOrder.Download, SyncDirection.Download.GetDirectionOrder());
            Assert.Equal(SyncDirectionOrder.DownloadAndUpload, SyncDirection.DownloadAndUpload.GetDirectionOrder());
        }
    }
}
