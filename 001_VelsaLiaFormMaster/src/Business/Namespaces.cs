// Namespaces that using lines of the module name but whose types are not used: declared here so the
// using lines compile.
namespace VelsaLia.FormMaster.Data.Serializer
{
}

namespace VelsaLia.FormMaster.Properties
{
}

namespace VelsaLia.FormMaster.Tools
{
}

namespace VelsaLia.ClientFramework.Business
{
}

namespace VelsaLia.ClientFramework.Classes
{
}
