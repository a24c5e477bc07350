/*
 * Declares a two-method contract: accept a token string, and hide a browser.
 */
namespace BrivoRio.SyncManager.Authorization
{
    public interface ILoginCompleted
    {
        void SetAccessToken(string token);

        void HideBrowser();
    }
}
