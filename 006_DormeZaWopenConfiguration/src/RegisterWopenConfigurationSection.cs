/*
 * Reads the wopenConfigurations section from the application configuration and exposes its
 * databases collection, whose child elements are named database.
 */
using System.Configuration;

namespace DormeZa.WopenConfiguration
{
    public class RegisterWopenConfigurationSection : ConfigurationSection
    {
        public const string SectionName = "wopenConfigurations";

        public static RegisterWopenConfigurationSection GetConfig()
        {
            // When the section is absent, GetSection gives null, so an empty section object is
            // returned and callers never get null.
            return (RegisterWopenConfigurationSection)ConfigurationManager.GetSection("wopenConfigurations") ?? new RegisterWopenConfigurationSection();
        }

        [ConfigurationProperty("databases")]
        [ConfigurationCollection(typeof(Databases), AddItemName = "database")]
        public Databases Databases
        {
            get
            {
                object o = this["databases"];
                return o as Databases;
            }
        }
    }
}
