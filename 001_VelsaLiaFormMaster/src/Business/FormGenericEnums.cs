using System;

namespace VelsaLia.FormMaster.Business
{
    //Enum DocType - for selecting the docType header
    public enum DocType
    {
        HTML40,
        XHTML10,
        XHTML11
    }

    //Enum CaptchaType - different types of captchas that can be integrated with the form
    public enum CaptchaType
    {
        DefaultCaptcha = 0,
        GoogleReCaptcha = 1
    }

    //Enum FormPostResult - different types of post result.
    public enum FormPostResult
    {
        Success = 0,
        FailedEmail = 1,
        FailedRegistration = 2,
    }

    //Enum TemplateType - Selecting the Template type of the editor. 
    public enum TemplateType
    {
        XSL = 1,
        Text = 2,
        Custom = 3
    }

    public enum EmailEncoding
    {
        Default,
        UTF8,
        UTF7,
        Unicode,
        ASCII,
        UTF32,
        BigEndianUnicode
    }

    public enum ButtonType
    {
        None = 0,
        Button = 1,
        LinkButton = 2,
        ImageButton = 3
    }

    public enum ControlType
    {
        None = 0,
        TextBox = 1,
        DropDownList = 2,
        CheckBox = 3,
        CheckBoxList = 4,
        RadioButtonList = 5,
        RequiredFieldValidator = 6,
        RegularExpressionValidator = 7,
        ListBox = 8,
        CompareValidator = 9,
        Label = 10,
        FileUpload = 11,
        SubmitButton = 12,
        HiddenField = 13,
        ChkListValidator = 14,
        HTMLEditor = 15
    }

    public enum JsonDataType
    {
        Json = 0,
        Html = 1
    }
}
