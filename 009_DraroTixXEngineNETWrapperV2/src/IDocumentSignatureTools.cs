/*
 * IDispatch-only COM interface for document signature checks, with each method returning a string.
 * The DispId values fix the dispatch ids that late-bound clients call by, so changing them breaks
 * those clients.
 */
using System.Runtime.InteropServices;

namespace DraroTix.XEngineNETWrapperV2
{
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IDocumentSignatureTools
    {
        [DispId(1)]
		string DocumentSignature(string appKeyToken, string identityId, string serialNumber, string rfc, string groupName, string userId, int signatureStatus); 
		[DispId(2)]
		string AreThereAnyRequiredDocuments(string identityId, string serialNumber, string rfc, string groupName, int signatureStatus = 1); 
		[DispId(3)]
		string AnyDocumentRejected(string appKeyToken, string identityId, string serialNumber, string rfc, string groupName, string userId); 
	}
}
