/*
 * Delegate signatures for message, progress and per-item events, as used by IGateway and Reader.
 */
namespace Nortavex.Connectivity.DataImport
{
    public delegate void ImportEventHandler(object sender, string msg);
    public delegate void ImportProgressEventHandler(double progress, string msg);
    public delegate void ItemProcessedEventHandler(object sender, ItemImportEventArgs e);
}
