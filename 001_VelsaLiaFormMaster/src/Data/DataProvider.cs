/*
 * Defines the abstract data-access contract for forms, submitted data, uploaded files, external
 * tables, field mappings, field rules, pages and global settings. A concrete subclass is created
 * once by reflection in the static constructor, and every caller reaches it through Instance().
 * Read methods return data readers that callers map themselves, as GlobalController does with CBO.
 * Several writes take an optional SqlTransaction so a caller can group them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using VelsaLia.FormMaster.Business;

namespace VelsaLia.FormMaster.Data
{
    public abstract class DataProvider
    {
        private static DataProvider objProvider;

        /// <summary>
        /// Runs once before the first use of the type; if creation throws, every later access to
        /// the type fails with a TypeInitializationException.
        /// </summary>
        static DataProvider()
        {
            objProvider = null;
            CreateProvider();
        }

        /// <summary>
        /// Protected so that only subclasses can be constructed.
        /// </summary>
        protected DataProvider()
        {
        }

        private static void CreateProvider()
        {
            // DotNetNuke resolves the concrete type from the configured provider for the "data"
            // type and this namespace; the cast throws if the created object is not a
            // DataProvider.
            objProvider = (DataProvider)DotNetNuke.Framework.Reflection.CreateObject("data", "VelsaLia.FormMaster.Data", "");
        }

        /// <summary>
        /// Returns the same object on every call, and the static constructor guarantees it is set
        /// only once.
        /// </summary>
        public static DataProvider Instance()
        {
            return objProvider;
        }

        public abstract string ConnectionString { get; }

        public abstract string ObjectQualifier { get; }

        /// <summary>
        /// Forms are read by module id, while DeleteForm takes a form id.
        /// </summary>
        public abstract IDataReader GetForm(int moduleId);
        public abstract IDataReader ListForm();
        /// <summary>
        /// Most option settings are passed as bytes, so each must lie between 0 and 255.
        /// </summary>
        public abstract int AddForm(int portalID, int moduleID, string formName, byte emailFromAction, string fromAddress, string emailSendFromControl, string bccAddress, byte emailSendAction, string emailSendTo, string emailSendToControl, bool saveData, byte tableColumns, byte tableRows, string tableClass, byte labelPosition, bool showCcMe, string emailCcMeControl, string connectionString, string formQuery, bool useCaptcha, string captchaCharacters, bool useExtTable, string ExtIdentityColumn, string extTableConnStr, string extTableName, byte replyToAction, string replyTo, string replyToControl, string formDefinition, int createdByID, bool ExtTableForEachPage);
        public abstract void UpdateForm(int moduleID, string formName, byte emailFromAction, string fromAddress, string emailSendFromControl, string bccAddress, byte emailSendAction, string emailSendTo, string emailSendToControl, bool saveData, byte tableColumns, byte tableRows, string tableClass, byte labelPosition, bool showCcMe, string emailCcMeControl, string connectionString, string formQuery, bool useCaptcha, string captchaCharacters, bool useExtTable, string ExtIdentityColumn, string extTableConnStr, string extTableName, byte replyToAction, string replyTo, string replyToControl, string formDefinition, int lastModifiedByID, bool ExtTableForEachPage);
        public abstract void DeleteForm(int formID);
        /// <summary>
        /// Changes only the definition and modifier, without resending all the settings UpdateForm
        /// needs.
        /// </summary>
        public abstract void UpdateFormDefinition(int moduleId, string formDefinition, int lastModifiedById);
        public abstract bool HasUserPosted(int moduleId, int userId);

        /// <summary>
        /// These take a connection string and query text per call, so they can target a database
        /// other than ConnectionString.
        /// </summary>
        public abstract DataTable ExecuteSQL(string connectionString, string query);
        public abstract DataSet ExecuteDataSet(string connectionString, string query);
        public abstract IDataReader ExecuteDataReader(string connString, string query);

        public abstract IDataReader GetFormData(int formDataID, int moduleId);
        /// <summary>
        /// Combines a date range with paging by page number and page size.
        /// </summary>
        public abstract IDataReader ListFormData(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize);
        public abstract IDataReader ListFormDataExt(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize);
        /// <summary>
        /// The transaction defaults to null; passing the same SqlTransaction to several calls lets
        /// them commit or roll back together.
        /// </summary>
        public abstract int AddFormData(int formID, int portalID, int moduleID, string formData, int extTableRowId, int createdByID, SqlTransaction objTransaction = null);
        public abstract void UpdateFormData(int formDataId, int formID, int portalID, int moduleID, string formData, int extTableRowId, int lastModifiedByID, SqlTransaction objTransaction = null);
        public abstract void DeleteFormDataRange(int moduleId, DateTime dtStart, DateTime dtEnd, SqlTransaction objTransaction = null);
        public abstract void DeleteFormData(int moduleId, int formDataId, SqlTransaction objTransaction = null);

        /// <summary>
        /// The mapping list pairs form fields with table columns, as stored by AddFormMapping.
        /// </summary>
        public abstract int AddExtTableData(string sql, List<FormMappingInfo> alMappings, string connString, CultureInfo userCulture);
        public abstract void UpdateExternalTable(string sql, List<FormMappingInfo> alMappings, string connString, CultureInfo userCulture);
        public abstract void DeleteExternalTable(string sql, string connString);
        public abstract IDataReader GetExtIdByDate(int moduleId, DateTime dtStart, DateTime dtEnd);
        public abstract void SetExtTableIdNull(int moduleId);
        /// <summary>
        /// Like SetExtTableIdNull, but limited to one page of a form rather than a whole module.
        /// </summary>
        public abstract void SetPageExtTableIdNull(int formID, int pageNum);

        public abstract IDataReader GetFormFileData(int fileDataId);
        public abstract IDataReader ListFormFileData();
        public abstract IDataReader GetFormFileDataByFormData(int formDataID);
        public abstract IDataReader GetFormFileDataByControlId(int formDataId, string controlId);
        /// <summary>
        /// File content can be described by a file path, by fileData bytes with inDB set, or both,
        /// since both are passed.
        /// </summary>
        public abstract int AddFormFileData(int formDataId, int portalId, int moduleId, string controlId, string contentType, int contentLength, string filePath, string origFileName, string fileName, bool inDB, byte[] fileData, int createdByID, SqlTransaction objTransaction = null);
        public abstract void UpdateFormFileData(int fileDataId, int formDataId, string contentType, int contentLength, string filePath, string origFileName, string fileName, bool inDB, byte[] fileData, int lastModifiedByID, SqlTransaction objTransaction = null);
        public abstract void DeleteFormFileData(int fileDataId, SqlTransaction objTransaction = null);
        public abstract IDataReader GetFilesByModuleID(int moduleId);

        /// <summary>
        /// idCsv carries several ids in one comma-separated string.
        /// </summary>
        public abstract IDataReader GetFormDataToCopy(int moduleId, string idCsv);
        public abstract int GetFormDataToCopyCount(int moduleId, string idCsv);
        public abstract IDataReader GetWsFormData(int formDataId, string moduleIds, DateTime dtStart, DateTime dtEnd);

        public abstract IDataReader GetFormMappingByForm(int formID);
        public abstract IDataReader GetFormMappingByPage(int formID, int pageNum);
        /// <summary>
        /// Column type, length, precision, scale and nullability are stored per mapping, and
        /// pageNum links it to a form page.
        /// </summary>
        public abstract int AddFormMapping(int formID, string formField, string tableField, string dataType, int length, byte prec, byte scale, string nullable, int pageNum);
        public abstract void DeleteFormMappings(int formID);
        public abstract void DeleteFormMappingsByPage(int formID, int pageNum);

        public abstract IDataReader GetFormFieldRulesByForm(int formID);
        public abstract int AddFormFieldRules(int formID, string sourceField, string sourceFieldName, string containsValue, byte fieldType, string formFields);
        public abstract void DeleteFormFieldRules(int fieldRuleID);
        public abstract void DeleteFormFieldRulesByForm(int formID);

        public abstract IDataReader GetFormPage(int formPageID);
        public abstract IDataReader ListFormPages();
        /// <summary>
        /// Unlike AddForm, the created and modified dates are passed in explicitly.
        /// </summary>
        public abstract int AddFormPage(int formID, int pageNum, byte tableColumns, byte tableRows, byte labelPosition, string title, string shortName, string pageData, bool useTitle, string ExtIdentityColumn, string ExtTableConnStr, string ExtTableName, int createdByID, DateTime createdDate, int lastModifiedByID, DateTime lastModifiedDate);
        public abstract void UpdateFormPage(int formPageID, int formID, int pageNum, byte tableColumns, byte tableRows, byte labelPosition, string title, string shortName, string pageData, bool useTitle, string ExtIdentityColumn, string ExtTableConnStr, string ExtTableName, int createdByID, DateTime createdDate, int lastModifiedByID, DateTime lastModifiedDate);
        public abstract void DeleteFormPage(int formPageID);
        public abstract void DeleteFormPageByFormID(int formID);
        public abstract void DeleteFormPageByPageNum(int formID, int pageNum);
        public abstract IDataReader GetFormPagesByFormID(int formID);

        /// <summary>
        /// The global key/value settings used by GlobalController.
        /// </summary>
        public abstract IDataReader GetGlobal(int globalID);
        public abstract IDataReader GetGlobalByKey(string itemKey);
        public abstract IDataReader ListGlobals();
        public abstract int AddGlobal(string itemKey, string itemValue);
        public abstract void UpdateGlobal(int globalID, string itemKey, string itemValue);
        public abstract void DeleteGlobal(int globalID);
    }
}
