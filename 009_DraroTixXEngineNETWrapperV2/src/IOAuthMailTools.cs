/*
 * IDispatch-only COM interface for mail OAuth: getting and refreshing a token, reading its expiry,
 * checking a sender against a token, and sending Gmail. Three methods report errors through an out
 * string, and late-bound clients rely on the fixed DispId values.
 */
using System.Runtime.InteropServices;

namespace DraroTix.XEngineNETWrapperV2
{
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IOAuthMailTools
    {
        [DispId(1)]
		string GetOAuthToken(string appKeyToken, string providerName, out string errorMessage); 
		[DispId(2)]
		string RefreshOAuthToken(string appKeyToken, string providerName, string encryptedOAuthToken, out string errorMessage); 
		[DispId(3)]
		string GetOAuthTokenExpiresDate(); 
		[DispId(4)]
		bool IsAValidSenderVsToken(string from, string encryptedOAuthToken); 
		[DispId(5)]
		bool SendGmail(string mailToReceipts, string mailCcReceipts, string mailBccReceipts, string from, string subject, string message, string encryptedOAuthToken, string jsonAttachments, out string messageError); 
	}
}
