// Stand-in for Fortunate.Web's CheckBoxListRequiredFieldValidator: a validator that is valid when the
// number of checked boxes of the list named by ControlToValidate lies between MinimumCheckBoxesRequired
// and MaximumCheckBoxesAllowed (0 = no upper limit). The check runs on the server.

using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Fortunate.Web
{
    [ToolboxData("<{0}:CheckBoxListRequiredFieldValidator runat=\"server\" />")]
    public class CheckBoxListRequiredFieldValidator : BaseValidator
    {
        public CheckBoxListRequiredFieldValidator()
        {
        }

        public int MinimumCheckBoxesRequired
        {
            get { object o = ViewState["MinimumCheckBoxesRequired"]; return o == null ? 1 : (int)o; }
            set { ViewState["MinimumCheckBoxesRequired"] = value; }
        }

        public int MaximumCheckBoxesAllowed
        {
            get { object o = ViewState["MaximumCheckBoxesAllowed"]; return o == null ? 0 : (int)o; }
            set { ViewState["MaximumCheckBoxesAllowed"] = value; }
        }

        private ListControl ListToValidate
        {
            get { return NamingContainer.FindControl(ControlToValidate) as ListControl; }
        }

        protected override bool ControlPropertiesValid()
        {
            if (string.IsNullOrEmpty(ControlToValidate))
                throw new HttpException("The ControlToValidate property of '" + ID + "' cannot be blank.");
            if (ListToValidate == null)
                throw new HttpException("Unable to find a check box list '" + ControlToValidate + "' referenced by the ControlToValidate property of '" + ID + "'.");
            return true;
        }

        // No client-side evaluation: the validator stays out of the page's client-side validation.
        protected override bool DetermineRenderUplevel()
        {
            return false;
        }

        protected override bool EvaluateIsValid()
        {
            ListControl list = ListToValidate;
            if (list == null) return true;
            int count = 0;
            foreach (ListItem item in list.Items)
            {
                if (item.Selected) count++;
            }
            if (count < MinimumCheckBoxesRequired) return false;
            if (MaximumCheckBoxesAllowed > 0 && count > MaximumCheckBoxesAllowed) return false;
            return true;
        }
    }
}
