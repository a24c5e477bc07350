/*
 * Describes the folders a provider offers; AvailableFolders can be set only inside this assembly,
 * and IsDefault flags a folder.
 */
namespace BrivoRio.SyncManager.Model
{
    public struct ProviderInfo
    {
        public ProviderFolder[] AvailableFolders { get; internal set; }
    }

    public class ProviderFolder
    {
        public string Name { get; set; }
        public string Id { get; set; }
        public bool IsDefault { get; set; }
    }
}
