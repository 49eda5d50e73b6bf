/*
 * Carries one page of a form: its grid size and label position, titles, the XML of its controls in
 * PageData, its own external-table settings and audit fields. The *Text properties turn the int
 * layout values into the strings that the designer's drop-down lists use as item values.
 */
using System;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{
    // A row of PELNEREL_FormPage (filled by CBO, so the property names are the column names);
    // exported and imported as <FormPage>.
    [XmlRoot("FormPage")]
    public class FormPageInfo
    {
        public FormPageInfo()
        {
        }

        public int FormPageID { get; set; }
        public int FormID { get; set; }
        public int PageNum { get; set; }
        public int TableColumns { get; set; }
        public int TableRows { get; set; }
        public int LabelPosition { get; set; }
        public string Title { get; set; }
        public string ShortName { get; set; }
        public string PageData { get; set; }
        public bool UseTitle { get; set; }
        public string ExtIdentityColumn { get; set; }
        public string ExtTableConnStr { get; set; }
        public string ExtTableName { get; set; }
        public int CreatedByID { get; set; }
        public DateTime CreatedDate { get; set; }
        public int LastModifiedByID { get; set; }
        public DateTime LastModifiedDate { get; set; }

        /// <summary>
        /// Lets BindDesignForm pick a list item by value: TableColumns 3 gives "3", which matches
        /// the item added for 3.
        /// </summary>
        public string TableColumnsText
        {
            get { return TableColumns.ToString(); }
        }

        public string TableRowsText
        {
            get { return TableRows.ToString(); }
        }

        public string LabelPositionText
        {
            get { return LabelPosition.ToString(); }
        }
    }
}
