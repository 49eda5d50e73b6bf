/*
 * Groups the module's form options in one object: mail and auto-responder, captcha, user
 * registration from form fields, redirects, validation-summary display, table and label layout,
 * and wizard navigation texts and styles. It has no logic of its own. Each value either comes from
 * its initializer or stays at the language default until something assigns it. The types come from
 * the ASP.NET web controls (HorizontalAlign, ValidationSummaryDisplayMode) and from the module's
 * Business namespace.
 */
using System;
using System.Web.UI.WebControls;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster
{
    // The module's settings: each property is the module setting of the same name
    // (Utility.GetFormSettings/SaveFormSettings load and save them).
    public class FormSettings
    {
        /// <summary>
        /// Every string property starts as string.Empty, so a new instance that has not been loaded
        /// yet yields no nulls from its strings; a setter can still store null.
        /// </summary>
        public string ARAttachment { get; set; } = string.Empty;
        /// <summary>
        /// Bools start false and ints start at 0 until set, so an unloaded instance has every
        /// switch off.
        /// </summary>
        public bool AllowAnonUploads { get; set; }
        public bool AppendToSubject { get; set; }
        public bool AuthFileDownloads { get; set; }
        public string AutoRespFromEmail { get; set; } = string.Empty;
        public string AutoRespSubject { get; set; } = string.Empty;
        public string AutoRespToField { get; set; } = string.Empty;
        public CaptchaType CaptchaType { get; set; }
        public int CellHeight { get; set; }
        public bool DataDirectLink { get; set; }
        public string EmailField { get; set; } = string.Empty;
        public bool EnableClientScript { get; set; }
        public EmailEncoding Encoding { get; set; }
        public bool ExcludeFieldsHiddenByFieldRulesInEmails { get; set; }
        public string FirstNameField { get; set; } = string.Empty;
        /// <summary>
        /// HorizontalAlign properties start at HorizontalAlign.NotSet, the enum's zero value, which
        /// requests no alignment.
        /// </summary>
        public HorizontalAlign FormTableAlignment { get; set; }
        public string FormTableHeight { get; set; } = string.Empty;
        public string FormTableWidth { get; set; } = string.Empty;
        public string GlobalUploadPath { get; set; } = string.Empty;
        public int GroupWidth { get; set; }
        public bool HardRowBreaks { get; set; }
        public bool HidePostedBy { get; set; }
        public bool InSurveyMode { get; set; }
        public HorizontalAlign LabelAlign { get; set; }
        public int LabelWidth { get; set; }
        public string LastNameField { get; set; } = string.Empty;
        /// <summary>
        /// Starts at DateTime.MinValue until a date is assigned.
        /// </summary>
        public DateTime LastReportDate { get; set; }
        public string PasswordField { get; set; } = string.Empty;
        public string RedirectType { get; set; } = string.Empty;
        public string RedirectUrl { get; set; } = string.Empty;
        public bool RegisterUser { get; set; }
        public string RequiredFieldSymbol { get; set; } = string.Empty;
        public bool ResponsiveLayout { get; set; }
        public string SecretKey { get; set; } = string.Empty;
        public bool SendAutoResponder { get; set; }
        public bool SendHtmlEmail { get; set; }
        public bool SendMultipart { get; set; }
        public bool ShowValidationSummary { get; set; }
        public bool ShowValidationSummaryMessageBox { get; set; }
        public string SilentPostUrl { get; set; } = string.Empty;
        public string SiteKey { get; set; } = string.Empty;
        public string SubjectFieldValue { get; set; } = string.Empty;
        public string SubjectFieldValue2 { get; set; } = string.Empty;
        public bool SuppressReqFldText { get; set; }
        public string SuppressedFieldCharacter { get; set; } = string.Empty;
        public bool SupressFieldValidationMessages { get; set; }
        public HorizontalAlign TableAlignment { get; set; }
        public string TableClass { get; set; } = string.Empty;
        public string TableWidth { get; set; } = string.Empty;
        /// <summary>
        /// This is the one non-string property given an initializer, so it starts as
        /// TemplateType.Text, whatever that member's underlying number is.
        /// </summary>
        public TemplateType TemplateType { get; set; } = TemplateType.Text;
        public string TextTemplate { get; set; } = string.Empty;
        public bool UseCustomXslt { get; set; }
        public bool UseDefaultFieldFormatting { get; set; }
        public bool UseFieldForSubject { get; set; }
        public bool UseFormErrorFormatting { get; set; }
        public bool UseTransactions { get; set; }
        public bool UseValidationSummary { get; set; }
        public string UserNameField { get; set; } = string.Empty;
        public string UserRoles { get; set; } = string.Empty;
        public string ValidationSummaryCssClass { get; set; } = string.Empty;
        public string ValidationSummaryHeading { get; set; } = string.Empty;
        public HorizontalAlign ValidationSummaryHorzAlign { get; set; }
        public int ValidationSummaryInsertAtRow { get; set; }
        public ValidationSummaryDisplayMode ValidationSummaryMode { get; set; }
        public string WizardButtonClass { get; set; } = string.Empty;
        /// <summary>
        /// Qualified with Business because System.Web.UI.WebControls, imported above, also declares
        /// a ButtonType enum, and the bare name would be ambiguous.
        /// </summary>
        public Business.ButtonType WizardButtonType { get; set; }
        public string WizardFinishNextImage { get; set; } = string.Empty;
        public string WizardFinishText { get; set; } = string.Empty;
        public HorizontalAlign WizardLegendAlign { get; set; }
        public string WizardLegendClass { get; set; } = string.Empty;
        public string WizardNextImage { get; set; } = string.Empty;
        public string WizardNextText { get; set; } = string.Empty;
        public string WizardPrevImage { get; set; } = string.Empty;
        public string WizardPrevText { get; set; } = string.Empty;
        public bool WizardShowSteps { get; set; }
        public string WizardStartNextImage { get; set; } = string.Empty;
        public string WizardStartText { get; set; } = string.Empty;
        public string WizardStepClass { get; set; } = string.Empty;
        public string WizardStepText { get; set; } = string.Empty;
        public string WizardStepTitleClass { get; set; } = string.Empty;
        public HorizontalAlign WizardStepsAlign { get; set; }
        public HorizontalAlign WizardTitleAlign { get; set; }
        public string WsAccessRoles { get; set; } = string.Empty;
    }
}
