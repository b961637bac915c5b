/*
 * Describes one database entry in configuration: a required dataSource attribute that keys the
 * entry, and a required connString attribute.
 */
using System.Configuration;

namespace DormeZa.WopenConfiguration
{
    public class Database : ConfigurationElement
    {
        [ConfigurationProperty("dataSource", IsKey = true, IsRequired = true)]
        public string DataSource { get { return (string)this["dataSource"]; } }

        [ConfigurationProperty("connString", IsKey = false, IsRequired = true)]
        public string ConnString { get { return (string)this["connString"]; } }
    }
}
