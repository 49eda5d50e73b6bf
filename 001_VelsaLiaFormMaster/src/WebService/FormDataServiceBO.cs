/*
 * Turns stored form submissions into a DataSet. The data layer returns the results XML in pieces,
 * which are joined, run through an XSLT into a table layout, and loaded into a DataSet whose
 * column names are then made readable. An empty result from the database and a transform that
 * yields no rows both raise an ArgumentException with the message "NoDataAvailable", which
 * GetFormPosts passes on to its caller.
 */
using System;
using System.Data;
using System.Xml;
using System.IO;
using System.Text;
using System.Xml.Xsl;
using VelsaLia.FormMaster.Data;
using System.Transactions;
using System.Web;
using System.Web.Services;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;  
using System.Web.Services.Protocols;

namespace VelsaLia.FormMaster.WebService
{
	public class FormDataServiceBO
    {   
        
        /// <summary>
        /// Filters by form data id, a text list of module ids, and a start and end date, all handed
        /// unchanged to the data provider.
        /// </summary>
        public DataSet GetFormPosts(int formDataId, string moduleIds, DateTime dtStart, DateTime dtEnd)
        {
            DataSet dsReturn = null;
            
            try
            {                

                string resultsXML = GetFormResults(formDataId, moduleIds, dtStart, dtEnd);

                dsReturn = GetDataSetFromFormResults(resultsXML); 
            }
            catch (Exception exc)
            {
                throw exc;
            }
            return dsReturn;
        }

        private string GetFormResults(int formDataId, string moduleIds, DateTime dtStart, DateTime dtEnd)
        {        
            
            System.Data.SqlClient.SqlDataReader dr = null;
            StringBuilder sbResults = new StringBuilder(50000);

            dr = (System.Data.SqlClient.SqlDataReader) DataProvider.Instance().GetWsFormData(formDataId, moduleIds, dtStart, dtEnd);

            try
            {
                // The XML may span several rows; each row's first column is appended in order, so
                // the pieces join into one document only when read whole and in sequence.
                while (dr.Read())
                {
                    sbResults.Append(dr.GetValue(0));
                }
            }
            finally
            {
                // Closing in finally releases the reader even when a read fails.
                dr.Close();
            }

            if (sbResults.Length == 0)
            {
                throw new ArgumentException("NoDataAvailable");
            }

            return sbResults.ToString();       
        }

        private DataSet GetDataSetFromFormResults(string xml)
        {
                          
            XslCompiledTransform xslTrans;
            XsltArgumentList argsTransform;
            StringWriter strWriter;
            NameTable nTable = new NameTable();
            XmlNamespaceManager nManager = new XmlNamespaceManager(nTable);
            // Binds the empty prefix to the form-data namespace in the parser context, so
            // unprefixed elements of the results XML are read as members of it.
            nManager.AddNamespace("", "http://zalbetor.com/FormData.xsd");

            bool hasData = true;

            XmlParserContext context = new XmlParserContext(null, nManager, null, XmlSpace.None);

            xslTrans = new XslCompiledTransform();
            argsTransform = new XsltArgumentList();
            // The stylesheet path is relative, so it resolves against the folder of the current
            // request's page.
            xslTrans.Load(HttpContext.Current.Server.MapPath("assets/xslt/FormResultsDataSet.xslt"));

            strWriter = new StringWriter(); 

            XmlTextReader xmlReader = new XmlTextReader(xml, XmlNodeType.Document, context);
            // A null resolver keeps the reader from fetching external entities or documents.
            xmlReader.XmlResolver = null;

            xslTrans.Transform(xmlReader, argsTransform, XmlWriter.Create(strWriter), null);
                       
            XmlTextReader strReader = new XmlTextReader(strWriter.ToString(), XmlNodeType.Document, context);
            strReader.XmlResolver = null;

            strWriter.Close();

            DataSet dsDataResult = new DataSet();

            // ReadXml infers tables and columns from the transformed XML; only the first table is
            // checked and renamed.
            dsDataResult.ReadXml(strReader);

            if(dsDataResult.Tables.Count > 0)
            {
                DataTable dt = null;
                string strNewColName;

                dt = dsDataResult.Tables[0];

                if (dt.Rows.Count > 0)
                {
                    foreach (DataColumn column in dt.Columns)
                    {
                        if (column.ColumnName == "Submitted_By")
                        {
                            strNewColName = "SubmittedBy";

                            strNewColName = Utility.GetValidXmlSafeString(strNewColName);
                            column.ColumnName = strNewColName;
                        }
                        // Underscores become spaces and null characters are trimmed from the ends,
                        // so "First_Name" becomes "First Name"; Submitted_By was renamed above and
                        // so becomes "SubmittedBy".
                        column.ColumnName = column.ColumnName.Replace("_", " ").Trim('\0');
                    }
                }
                else
                {
                    hasData = false;   
                }
            }
            else
            {
                hasData = false;
            }

            if (!hasData)
            {
                throw new ArgumentException("NoDataAvailable");
            }

            return dsDataResult;
        }
				
	}

   
}
