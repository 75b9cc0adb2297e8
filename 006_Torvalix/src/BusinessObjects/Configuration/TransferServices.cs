/*
 * Maps a configuration section's list of service elements to Service objects that can be looked up
 * by position or by Id. The configuration runtime calls CreateNewElement for each element it reads
 * and GetElementKey to key it, while the copy constructor clones an existing collection element by
 * element.
 */
using System.Configuration;

namespace Torvalix.BusinessObjects.Configuration
{
    [ConfigurationCollection(typeof(Service), AddItemName = "service", CollectionType = ConfigurationElementCollectionType.BasicMap)]
    public class TransferServices : ConfigurationElementCollection
    {
        /// <summary>
        /// Shared, empty property collection that Properties returns, so the collection declares no
        /// attributes of its own.
        /// </summary>
        private static ConfigurationPropertyCollection s_properties;

        #region Constructors
        static TransferServices()
        {
            s_properties = new ConfigurationPropertyCollection();

        }

        public TransferServices()
        {

        }

        /// <summary>
        /// Wraps each source element in a new Service, so the copy holds its own element objects; a
        /// null argument fails on Count.
        /// </summary>
        public TransferServices(TransferServices services)
        {
            for (int i = 0; i < services.Count; i++)
            {
                this.BaseAdd(new Service(services[i]));
            }
        }
        #endregion



        #region Properties
        protected override ConfigurationPropertyCollection Properties
        {
            get
            {
                return s_properties;
            }
        }

        public override ConfigurationElementCollectionType CollectionType
        {
            get { return ConfigurationElementCollectionType.BasicMap; }
        }

        public Service this[int index]
        {
            get
            {
                return (Service)BaseGet(index);
            }
            // Removes any element already at the index before inserting the value at that same
            // position.
            set
            {
                if (BaseGet(index) != null)
                {
                    BaseRemoveAt(index);
                }
                this.BaseAdd(index, value);
            }
        }

        public new Service this[string name]
        {
            get
            {
                return (Service)BaseGet(name);
            }
        }
        #endregion

        #region Members
        protected override ConfigurationElement CreateNewElement()
        {
            return new Service();
        }

        /// <summary>
        /// The Id is the key, so the string indexer looks elements up by Id.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return (element as Service).Id;
        }

        protected override string ElementName
        {
            get
            {
                return "Service";
            }
        }
        #endregion
    }
}
