/*
 * Tests the Wopen configuration section and Tools.AdjustConnString. A config file is written to
 * the temp folder and read back through ConfigurationManager, and connection strings that carry a
 * stored password are turned back into plain text. Stored builds the stored form of a password, so
 * each test can put the expected plain password next to its encoded input.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Text;
using DormeZa.WopenConfiguration;
using Xunit;

namespace DormeZaWopenConfiguration.Tests
{
    public class WopenConfigurationTests
    {
        // The stored form: each byte shifted by -10, '*' kept as 127, "**/" appended, then base64.
        private static string Stored(string password) =>
            Convert.ToBase64String((password + "**/").Select(c => c == '*' ? (byte)127 : (byte)(c - 10)).ToArray());

        [Fact]
        public void ReadsTheDatabasesOfTheSectionFromAConfigFile()
        {
            // A fresh GUID file name keeps test runs from sharing a file, and the finally block
            // deletes it even when an assertion fails.
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".config");
            File.WriteAllText(file,
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><configSections>" +
                "<section name=\"" + RegisterWopenConfigurationSection.SectionName + "\" type=\"" + typeof(RegisterWopenConfigurationSection).AssemblyQualifiedName + "\"/>" +
                "</configSections><wopenConfigurations><databases>" +
                "<database dataSource=\"SRV\\Tienda\" connString=\"Data Source=SRV;Initial Catalog=Tienda;User ID=sa;Password=" + Stored("s3cr*t") + "\"/>" +
                "<database dataSource=\"SRV\\Otra\" connString=\"Data Source=SRV;Initial Catalog=Otra\"/>" +
                "</databases></wopenConfigurations></configuration>");
            try
            {
                // OpenMappedExeConfiguration reads this file instead of the test host's own
                // config, so the configSections entry must name the section type by its
                // assembly-qualified name for GetSection to build it.
                var config = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap { ExeConfigFilename = file }, ConfigurationUserLevel.None);
                var section = (RegisterWopenConfigurationSection)config.GetSection(RegisterWopenConfigurationSection.SectionName);

                Assert.Equal(2, section.Databases.Count);
                Assert.Equal("SRV\\Otra", section.Databases[1].DataSource);
                // The expected string shows the form AdjustConnString returns: every key ends with
                // a semicolon, the last one too, and the password comes back with its '*' intact.
                Assert.Equal("Data Source=SRV;Initial Catalog=Tienda;User ID=sa;Password=s3cr*t;",
                    new Tools().AdjustConnString(section.Databases["SRV\\Tienda"].ConnString));
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void DecodesTheStoredPasswordAndKeepsTheOtherKeys()
        {
            // The empty entry between ';;' must be dropped, and Database=x gains a trailing
            // semicolon.
            Assert.Equal("Server=db;Password=P4ss*word;Database=x;",
                new Tools().AdjustConnString("Server=db;Password=" + Stored("P4ss*word") + ";;Database=x"));
        }

        [Fact]
        public void APasswordWithoutTheEndMarkerIsDecodedWhole()
        {
            var stored = Convert.ToBase64String(Encoding.ASCII.GetBytes("abc").Select(b => (byte)(b - 10)).ToArray());
            Assert.Equal("Password=abc;", new Tools().AdjustConnString("Password=" + stored));
        }

        [Fact]
        public void APasswordThatIsNotBase64Throws()
        {
            // Spaces and '!' are outside the base64 alphabet, so the call must let a
            // FormatException escape rather than return the text as it is.
            Assert.Throws<FormatException>(() => new Tools().AdjustConnString("Password=not base64!"));
        }
    }
}
