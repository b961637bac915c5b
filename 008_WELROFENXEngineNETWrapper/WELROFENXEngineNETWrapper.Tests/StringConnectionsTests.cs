/*
 * Tests StringConnections.Create with server, database, user and password. An empty user switches
 * to Trusted_Connection and drops the password. A password that contains a quote or a semicolon is
 * wrapped in double quotes with each inner quote doubled, so a"b;c becomes "a""b;c".
 */
using WELROFEN.XEngineNETWrapper.Tools;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class StringConnectionsTests
    {
        [Fact]
        public void Create_WithoutUserUsesWindowsAuthentication()
        {
            Assert.Equal("Server=.\\COMPAC;Database=adEmpresa;Trusted_Connection=yes;", new StringConnections().Create(".\\COMPAC", "adEmpresa", "", "ignorada"));
        }

        [Fact]
        public void Create_QuotesValuesThatWouldBreakTheString()
        {
            Assert.Equal("Server=srv;Database=db;User Id=sa;Password=\"a\"\"b;c\";", new StringConnections().Create("srv", "db", "sa", "a\"b;c"));
        }
    }
}
