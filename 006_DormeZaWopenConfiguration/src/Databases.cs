/*
 * Holds the Database entries of the configuration, keyed by each entry's DataSource. Indexers by
 * key and by position replace any entry already there when assigned.
 */
using System.Configuration;

namespace DormeZa.WopenConfiguration
{
    public class Databases : ConfigurationElementCollection
    {

        public new Database this[string responseString]
        {
            get { return (Database)BaseGet(responseString); }
            set
            {
                // The old entry is found by the indexer argument, but the new one is stored under
                // its own DataSource, so the two keys can differ.
                if (BaseGet(responseString) != null)
                    BaseRemoveAt(BaseIndexOf(BaseGet(responseString)));

                BaseAdd(value);
            }
        }

        public Database this[int index]
        {
            get { return BaseGet(index) as Database; }
            set
            {
                if (BaseGet(index) != null)
                    BaseRemoveAt(index);

                BaseAdd(index, value);
            }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new Database();
        }

        /// <summary>
        /// This DataSource string is the key that BaseGet matches in the string indexer.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((Database)element).DataSource;
        }
    }
}
