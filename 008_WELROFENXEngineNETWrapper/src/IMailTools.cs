using System.Collections;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IMailTools
    {
        [DispId(1)]
        string XmlConfigFilePath { get; set; }
        [DispId(2)]
        bool SendMail(string smtpServerName, int smtpPort, bool smtpUseSsl, string mailToReceipts, string mailCcReceipts, string mailBccReceipts,
            string from, string subject, string message, string smtpUser, string smtpPassword, string jsonAttachments, out string messageError);
        /// <summary>
        /// DISPID_NEWENUM, so COM callers can walk the SMTP server names with For Each.
        /// </summary>
        [DispId(-4)]
        IEnumerator GetEnumerator();
    }
}
