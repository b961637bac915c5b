/*
 * Declares a COM dispatch interface for connection tasks: testing two sets of remote credentials,
 * showing a login for a business entity, changing a status identified by a UUID in two variants,
 * and holding a connection string.
 */
using System.Runtime.InteropServices;
using System.Windows.Forms;
using SDKPro;

namespace SDKProNETWrapper
{
    /// <summary>
    /// IDispatch-only, so clients bind late by name or dispatch ID; keep each DispId stable, since
    /// a client that stored an ID would reach a different member.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IConnTools
    {
        [DispId(1)]
        void TestWopenConnection(string wopenUrl, string wopenUser, string wopenPassword);
        [DispId(2)]
        void ShowCloudAccountingLogin(string OwnedBusinessEntityID);
        [DispId(3)]
        string ConnectionString { get; set; }
        [DispId(4)]
        void TestQRInvoiceConnection(string ownedBusinessEntityId,
                                    string qrInvoiceBusinessId,
                                    string qrInvoiceUser,
                                    string qrInvoicePassword);
        [DispId(5)]
        void ChangeQRStatus(string ownedBusinessEntityId,
                            string qrInvoiceBusinessId,
                            string qrInvoiceUser,
                            string qrInvoicePassword,
                            string qrUUID,
                            string StatusID);
        [DispId(6)]
        void ChangeQRStatusFactura(string ownedBusinessEntityId,
                           string qrInvoiceBusinessId,
                           string qrInvoiceUser,
                           string qrInvoicePassword,
                          string qrUUID,
                          string StatusID);

    }

}
