using System.Configuration;

namespace Torvalix.BusinessObjects.Configuration
{
    /// <summary>
    /// A transfer service: &lt;Service id="" type="" host="" user="" password="" path=""/&gt;, where type
    /// names its TransferServiceBase class and path is the folder the transferred files land in.
    /// As a scanMethod only its id is read.
    /// </summary>
    public class Service : ConfigurationElement
    {
        public Service()
        {
        }

        public Service(Service service)
        {
            foreach (ConfigurationProperty property in service.Properties)
            {
                this[property] = service[property];
            }
        }

        [ConfigurationProperty("id", IsRequired = true, IsKey = true)]
        public string Id
        {
            get { return (string)this["id"]; }
        }

        [ConfigurationProperty("type", DefaultValue = "")]
        public string Type
        {
            get { return (string)this["type"]; }
        }

        [ConfigurationProperty("host", DefaultValue = "")]
        public string Host
        {
            get { return (string)this["host"]; }
        }

        [ConfigurationProperty("user", DefaultValue = "")]
        public string User
        {
            get { return (string)this["user"]; }
        }

        [ConfigurationProperty("password", DefaultValue = "")]
        public string Password
        {
            get { return (string)this["password"]; }
        }

        [ConfigurationProperty("path", DefaultValue = "")]
        public string Path
        {
            get { return (string)this["path"]; }
        }
    }
}
