// Stand-in for the CMS host's API: placeholders for namespaces the module imports but takes no type from.
// An empty namespace is not emitted into an assembly, so each holds one internal type for its `using` to compile.
namespace DotNetNuke.ComponentModel { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Entities.Controllers { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Entities.Host { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Entities.Modules.Actions { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Entities.Tabs { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Entities.Users.Membership { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Framework.JavaScriptLibraries { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Security.Profile { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Services.Authentication { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Services.Log.EventLog { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Services.Search { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Services.Social.Notifications { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.Tokens { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.UI.Containers { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.UI.Modules { internal static class NamespacePlaceholder { } }
namespace DotNetNuke.UI.Utilities { internal static class NamespacePlaceholder { } }
