/*
 * Holds the outcome of moving form data rows into an external table: how many rows were tried, how
 * many succeeded and how many failed, the target table name, and a list of ExtTableException
 * entries. The class is marked serializable, and the exception list is left out of XML
 * serialization.
 */
using System;
using Microsoft.VisualBasic;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace VelsaLia.FormMaster.Business
{

        [Serializable()]
        public class DataTransferInfo
        {
            private int _totalRows;
            private int _successRows;
            private int _failedRows;
            private string _extTableName;
            private List<ExtTableException> _exceptionList;

            public DataTransferInfo()
            {
                // The list is created here so callers can add to ExceptionList straight away;
                // ExceptionList has no setter, so this stays the only list instance for the
                // object.
                _exceptionList = new List<ExtTableException>();
                _totalRows = 0;
                _successRows = 0;
                _failedRows = 0;
            }

            public int TotalRows
            {
                get { return _totalRows; }
                set { _totalRows = value; }
            }

            public int SuccessRows
            {
                get { return _successRows; }
                set { _successRows = value; }
            }

            public int FailedRows
            {
                get { return _failedRows; }
                set { _failedRows = value; }
            }

            public string ExtTableName
            {
                get { return _extTableName; }
                set { _extTableName = value; }
            }

            /// <summary>
            /// XmlIgnore keeps the exception list out of XML output, so a round trip through XML
            /// brings back only the counts and the table name.
            /// </summary>
            [XmlIgnore()]
            public List<ExtTableException> ExceptionList
            {
                get { return _exceptionList; }
            }   

        }
}
