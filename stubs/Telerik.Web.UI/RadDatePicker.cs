// Stand-in for Telerik.Web.UI's RadDatePicker: a date field rendered as a text input (or a browser date
// input when the page sets the attribute type="date"), read back on postback. SelectedDate is null
// when the field is empty, not a date, or before MinDate.

using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    [ValidationProperty("ValidationDate")]
    [ParseChildren(true), PersistChildren(false)]
    [ToolboxData("<{0}:RadDatePicker runat=\"server\"></{0}:RadDatePicker>")]
    public class RadDatePicker : WebControl, IPostBackDataHandler
    {
        private const string IsoFormat = "yyyy-MM-dd";

        public RadDatePicker()
            : base(HtmlTextWriterTag.Input)
        {
        }

        public DateTime? SelectedDate
        {
            get { return (DateTime?)ViewState["SelectedDate"]; }
            set { ViewState["SelectedDate"] = value; }
        }

        public DateTime MinDate
        {
            get { object o = ViewState["MinDate"]; return o == null ? new DateTime(1980, 1, 1) : (DateTime)o; }
            set { ViewState["MinDate"] = value; }
        }

        // What validators read: the date as yyyy-MM-dd (which a CompareValidator of Type Date takes), or empty.
        [Browsable(false)]
        public string ValidationDate
        {
            get { return SelectedDate.HasValue ? SelectedDate.Value.ToString(IsoFormat, CultureInfo.InvariantCulture) : string.Empty; }
        }

        private bool IsBrowserDateInput
        {
            get { return string.Equals(Attributes["type"], "date", StringComparison.OrdinalIgnoreCase); }
        }

        private string DisplayFormat
        {
            get { return CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null) Page.RegisterRequiresPostBack(this);
        }

        /// <summary>
        /// Renders a single input with no calendar popup button, unlike Telerik's RadDatePicker,
        /// which pairs its text box with a popup calendar.
        /// </summary>
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            bool browserDate = IsBrowserDateInput;
            if (!browserDate) writer.AddAttribute(HtmlTextWriterAttribute.Type, "text");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            DateTime? date = SelectedDate;
            if (date.HasValue)
            {
                string value = browserDate ? date.Value.ToString(IsoFormat, CultureInfo.InvariantCulture) : date.Value.ToString(DisplayFormat, CultureInfo.CurrentCulture);
                writer.AddAttribute(HtmlTextWriterAttribute.Value, value);
            }
            if (browserDate)
            {
                writer.AddAttribute("min", MinDate.ToString(IsoFormat, CultureInfo.InvariantCulture));
            }
            base.AddAttributesToRender(writer);
        }

        bool IPostBackDataHandler.LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string text = postCollection[postDataKey];
            if (text == null) return false;
            DateTime? old = SelectedDate;
            SelectedDate = Parse(text.Trim());
            return old != SelectedDate;
        }

        /// <summary>
        /// This stub has no SelectedDateChanged event and does nothing here, so a changed date
        /// raises nothing. Telerik's RadDatePicker raises SelectedDateChanged when the posted date
        /// differs.
        /// </summary>
        void IPostBackDataHandler.RaisePostDataChangedEvent()
        {
        }

        private DateTime? Parse(string text)
        {
            if (text.Length == 0) return null;
            DateTime value;
            if (!DateTime.TryParseExact(text, IsoFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out value)
                && !DateTime.TryParseExact(text, DisplayFormat, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out value)
                && !DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out value))
            {
                return null;
            }
            if (value < MinDate) return null;
            return value;
        }
    }
}
