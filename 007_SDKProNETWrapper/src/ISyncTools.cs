/*
 * Declares the COM dispatch interface for synchronization: an on-demand sync, a data migration,
 * downloads and uploads of accounting data per business entity, and three counters reporting what
 * the matching downloads processed.
 */
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SDKProNETWrapper
{
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface ISyncTools
    {
        /// <summary>
        /// Properties take DispIds 9 to 12 and the delete method 13, after the methods' 1 to 8;
        /// late-bound clients call through these numbers, so keep them fixed.
        /// </summary>
        [DispId(9)]
        int TotalProcessedAccounts { get; set; }
        [DispId(10)]
        int TotalProcessedBusinessSegments { get; set; }
        [DispId(11)]
        int TotalProcessedJournalEntryTypes { get; set; }
        [DispId(12)]
        string ConnectionString { get; set; }


        [DispId(1)]
        void WopenSyncronization();
        [DispId(2)]
        void EngRefComboMigrations(string Filtros, bool ForzarBorrado, bool MostrarMensajes);
        [DispId(3)]
        void DownloadAccountingCompanies(string AuthorizationCode, long OwnedBusinessEntityID,
            bool ExistIdToken = false);
        [DispId(4)]
        void DownloadAccountingAccountsCatalog(string OwnedBusinessEntityID);
        [DispId(5)]
        void DownloadAccountingBusinessSegments(string OwnedBusinessEntityID);
        [DispId(6)]
        void DownloadAccountingJournalEntryTypes(string OwnedBusinessEntityID);
        [DispId(7)]
        void UploadAccountingAccount(string OwnedBusinessEntityID, string code);
        [DispId(8)]
        void UploadAccountingJournals(string OwnedBusinessEntityID, string AllIds);
        [DispId(13)]
        void DeleteAccountingJournals(string OwnedBusinessEntityID, string AllIds);

    }

}
