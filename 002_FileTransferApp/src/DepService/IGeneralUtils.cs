/*
 * Declares a single-method contract for writing a text string to a log.
 */
namespace FileTransferApp.DepService
{
    public interface IGeneralUtils
    {
        void Log(string text);
    }
}
