/*
 * Builds SQL Server style connection strings: integrated security when no user is given, otherwise
 * user and password. Any value that would break the key=value; syntax is quoted first.
 */
namespace WELROFEN.XEngineNETWrapper.Tools
{
    public class StringConnections
    {
        public string Create(string dataSource, string initialCatalog, string user, string password)
        {
            if (string.IsNullOrEmpty(user))
            {
                return $"Server={QuoteValue(dataSource)};Database={QuoteValue(initialCatalog)};Trusted_Connection=yes;";
            }
            else
            {
                var connectionValues = new string[] { QuoteValue(dataSource), QuoteValue(initialCatalog), QuoteValue(user), QuoteValue(password) };
                return string.Format("Server={0};Database={1};User Id={2};Password={3};", connectionValues);
            }
        }

        private static string QuoteValue(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;
            // Values with no ';' or quote character and no leading or trailing spaces pass through
            // as they are. For example, a;b becomes "a;b", and a"b becomes "a""b".
            if (value.IndexOfAny(new[] { ';', '"', '\'' }) < 0 && value.Trim() == value) return value;
            return "\"" + value.Replace("\"", "\"\"") + "\"";
        }
    }
}
