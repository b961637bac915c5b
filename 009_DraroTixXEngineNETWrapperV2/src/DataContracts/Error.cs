namespace DraroTix.XEngineNETWrapperV2.DataContracts
{
    /// <summary>
    /// Error reported by a service call: where it happened, a message for the user and the technical detail.
    /// </summary>
    public class Error
    {
        public string Source { get; set; }
        public string Message { get; set; }
        public string TechMessage { get; set; }
    }
}
