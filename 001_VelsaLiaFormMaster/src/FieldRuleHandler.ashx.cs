/*
 * Stores the client-sent disabledvalidators value, after Utility.CleanInputAll, in session as
 * DisabledRuleValidators and answers with an empty text/xml body.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.XPath;

namespace VelsaLia.FormMaster
{
    public class FieldRuleHandler : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {
            Response.ContentType = "text/xml";
            string disabledRuleValidators = Utility.CleanInputAll(Request["disabledvalidators"]);
            Utility.AddSessionItem("DisabledRuleValidators", disabledRuleValidators);
            Response.Write(string.Empty);
            // Ends the response here so no page markup follows the empty body.
            Response.End();
        }
    }
}
