using System;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace VelsaLia.Host
{
    /// <summary>
    /// The host's sign-in page: checks a user name and password against the host's users (web.config, through the
    /// membership provider) and signs the user in with the forms cookie, back to ReturnUrl.
    /// </summary>
    public class LoginPage : Page
    {
        protected TextBox txtUsername;
        protected TextBox txtPassword;
        protected Button cmdLogin;
        protected Label lblMessage;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            cmdLogin.Click += cmdLogin_Click;
        }

        private void cmdLogin_Click(object sender, EventArgs e)
        {
            string username = txtUsername.Text.Trim();
            if (Membership.ValidateUser(username, txtPassword.Text))
            {
                FormsAuthentication.RedirectFromLoginPage(username, false);
            }
            else
            {
                lblMessage.Text = "The user name or password is not right.";
            }
        }
    }
}
