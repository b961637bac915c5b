/*
 * One attachment, holding its file name and its content as a string.
 */
namespace DraroTix.XEngineNETWrapperV2.DataContracts
{
    public class MailAttachment
	{
        public string FileName { get; set; }
        public string Content { get; set; }
    }
}
