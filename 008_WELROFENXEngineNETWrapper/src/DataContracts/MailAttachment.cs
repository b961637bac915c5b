namespace WELROFEN.XEngineNETWrapper.DataContracts
{
    /// <summary>
    /// One file attached to a mail; Content holds the file's bytes in Base64.
    /// </summary>
    public class MailAttachment
    {
        public string FileName { get; set; }
        public string Content { get; set; }
    }
}
