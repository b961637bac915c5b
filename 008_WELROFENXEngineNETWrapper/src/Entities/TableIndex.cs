/*
 * Describes one column's place in an index: the index name, and whether the index is clustered, a
 * primary key, or unique.
 */
namespace WELROFEN.XEngineNETWrapper.Entities
{
    public class TableIndex
    {
        public string ColumnName { get; set; }
        public string IndexName { get; set; }
        public bool IsClustered { get; set; }
        public bool IsPrimaryKey { get; set; }
        public bool IsUnique { get; set; }
    }
}
