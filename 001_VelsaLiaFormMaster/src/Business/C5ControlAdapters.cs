/*
 * Adjusts the rendered markup of the C5 check box and list controls through the standard ASP.NET
 * control adapter mechanism. The single check box is changed before rendering, by copying its
 * label class and value into the label and input attribute collections. The two list adapters take
 * a different route. They render the base output into a string buffer and pass it through
 * C5ListMarkup.Decorate, which rewrites each item's label tag.
 */
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.Adapters;

namespace VelsaLia.FormMaster.Business
{
    // Render the C5 controls as the framework does, with the control's LabelCssClass on the labels
    // and the check box's Value on its input.
    public class C5CheckBoxAdapter : ControlAdapter
    {
        protected override void Render(HtmlTextWriter writer)
        {
            C5CheckBox chk = (C5CheckBox)Control;
            // A null or empty class or value leaves the attributes the framework would render
            // unchanged.
            if (!string.IsNullOrEmpty(chk.LabelCssClass))
            {
                chk.LabelAttributes["class"] = chk.LabelCssClass;
            }
            if (!string.IsNullOrEmpty(chk.Value))
            {
                chk.InputAttributes["value"] = chk.Value;
            }
            base.Render(writer);
        }
    }

    public class C5CheckBoxListAdapter : ControlAdapter
    {
        protected override void Render(HtmlTextWriter writer)
        {
            // List items render their own labels, so the markup is captured in a buffer and edited
            // afterwards.
            StringWriter html = new StringWriter();
            base.Render(new HtmlTextWriter(html));
            writer.Write(C5ListMarkup.Decorate(html.ToString(), ((C5CheckBoxList)Control).LabelCssClass));
        }
    }

    public class C5RadioButtonListAdapter : ControlAdapter
    {
        protected override void Render(HtmlTextWriter writer)
        {
            StringWriter html = new StringWriter();
            base.Render(new HtmlTextWriter(html));
            writer.Write(C5ListMarkup.Decorate(html.ToString(), ((C5RadioButtonList)Control).LabelCssClass));
        }
    }

    internal static class C5ListMarkup
    {
        // Gives each item's <label> the list's label class.
        internal static string Decorate(string html, string labelCssClass)
        {
            if (string.IsNullOrEmpty(labelCssClass))
            {
                return html;
            }
            // The class is attribute-encoded and inserted right after each "<label ". For example,
            // class "x" turns "<label for=\"a\">" into "<label class=\"x\" for=\"a\">".
            return html.Replace("<label ", "<label class=\"" + HttpUtility.HtmlAttributeEncode(labelCssClass) + "\" ");
        }
    }
}
