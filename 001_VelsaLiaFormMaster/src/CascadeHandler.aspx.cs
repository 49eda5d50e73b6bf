/*
 * Returns, as XML, the list items for one form control, filtered by category. The request supplies
 * moduleid, targetid and category. FormController loads the target control's settings. If
 * FillListItemText is set, the control's field query is run and the columns of the result decide
 * how the list is built. Otherwise the control's stored list items are filtered.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using VelsaLia.FormMaster.Business;
using System.Collections.Generic;


namespace VelsaLia.FormMaster
{
    public partial class CascadeHandler : System.Web.UI.Page
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {
            Response.ContentType = "text/xml";

            List<ListItem> li = null;
            int iModuleId = 0;

            // A moduleid that is missing or not numeric leaves iModuleId at 0.
            int.TryParse(Utility.CleanInputAll(Request["moduleid"]), out iModuleId);
            string sTargetId = Utility.CleanInputAll(Request["targetid"]);
            string category = Utility.CleanInputAll(Request["category"]);

            var fc = new FormController(iModuleId);
            var cFormControlInfo = fc.GetFormControlInfo(sTargetId);
            if (!string.IsNullOrEmpty(cFormControlInfo.FillListItemText))
            {
                var dt = fc.GetQueryData(cFormControlInfo.ConnectionString, cFormControlInfo.FieldQuery);
                li = new List<ListItem>();

                // If the result has a "Results" column, a lone prompt item with an empty value is
                // returned only when category is "0". Otherwise an empty list is serialized.
                if (dt.Columns.Contains("Results"))
                {
                    
                    if (category == "0")
                    {
                        li.Add(new ListItem(cFormControlInfo.PromptText, ""));
                        
                    }
                }
                else if (dt.Columns.Contains("Category"))
                {
                    // The stored items are replaced by the query rows, then filtered by category.
                    // For example, with rows in categories A, A and B and category "B", the result
                    // is the select item followed by one item.
                    cFormControlInfo.ListItems.Clear();
                    foreach (DataRow dr in dt.Rows)
                    {
                        cFormControlInfo.ListItems.Add(new FMListItem(dr[cFormControlInfo.FillListItemText].ToString(), dr[cFormControlInfo.FillListItemValue].ToString(), dr["Category"].ToString()));
                    }
                    
                    li = cFormControlInfo.ListItems.Cast<FMListItem>().Where(i => i.Category == category).Select(i => i.ListItem).ToList();

                    // The "0" select item is added only when something matched, so no matches
                    // gives an empty list.
                    if (li.Count > 0)
                    {
                        li.Insert(0, new ListItem(cFormControlInfo.SelectText, "0"));
                    }
                    
                            

                }
                else if (dt.Columns.Contains(cFormControlInfo.FillListItemText))
                {
                    // This branch does no category filtering: the select item comes first, then
                    // every row. If none of the three column checks matches, li stays empty.
                    li.Add(new ListItem(cFormControlInfo.SelectText, "0"));
                    foreach (DataRow dr in dt.Rows)
                    {
                        li.Add(new ListItem(dr[cFormControlInfo.FillListItemText].ToString(), dr[cFormControlInfo.FillListItemValue].ToString()));
                    }
                }


            }
            else
            {
                li = cFormControlInfo.ListItems.Cast<FMListItem>().Where(i => i.Category == category).Select(i => i.ListItem).ToList();
                // Here the select item is added even when no stored item matches the category.
                li.Insert(0, new ListItem(cFormControlInfo.SelectText, "0"));
            }

            Response.Write(Utility.XmlSerialize<List<ListItem>>(li));
            // Ends the response so that nothing else is written after the XML.
            Response.End(); 
        }
        
        
    }
}
