// Stand-in for the CMS host's API: provider configuration read from web.config, e.g.
//   <configSections><sectionGroup name="dotnetnuke"><section name="data"
//     type="DotNetNuke.Framework.Providers.ProviderConfigurationHandler, DotNetNuke"/></sectionGroup></configSections>
//   <dotnetnuke><data defaultProvider="SqlDataProvider"><providers><clear/>
//     <add name="SqlDataProvider" type="" connectionStringName="SiteSqlServer" .../></providers></data></dotnetnuke>
using System.Collections;
using System.Collections.Specialized;
using System.Configuration;
using System.Xml;

namespace DotNetNuke.Framework.Providers
{
    public class Provider
    {
        private readonly NameValueCollection _attributes = new NameValueCollection();

        public Provider(XmlAttributeCollection attributes)
        {
            Name = attributes["name"].Value;
            // A provider entry without a type attribute gets "" in this stub; the host reads the
            // attribute's value directly and fails on such an entry.
            Type = attributes["type"] == null ? "" : attributes["type"].Value;
            foreach (XmlAttribute attribute in attributes)
            {
                if (attribute.Name != "name" && attribute.Name != "type") _attributes.Add(attribute.Name, attribute.Value);
            }
        }

        public string Name { get; private set; }
        public string Type { get; private set; }

        /// <summary>The provider's other attributes (null for one not given).</summary>
        public NameValueCollection Attributes
        {
            get { return _attributes; }
        }
    }

    public class ProviderConfiguration
    {
        private readonly Hashtable _providers = new Hashtable();

        public string DefaultProvider { get; private set; }

        /// <summary>The providers by name (values are Provider).</summary>
        public Hashtable Providers
        {
            get { return _providers; }
        }

        public static ProviderConfiguration GetProviderConfiguration(string strProvider)
        {
            return (ProviderConfiguration)ConfigurationManager.GetSection("dotnetnuke/" + strProvider);
        }

        internal void LoadValuesFromConfigurationXml(XmlNode node)
        {
            XmlAttribute defaultProvider = node.Attributes["defaultProvider"];
            // A missing defaultProvider attribute gives "" here, whereas the host reads the
            // attribute's value directly and fails when it is absent.
            DefaultProvider = defaultProvider == null ? "" : defaultProvider.Value;
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child.Name != "providers") continue;
                foreach (XmlNode provider in child.ChildNodes)
                {
                    if (provider.NodeType != XmlNodeType.Element) continue;
                    switch (provider.Name)
                    {
                        case "add":
                            _providers[provider.Attributes["name"].Value] = new Provider(provider.Attributes);
                            break;
                        case "remove":
                            _providers.Remove(provider.Attributes["name"].Value);
                            break;
                        case "clear":
                            _providers.Clear();
                            break;
                    }
                }
            }
        }
    }

    /// <summary>The web.config section handler for dotnetnuke/{provider type} sections.</summary>
    public class ProviderConfigurationHandler : IConfigurationSectionHandler
    {
        public virtual object Create(object parent, object context, XmlNode node)
        {
            var configuration = new ProviderConfiguration();
            configuration.LoadValuesFromConfigurationXml(node);
            return configuration;
        }
    }
}
