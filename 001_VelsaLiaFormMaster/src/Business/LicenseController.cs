/*
 * Stores and manages the module's license record as an encrypted value under the "ExtTables"
 * global key, and forwards activation, deactivation, domain, trial-upgrade and extension requests
 * to a LicenseManager. The constructor captures a decrypted API key, the service endpoint and the
 * DotNetNuke host GUID that these calls share. GetLicense decrypts the stored record; when there
 * is none, it builds an inactive placeholder and seeds default records for all global keys through
 * DeleteLicense. VerifyLicense and Deactivate persist their results through SaveLicense, which
 * updates an existing record or adds a new one. GetMessage turns a license's message fields into
 * localized text, and ShowNagScreen and ShowTrialMessage inject a banner with a jQuery script into
 * the page body.
 */
#region " Imports "

using System;
using System.Web.UI;

using System.Collections.Generic;
using DotNetNuke.Entities.Host;
using DotNetNuke.Services.Localization;
using VelsaLia.ClientFramework;
using System.Text;

#endregion

#pragma warning disable 1591

namespace VelsaLia.FormMaster.Business
{
    public class LicenseController
    {
        /// <summary>
        /// Server-mapped path to a config file under the module's assets folder, set once in the
        /// constructor.
        /// </summary>
        private string _licenseFilePath;
        /// <summary>
        /// Host GUID read from the DotNetNuke host settings, exposed through HostInstance and sent
        /// to the service with license IDs.
        /// </summary>
        private string _hostInstance;
        /// <summary>
        /// Decrypted API key, passed together with _apiEndpoint to every LicenseManager this class
        /// creates.
        /// </summary>
        private string _apiKey;
        private string _apiEndpoint;


        #region " Constructors "


        // The default constructor
        public LicenseController()
        {
            // Construction needs a live HTTP request, because the path below is resolved through
            // HttpContext.Current.Server, and Current is null outside a request.
            _apiKey = Helpers.Decrypt(Utility.GetApiKey());
            _apiEndpoint   = Utility.GetApiEndpoint();
            _licenseFilePath = System.Web.HttpContext.Current.Server.MapPath("~/DesktopModules/VelsaLia_FormMaster/assets/xml/EditMode.config");
            Dictionary<string, string> settings = Host.GetHostSettingsDictionary();
            // TryGetValue leaves _hostInstance null when the host has no "GUID" setting, so
            // HostInstance then returns null.
            settings.TryGetValue("GUID", out _hostInstance);

        }

        #endregion


        #region " Public Methods "


        /// <summary>
        /// Call the web service to verify the license
        /// </summary>
        public bool VerifyLicense()
        {
            bool isVerified;

            // Verifies the stored license, or a freshly seeded placeholder, against the service.
            // Only a failed check writes anything back, with IsActivated cleared so later reads
            // see the inactive state.
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);

            LicenseInfo lInfo = GetLicense();

            isVerified = lm.VerifyLicense(lInfo);

            if (!isVerified)
            {
                //We need to save the license in its current state...
                lInfo.IsActivated = false;
                 SaveLicense(lInfo);
            }
                

            return isVerified;
        }    
        

        public LicenseInfo GetLicense()
        {
            GlobalController gc = new GlobalController();            
            // A missing ExtTables record means no license has been saved on this installation yet.
            GlobalInfo gInfo = gc.GetGlobalByKey("ExtTables");
            if (gInfo != null)
            {
                LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
                return lm.DecryptLicense(gInfo.ItemValue);
            }
            else
            {
                // The placeholder is inactive and not perpetual, expires at DateTime.MinValue in
                // UTC, and has a new random LicenseID; the host GUID becomes its InstanceID.
                var lInfo = new LicenseInfo {
                    InstanceID = this.HostInstance,
                    LicenseID = Guid.NewGuid().ToString(),
                    IsActivated = false,
                    DateLastUpdated = DateTime.UtcNow,
                    IsPerpetual = false,
                    DateTimeExpires = DateTime.MinValue.ToUniversalTime()
                };

                // DeleteLicense removes nothing: it adds default records for each missing global
                // key, including ExtTables built from this placeholder, and skips keys that
                // already exist.
                DeleteLicense(lInfo);
                return lInfo;
            }
        }


        public void SaveLicense(LicenseInfo lInfo)
        {
            lInfo.DateLastUpdated = DateTime.UtcNow;
            
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            GlobalController   gc = new GlobalController();
            GlobalInfo gInfo = gc.GetGlobalByKey("ExtTables");

            if (gInfo == null)
                gInfo = new GlobalInfo();

            // The whole license is re-encrypted through LicenseManager on each save, replacing the
            // stored value rather than merging with it.
            gInfo.ItemValue = lm.EncryptLicense(lInfo);
            // GlobalID decides between update and insert: a positive ID marks a stored record to
            // update; otherwise the key is set and the record is added.
            if (gInfo.GlobalID > 0)
                gc.UpdateGlobal(gInfo);
            else
            {
                gInfo.ItemKey = "ExtTables";
                gc.AddGlobal(gInfo);
            }
        }

        public void DeleteLicense(LicenseInfo lInfo)
        {
            GlobalInfo gInfo = null;

            GlobalController gc = new GlobalController();

            /*
             * NOTE: We need to create a dummy record for each of 
             * the global keys that does not exist yet.
             */
            GlobalInfo newGInfo = new GlobalInfo();

            // Each key is looked up and seeded separately, so a call fills only the keys that have
            // no record.
            gInfo = gc.GetGlobalByKey("XmlImportInfo");

            if(gInfo == null)
            {
                newGInfo.ItemKey = "XmlImportInfo";
                // Seed values are empty default objects, serialized and encrypted through Helpers.
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.Serialize<DataTransferInfo>(new DataTransferInfo(), false));

                // Add a record for each global key
                gc.AddGlobal(newGInfo);
            }

            gInfo = gc.GetGlobalByKey("FileData");
            if (gInfo == null)
            {
                newGInfo = new GlobalInfo();
                newGInfo.ItemKey = "FileData";
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.Serialize<FormFileDataInfo>(new FormFileDataInfo(), false));
                gc.AddGlobal(newGInfo);
            }

            gInfo = gc.GetGlobalByKey("FormsData");
            if (gInfo == null)
            {
                newGInfo = new GlobalInfo();
                newGInfo.ItemKey = "FormsData";
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.Serialize<FormInfo>(new FormInfo(), false));
                gc.AddGlobal(newGInfo);
            }

            gInfo = gc.GetGlobalByKey("ExtTables");
            if (gInfo == null)
            {
                newGInfo = new GlobalInfo();
                newGInfo.ItemKey = "ExtTables";
                // ExtTables is seeded from the passed license as encrypted JSON, unlike the other
                // keys, which get empty default objects.
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.JsonSerialize(lInfo));
                gc.AddGlobal(newGInfo);
            }

            gInfo = gc.GetGlobalByKey("Rules");
            if (gInfo == null)
            {
                newGInfo = new GlobalInfo();
                newGInfo.ItemKey = "Rules";
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.Serialize<FormFieldRulesInfo>(new FormFieldRulesInfo(), false));
                gc.AddGlobal(newGInfo);
            }

            gInfo = gc.GetGlobalByKey("Settings");
            if (gInfo == null)
            {
                newGInfo = new GlobalInfo();
                newGInfo.ItemKey = "Settings";
                newGInfo.ItemValue = Helpers.Encrypt(SerializationHelper.Serialize<FormSettings>(new FormSettings(), false));
                gc.AddGlobal(newGInfo);
            }


        }


        /// <summary>
        /// Get a license object from the service via a key
        /// </summary>
        public LicenseInfo GetLicenseFromServer(string licenseID)
        {
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);            
            // The host GUID identifies this installation to the service alongside the license ID.
            return lm.GetLicenseFromServer(_hostInstance, licenseID);
        }
        

        /// <summary>
        /// Activate a license remotely.
        /// </summary>
        /// <param name="lInfo"></param>
        public LicenseInfo Activate(LicenseInfo lInfo)
        {
            // Only a null ID is replaced with a new random GUID; an empty string is sent as it is.
            if (lInfo.LicenseID == null)
                lInfo.LicenseID = Guid.NewGuid().ToString();

            ClientFramework.LicenseManager lm = new ClientFramework.LicenseManager(_apiKey, _apiEndpoint);
            // The service's result is returned without calling SaveLicense.
            lInfo = lm.Activate(lInfo);


            return lInfo;
        }

        /// <summary>
        /// Deactivate the product license and save it in the database
        /// </summary>
        public LicenseInfo Deactivate(string licenseID)
        {
            LicenseInfo lInfo;
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            // Unlike Activate, the deactivated license returned by the service is saved at once,
            // replacing the stored record.
            lInfo = lm.Deactivate(this.HostInstance, licenseID);
            SaveLicense(lInfo);            
            return lInfo;
        }



        /// <summary>
        /// Update the domains for a license
        /// </summary>
        public LicenseInfo UpdateDomains(LicenseInfo lInfo)
        {
            ClientFramework.LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            // This goes straight to the service, without the local count check in
            // UpdateDomainsLocal.
            return lm.UpdateDomains(lInfo);
        }

        public LicenseInfo UpdateDomainsLocal(LicenseInfo lInfo)
        {
            // Local count check: for example, 3 requested domains with DomainCount 2 sets IsError
            // and the over-count message name, while 2 of 2 gets "LicenseActivated". Domains must
            // not be null. On success, IsError keeps whatever value it already had.
            if (lInfo.Domains.Length > lInfo.DomainCount)
            {
                lInfo.IsError = true;
                lInfo.MessageName = "DomansRequestExceedsCount";
            }
            else
            {
                lInfo.MessageName = "LicenseActivated";
            }

            return lInfo;
        }

        /// <summary>
        /// Pass the regkey for the trial key and 
        /// the licenseID returned from the activate process
        /// </summary>
        public LicenseInfo UpgradeTrial(string regKey, string licenseID)
        {
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            // Upgrading needs the trial's registration key plus the license ID from activation,
            // and the host GUID is added here.
            return lm.UpgradeTrial(regKey, this.HostInstance, licenseID);
        }

        public LicenseInfo AddExtension(LicenseInfo lInfo)
        {
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            // Remote call only; the updated license is returned unsaved, as in RemoveExtension.
            return lm.AddExtension(lInfo);
        }

        public LicenseInfo RemoveExtension(LicenseInfo lInfo, string extensionToRemove)
        {
            LicenseManager lm = new LicenseManager(_apiKey, _apiEndpoint);
            return lm.RemoveExtension(lInfo, extensionToRemove);
        }

        public string HostInstance
        {
            get { return _hostInstance; }
        }


        public string GetMessage(LicenseInfo lInfo, string resourceFile)
        {
            string msg = string.Empty;

            try
            {
                // The fault code decides the format arguments. For seat or domain faults, 3
                // domains with DomainCount 2 fill {0}=3 and {1}=2. For the version fault,
                // InstanceCount fills {0}. Other codes use the resource text unformatted.
                switch (lInfo.MessageCode)
                {
                    case (int)WebFault.SeatCountExceeded:
                    case (int)WebFault.DomainMaxExceeded:
                        msg = string.Format(Localization.GetString(lInfo.MessageName, resourceFile), lInfo.Domains.Length, lInfo.DomainCount);
                        break;
 
                    case (int)WebFault.IncorrectAppVersion:
                        msg = string.Format(Localization.GetString(lInfo.MessageName, resourceFile), lInfo.InstanceCount);
                        break;

                    default:
                        msg = Localization.GetString(lInfo.MessageName, resourceFile);
                        break;
                }
            }
            catch {}

            // Any exception in the switch is swallowed and leaves msg empty, as does a missing
            // resource string. Either way the license's own text is used: ErrorMessage when
            // IsError is set, otherwise Message.
            if (string.IsNullOrEmpty(msg))
                if (lInfo.IsError)
                    msg = lInfo.ErrorMessage;
                else
                    msg = lInfo.Message;

            return msg;
        }

        public void ShowNagScreen(Page page)
        {
            // Builds a hidden div with a random GUID as its id, plus an inline script. Once the
            // document is ready, jQuery moves the div into the element whose id ends in "pnlForm",
            // makes it visible and centers it, so the page must load jQuery.
            var sb = new StringBuilder();
            string name; 
            var div = new System.Web.UI.HtmlControls.HtmlGenericControl();
            var id = Guid.NewGuid();

            name = Utility.GetAppTitle();

            sb.Append(string.Format("<div id='{0}' class='Normal' style='visibility:hidden;font-weight:bold;text-align:center;font-size:8.5pt;padding:3px;margin:0 auto;white-space:nowrap;'>", id));
            sb.Append(Environment.NewLine);
            sb.Append(string.Format("<a href='http://www.formvendor.example/FormMaster' title='This Copy of {0} is Not Licensed'>This Copy of {1} is Not Licensed</a>", name, name));
            sb.Append(Environment.NewLine);
            sb.Append("</div>");
            sb.Append(Environment.NewLine);
            sb.Append("<script type='text/javascript'>");
            sb.Append(Environment.NewLine);
            sb.Append("//<![CDATA[");
            sb.Append(Environment.NewLine);
            sb.Append("jQuery.fn.hcenter = function () {");
            sb.Append(Environment.NewLine);
            // hcenter sets the CSS left offset to half the width difference between parent and
            // element. For example, a 600px parent and a 200px banner give a left of 200px.
            sb.Append("this.css('left', ((this.parent().outerWidth() - this.outerWidth()) / 2) + 'px');");
            sb.Append(Environment.NewLine);
            sb.Append("return this;");
            sb.Append(Environment.NewLine);
            sb.Append("}");
            sb.Append(Environment.NewLine);
            sb.Append("jQuery(document).ready(function ($) {");
            sb.Append(Environment.NewLine);
            sb.Append(string.Format("jQuery('#{0}')", id));
            sb.Append(".appendTo($('[id$=\"pnlForm\"]')).css({ 'visibility': 'visible' }).hcenter();");
            sb.Append(Environment.NewLine);
            sb.Append("});");
            sb.Append(Environment.NewLine);
            sb.Append("//]]>");
            sb.Append(Environment.NewLine);
            sb.Append("</script>");

            div.InnerHtml = sb.ToString();
 
            // Only the page's direct child controls are searched. The first HtmlControl whose
            // TagName is exactly "body" receives the div, so the body tag must be a server control
            // or nothing is added.
            foreach (Control c in page.Controls)
            {
                if (c is System.Web.UI.HtmlControls.HtmlControl)
                {
                    System.Web.UI.HtmlControls.HtmlControl ctl = (System.Web.UI.HtmlControls.HtmlControl)c;
                    if (ctl.TagName  == "body")
                    {
                        ctl.Controls.Add(div);
                        break;
                    }
                }
            }

        }

        public void ShowTrialMessage(Page page)
        {
            // Produces the same markup and script as ShowNagScreen, with trial link text and
            // without the nowrap style.
            var sb = new StringBuilder();
            string name;
            var div = new System.Web.UI.HtmlControls.HtmlGenericControl();
            var id = Guid.NewGuid();

            name = Utility.GetAppTitle();

            sb.Append(string.Format("<div id='{0}' class='Normal' style='visibility:hidden;font-weight:bold;text-align:center;font-size:8.5pt;padding:3px;margin:0 auto;'>", id));            
            sb.Append(Environment.NewLine);
            sb.Append(string.Format("<a href='http://www.formvendor.example/FormMaster' title='{0} Trial'>{1} Trial</a>", name, name));
            sb.Append(Environment.NewLine);
            sb.Append("</div>");
            sb.Append(Environment.NewLine);
            sb.Append("<script type='text/javascript'>");
            sb.Append(Environment.NewLine);
            sb.Append("//<![CDATA[");
            sb.Append(Environment.NewLine);
            sb.Append("jQuery.fn.hcenter = function () {");
            sb.Append(Environment.NewLine);
            sb.Append("this.css('left', ((this.parent().outerWidth() - this.outerWidth()) / 2) + 'px');");
            sb.Append(Environment.NewLine);
            sb.Append("return this;");
            sb.Append(Environment.NewLine);
            sb.Append("}");
            sb.Append(Environment.NewLine);
            sb.Append("jQuery(document).ready(function ($) {");
            sb.Append(Environment.NewLine);
            sb.Append(string.Format("jQuery('#{0}')", id));
            sb.Append(".appendTo($('[id$=\"pnlForm\"]')).css({ 'visibility': 'visible' }).hcenter();");
            sb.Append(Environment.NewLine);
            sb.Append("});");
            sb.Append(Environment.NewLine);
            sb.Append("//]]>");
            sb.Append(Environment.NewLine);
            sb.Append("</script>");            

            div.InnerHtml = sb.ToString();

            // Uses the same lookup of a direct-child server-side body; if none is found, the
            // message is silently dropped.
            foreach (Control c in page.Controls)
            {
                if (c is System.Web.UI.HtmlControls.HtmlControl)
                {
                    System.Web.UI.HtmlControls.HtmlControl ctl = (System.Web.UI.HtmlControls.HtmlControl)c;

                    if (ctl.TagName == "body")
                    {
                        ctl.Controls.Add(div);
                        break;
                    }

                }
            }

        }
        #endregion
    }
}
#pragma warning restore 1591
