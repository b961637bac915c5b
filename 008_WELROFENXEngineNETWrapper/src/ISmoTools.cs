/*
 * IDispatch interface for SQL Server administration: existence checks, backup, restore, shrink,
 * reindex, attach, create, connection tests and listing instances or databases. Every operation on
 * a server takes the server name, user and password on each call, and every bool-returning one
 * reports problems through an out message.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISmoTools
    {
        [DispId(1)]
        string DatabaseModelPath { get; set; }
        [DispId(2)]
        bool DatabaseExists(string serverName, string databaseName, string user, string password, out string messageError);
        [DispId(3)]
        bool BackupDatabase(string serverName, string databaseName, string backupFilePath, string user, string password, out string messageError);
        [DispId(4)]
        bool ShrinkDatabase(string serverName, string databaseName, string user, string password, out string messageError);
        /// <summary>
        /// Besides the destination path and name, this takes an Access file as its origin and a
        /// working directory.
        /// </summary>
        [DispId(5)]
        bool CreateDatabase(string serverName, string destinyDatabasePath, string destinyDatabaseName, string user, string password, string originAccessFilePath, string workingDirectory, out string messageError);
        /// <summary>
        /// The optional flag follows the out parameter, and callers that omit it get false.
        /// </summary>
        [DispId(6)]
        bool RestoreDatabase(string serverName, string databaseName, string backupFilePath, string user, string password, out string messageError, bool changeDatabaseName = false);
        /// <summary>
        /// The only member that takes no server arguments; it returns instance names as a string
        /// array.
        /// </summary>
        [DispId(7)]
        string[] GetAvailableSqlInstances();
        [DispId(8)]
        bool AttachDatabase(string serverName, string databaseName, string mdfFilePath, string ldfFilePath, string user, string password, out string messageError);
        [DispId(9)]
        bool TestConnection(string serverName, string user, string password, out string messageError);
        /// <summary>
        /// Returns the database names of one instance, with any error given through the out
        /// message.
        /// </summary>
        [DispId(10)]
        string[] GetAvailableDatabasesInInstance(string serverName, string user, string password, out string messageError);
        [DispId(11)]
        bool ReindexDatabase(string serverName, string databaseName, string user, string password, out string messageError);
    }
}
