/*
 * Exposes a SOAP method that returns posted form data for one or more modules to callers who
 * authenticate with a user name and password. GetFormData first authorizes every listed module and
 * throws a SoapException on the first one that fails. Only then does it ask FormDataServiceBO for
 * the posts in the given date range.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Web.UI;
using System.Data;
using System.Xml;
using System.Xml.XPath;
using System.Data.SqlClient;
using DotNetNuke.Entities.Users;
using System.Net.Mail;

namespace VelsaLia.FormMaster.WebService
{
    [WebService(Namespace = "http://forms.example/formmaster")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class FormData : System.Web.Services.WebService
    {

        /// <summary>
        /// ModuleID is a comma-separated list of module ids; the same list goes unchanged to
        /// GetFormPosts after every id passes authorization.
        /// </summary>
        [WebMethod(Description ="Get Posted Form Data from Form Master.")]
        public DataSet GetFormData(int PortalId, int TabId, String UserID, String Password, int FormDataID, String ModuleID, DateTime StartDate, DateTime EndDate)
        {
            // AUTHORIZE REQUEST
            AuthorizeRequest(PortalId, TabId, UserID, Password, ModuleID);

            // MAKE REQUEST
            FormDataServiceBO svc = new FormDataServiceBO();
                // Retrieve the data
            return svc.GetFormPosts(FormDataID, ModuleID, StartDate, EndDate);

        }

        private void AuthorizeRequest(int portalId, int tabid, String userId, String password, string moduleIDs)
        {
            FormSettings fs = null;
            
            // Each part must parse as an integer. "12, 15" works because int.Parse accepts
            // surrounding spaces, but an empty part, as in "12,,15", throws FormatException before
            // any check.
            string[] arModuleIds = moduleIDs.Split(',');
            foreach (string strModuleId in arModuleIds)
            {
                int intModuleId = int.Parse(strModuleId);
           

                fs = Utility.GetFormSettings(intModuleId);

            // AUTHORIZE USER
            // userId must be in ws access role for module specified

                if (AuthorizeModule(portalId, tabid, fs, intModuleId, userId, password) == false)
                {
                // raise soap exception
                    throw new SoapException(string.Format(DotNetNuke.Services.Localization.Localization.GetString("WSAccessDenied", Utility.GetSharedResourceFile()), userId, strModuleId), SoapException.ClientFaultCode);
                }
            }
        }

        private bool AuthorizeModule(int portalId, int tabId, FormSettings settings, int moduleId, String userId, string password)
        {
            bool hasAccess = false;
            // UserController member layer
            DotNetNuke.Entities.Users.UserInfo objUser = null;
            // The password is checked against the membership provider before anything else; a
            // failed check returns false.
            if (System.Web.Security.Membership.Provider.ValidateUser(userId, password))
            {

                // Validate a user has permissions for this action
                DotNetNuke.Entities.Modules.ModuleController moduleCtl = new DotNetNuke.Entities.Modules.ModuleController();

                objUser = DotNetNuke.Entities.Users.UserController.GetUserByName(portalId, userId);
                // The module is looked up by id on the given tab. A missing user or module, or a
                // module whose portal differs from portalId, denies access.
                DotNetNuke.Entities.Modules.ModuleInfo objModule = moduleCtl.GetModule(moduleId, tabId);

                // a user of another portal, or a module of another portal, has no access
                if (objUser == null || objModule == null || objModule.PortalID != portalId)
                {
                    hasAccess = false;
                }
                // see if superuser first since UserController doesn't seem to recognize superuser in roles
                else if (objUser.IsSuperUser == true)
                {
                    hasAccess = true;
                }
                else
                {

                     // Padding the setting with commas makes role matching whole-name. With
                     // WsAccessRoles "Editors,Sales" the text is ",Editors,Sales,", so role Sales
                     // matches but Sale does not, and a space after a comma keeps the next name
                     // from matching.
                     string rolenames = "," + settings.WsAccessRoles + ",";
                     DotNetNuke.Security.Roles.RoleController rolectrl = new DotNetNuke.Security.Roles.RoleController();

                     string[] roles = rolectrl.GetRolesByUser(objUser.UserID, portalId);

                     // A null role array leaves access denied.
                     if (roles != null)
                     {
                         foreach (string role in roles)
                         {
                             if (rolenames.IndexOf("," + role + ",") > -1)
                             {
                                 hasAccess = true;
                                 break;
                             }
                         }
                     }               
                }
            }
                 return hasAccess;
        }
    }
}
