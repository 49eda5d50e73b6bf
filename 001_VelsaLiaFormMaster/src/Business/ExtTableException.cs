/*
 * An exception that carries the external table name and the form data record id along with the
 * message and inner exception passed to it; both extra values can only be set through the
 * constructor.
 */
using System;

namespace VelsaLia.FormMaster.Business
{
    [Serializable()]
    public class ExtTableException : Exception
    {
        private int _formDataID;
        private string _extTableName;

        /// <summary>
        /// With the parameterless constructor, ExternTable stays null and FormDataID stays zero.
        /// </summary>
        public ExtTableException() : base() {}

        public ExtTableException(string message, Exception inner, string extTable, int formDataId) : base(message, inner) 
        {
            _formDataID = formDataId;
            _extTableName = extTable;
        }

        public string ExternTable
        {
            get { return _extTableName; }
        }

        public int FormDataID
        {
            get { return _formDataID; }
        }
        
    }
}
