/*
 * Holds three static arrays of database table names. MaskTables lists platform tables and this
 * module's own tables, and the two other arrays hold further groups under the names
 * MaskTablesDNN5_2 and MaskTablesDNN6. The arrays are public, static and writable, so every caller
 * shares the same instances.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

using VelsaLia.FormMaster.Data;

namespace VelsaLia.FormMaster
{
    sealed class FMGlobals
    {

        #region Arrays of portal tables

        /// <summary>
        /// MaskTables already contains every entry of MaskTablesDNN5_2, from Dashboard_Controls
        /// through WorkflowStates, so merging the two arrays produces duplicates.
        /// </summary>
        public static string[] MaskTables = { "Affiliates", "AnonymousUsers", "aspnet_Applications", "aspnet_Membership", "aspnet_Profile", "aspnet_Roles", "aspnet_SchemaVersions", "aspnet_Users", "aspnet_UsersInRoles", "Assemblies", "Authentication", "Banners", "PELNEREL_Form", "PELNEREL_FormData", "PELNEREL_FormFieldRules", "PELNEREL_FormFileData", "PELNEREL_FormMapping", "Classification", "DesktopModules", "EventLog", "EventLogConfig", "EventLogTypes", "EventQueue", "Files", "FolderPermission", "Folders", "HostSettings", "HtmlText", "Lists", "ModuleControls", "ModuleDefinitions", "ModulePermission", "Modules", "ModuleSettings", "Permission", "PortalAlias", "PortalDesktopModules", "Portals", "Profile", "ProfilePropertyDefinition", "RoleGroups", "Roles", "Schedule", "ScheduleHistory", "ScheduleItemSettings", "SearchCommonWords", "SearchIndexer", "SearchItem", "SearchItemWord", "SearchItemWordPosition", "SearchWord", "SiteLog", "Skins", "SystemMessages", "TabModules", "TabModuleSettings", "TabPermission", "Tabs", "UrlLog", "Urls", "UrlTracking", "UserAuthentication", "UserPortals", "UserProfile", "UserRoles", "Users", "UsersOnline", "VendorClassification", "Vendors", "Dashboard_Controls", "DesktopModulePermission", "HtmlTextLog", "HtmlTextUsers", "LanguagePacks", "Languages", "Links", "Packages", "PackageTypes", "PortalLanguages", "PortalLocalization", "PortalSettings", "SkinControls", "SkinPackages", "TabSettings", "WebServers", "Workflow", "WorkflowStates", "Version" };
        public static string[] MaskTablesDNN5_2 = { "Dashboard_Controls", "DesktopModulePermission", "HtmlTextLog", "HtmlTextUsers", "LanguagePacks", "Languages", "Links", "Packages", "PackageTypes", "PortalLanguages", "PortalLocalization", "PortalSettings", "SkinControls", "SkinPackages", "TabSettings", "WebServers", "Workflow", "WorkflowStates" };
        /// <summary>
        /// None of these names appear in MaskTables, including the two module tables listed first.
        /// </summary>
        public static string[] MaskTablesDNN6 = { "PELNEREL_FormPage", "PELNEREL_Global", "ContentItems", "ContentItems_MetaData", "ContentItems_Tags", "ContentTypes", "FolderMappings", "FolderMappingsSettings", "Messaging_Messages", "MetaData", "Taxonomy_ScopeTypes", "Taxonomy_Terms", "Taxonomy_Vocabularies", "Taxonomy_VocabularyTypes" };

        #endregion
    }
}
