namespace WELROFEN.XEngineNETWrapper.Comercial.Enums
{
    /// <summary>
    /// AccessViewTypeId of engViewSchema: a plain query becomes a view, any other type a procedure.
    /// </summary>
    public enum AccessViewType : byte
    {
        Query = 1
    }
}
