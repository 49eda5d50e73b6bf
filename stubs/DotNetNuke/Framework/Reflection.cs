// Stand-in for the CMS host's API: creates a provider object named by the provider configuration in web.config.
using System;
using System.Web.Compilation;
using System.Web.Hosting;
using DotNetNuke.Framework.Providers;

namespace DotNetNuke.Framework
{
    public class Reflection
    {
        /// <summary>
        /// Creates the default provider of a provider type (section dotnetnuke/{providerType}). With a namespace and no
        /// assembly the type is "{ns}.{defaultProvider}, {ns}.{defaultProvider}"; with both, "{ns}.{defaultProvider}, {assembly}";
        /// with neither, the provider's own "type" attribute.
        /// </summary>
        public static object CreateObject(string ObjectProviderType, string ObjectNamespace, string ObjectAssemblyName)
        {
            ProviderConfiguration configuration = ProviderConfiguration.GetProviderConfiguration(ObjectProviderType);
            string providerName = configuration.DefaultProvider;
            string typeName;
            if (!string.IsNullOrEmpty(ObjectNamespace) && !string.IsNullOrEmpty(ObjectAssemblyName))
                typeName = ObjectNamespace + "." + providerName + ", " + ObjectAssemblyName;
            else if (!string.IsNullOrEmpty(ObjectNamespace))
                typeName = ObjectNamespace + "." + providerName + ", " + ObjectNamespace + "." + providerName;
            else
                typeName = ((Provider)configuration.Providers[providerName]).Type;
            return Activator.CreateInstance(CreateType(typeName));
        }

        private static Type CreateType(string typeName)
        {
            Type type = Type.GetType(typeName, !HostingEnvironment.IsHosted, true);
            return type ?? BuildManager.GetType(typeName, true, true);
        }
    }
}
