/*
 * Lists three file categories; with no explicit values, Photos is 0, Videos 1, Files 2.
 */
namespace FileTransferApp.Models
{
    public enum FileType
    {
        Photos,
        Videos,
        Files
    }
}
