/*
 * Answers form posts with an empty response. A POST whose action field is "dummy" gets the default
 * status, and any other action or any non-POST request gets 404 Not Found.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.XPath;
using System.Data.SqlClient;
using DotNetNuke.Security;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace VelsaLia.FormMaster
{
    public class FormHandler : System.Web.UI.Page
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {
            // this is a place holder handler to satisfy a supplied input button on forms. 
            if (Request.HttpMethod == "POST")
            {
                string postAction = Request.Form["action"];
                // A missing action field gives null, which falls to the default case and a 404.
                switch (postAction)
                {
                    case "dummy":
                        break;
                    default:
                        Response.Status = "404 Not Found";
                        Response.StatusCode = 404;
                        break;
                }
            }
            else
            {
                Response.Status = "404 Not Found";
                Response.StatusCode = 404;
            }
            // Ending here sends only the status and stops any page output.
            Response.End();
        }
    }
}
