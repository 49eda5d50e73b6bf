// Stand-in for the CMS host's API: the host's section heading. The module only declares a field of this type
// (FormMasterOptions) and places none in its markup, so the type is all it needs.
using System.Web.UI;

namespace DotNetNuke.UI.UserControls
{
    public class SectionHeadControl : UserControl
    {
    }
}
