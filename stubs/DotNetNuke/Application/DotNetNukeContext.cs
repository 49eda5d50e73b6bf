// Stand-in for the CMS host's API: the host's application context (its name and version).
using System;
using System.Reflection;

[assembly: AssemblyVersion("7.0.0.0")]
[assembly: AssemblyFileVersion("7.0.0.0")]

namespace DotNetNuke.Application
{
    public class Application
    {
        /// <summary>The host's version: this assembly's version.</summary>
        public Version Version
        {
            get { return typeof(Application).Assembly.GetName().Version; }
        }
    }

    public class DotNetNukeContext
    {
        private static readonly DotNetNukeContext _current = new DotNetNukeContext();
        private readonly Application _application = new Application();

        public static DotNetNukeContext Current
        {
            get { return _current; }
        }

        public Application Application
        {
            get { return _application; }
        }
    }
}
