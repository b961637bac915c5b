namespace WELROFEN.XEngineNETWrapper.Entities
{
    /// <summary>
    /// One row of engViewSchema: the view type and the SQL text split into header and body.
    /// </summary>
    public class ViewFunctionDefinition
    {
        public short AccessViewTypeId { get; set; }
        public string TextHeader { get; set; }
        public string TextBody { get; set; }
    }
}
