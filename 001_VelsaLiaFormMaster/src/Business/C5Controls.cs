using System.Web.UI.WebControls;
using Telerik.Web.UI;

namespace VelsaLia.FormMaster.Business
{
    // The form's check box and list controls; their adapters (C5ControlAdapters.cs, registered by
    // FormDispatcher) put LabelCssClass on the labels and Value on the check box.
    public class C5CheckBox : CheckBox
    {
        public string Value { get; set; }
        public string LabelCssClass { get; set; }
    }

    public class C5CheckBoxList : CheckBoxList
    {
        public string LabelCssClass { get; set; }
    }

    public class C5RadioButtonList : RadioButtonList
    {
        public string LabelCssClass { get; set; }
    }

    public class C5DatePicker : RadDatePicker
    {
    }
}
