// Stand-in for Fortunate.Web: the module imports a bare namespace named CheckBoxListRequiredFieldValidator
// (a using line with no use); this internal type is what makes that namespace exist in the assembly.

namespace CheckBoxListRequiredFieldValidator
{
    internal static class NamespaceMarker
    {
    }
}
