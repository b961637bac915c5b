/*
 * Exposes the three CryptoTools operations to late-bound COM clients through IDispatch; callers
 * address them by DispId 1 to 3, so those numbers must stay fixed.
 */
using System.Runtime.InteropServices;

namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Late-bound COM interface of CryptoTools.
	/// </summary>
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface ICryptoTools
    {
        [DispId(1)]
		bool CreateAESPrivateKey(string privateKeyRegistryKeyName, out string errorMessage); 
		[DispId(2)]
		string EncryptTextWithAES(string privateKeyRegistryKeyName, string textToEncrypt); 
		[DispId(3)]
		string DecryptTextWithAES(string privateKeyRegistryKeyName, string textToDecrypt); 
	}
}
