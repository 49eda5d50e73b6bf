/*
 * Wraps an ASP.NET ListItem so that a list entry can be XML-serialized with an extra Category
 * string. Selected, Text, Value and Category become XML attributes, while Enabled, Attributes and
 * the inner ListItem are left out. Every property except Category reads and writes the wrapped
 * item, and Equals, GetHashCode and ToString also forward to it.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{
    [Serializable]
    public class FMListItem
    {
        /// <summary>
        /// Each constructor creates this item, so it is not null after construction.
        /// </summary>
        private ListItem _listItem;
        private string _category;

        public FMListItem()
        {
            _listItem = new ListItem();
        }

        public FMListItem(string text)
        {
            _listItem = new ListItem(text);
        }

        public FMListItem(string text, string value)
        {
            _listItem = new ListItem(text, value);
        }

        public FMListItem(string text, string value, bool enabled)
        {
            _listItem = new ListItem(text, value, enabled);
        }

        /// <summary>
        /// Only this overload sets Category; the others leave it null.
        /// </summary>
        public FMListItem(string text, string value, string category)
        {
            _listItem = new ListItem(text, value);
            _category = category;
        }

        public override bool Equals(object o)
        {
            FMListItem item = o as FMListItem;
            // When o is an FMListItem, its inner ListItem is compared; otherwise o itself is
            // handed to ListItem.Equals. Category plays no part in equality or the hash code.
            return _listItem.Equals(item != null ? item._listItem : o);
        }

        /// <summary>
        /// Returns a plain ListItem, not an FMListItem, built from the text alone.
        /// </summary>
        public static ListItem FromString(string s)
        {
            return new ListItem(s);
        }

        public override int GetHashCode()
        {
            return _listItem.GetHashCode();
        }

        public override string ToString()
        {
            return _listItem.ToString();
        }

        /// <summary>
        /// Excluded from XML, so custom attributes are lost after a serialize and deserialize round
        /// trip.
        /// </summary>
        [XmlIgnore]
        public AttributeCollection Attributes
        {
            get { return _listItem.Attributes; }
        }

        [XmlIgnore]
        public bool Enabled
        {
            get { return _listItem.Enabled; }
            set { _listItem.Enabled = value; }
        }

        [XmlAttribute("Selected")]
        public bool Selected
        {
            get { return _listItem.Selected; }
            set { _listItem.Selected = value; }
        }

        [XmlAttribute("Text")]
        public string Text
        {
            get { return _listItem.Text; }
            set { _listItem.Text = value; }
        }

        [XmlAttribute("Value")]
        public string Value
        {
            get { return _listItem.Value; }
            set { _listItem.Value = value; }
        }

        [XmlIgnore]
        public ListItem ListItem
        {
            get { return _listItem; }
        }

        [XmlAttribute("Category")]
        public string Category
        {
            get { return _category; }
            set { _category = value; }
        }
    }
}
