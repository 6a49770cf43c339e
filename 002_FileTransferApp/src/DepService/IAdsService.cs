/*
 * Declares one contract call that takes the FAN flag and returns a boolean result.
 */
namespace FileTransferApp.DepService
{
    public interface IAdsService
    {
        bool ServerInterstitial(bool FAN);
    }
}
