/*
 * Holds one global setting row, an id with a string key and value, and is filled by
 * GlobalController through its public setters.
 */
namespace VelsaLia.FormMaster.Business
{
    public class GlobalInfo
    {
        private int _globalID;
        /// <summary>
        /// Starts as empty strings, so a new instance has non-null key and value until null is
        /// assigned.
        /// </summary>
        private string _itemKey = string.Empty;
        private string _itemValue = string.Empty;

        /// <summary>
        /// Leaves every field at its default, so the properties can be set one at a time, as CBO
        /// mapping does.
        /// </summary>
        public GlobalInfo()
        {
        }

        public GlobalInfo(int globalID, string itemKey, string itemValue)
        {
            GlobalID = globalID;
            ItemKey = itemKey;
            ItemValue = itemValue;
        }

        public int GlobalID
        {
            get { return _globalID; }
            set { _globalID = value; }
        }

        public string ItemKey
        {
            get { return _itemKey; }
            set { _itemKey = value; }
        }

        public string ItemValue
        {
            get { return _itemValue; }
            set { _itemValue = value; }
        }
    }
}
