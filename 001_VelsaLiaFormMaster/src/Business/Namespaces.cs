// A namespace that a using line of the module names but whose types are not used: declared here so the
// using line compiles.
namespace VelsaLia.ClientFramework.Business
{
}
