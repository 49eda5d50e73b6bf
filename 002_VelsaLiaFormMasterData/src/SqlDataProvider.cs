/*
 * Implements the module's data access against SQL Server by mapping each abstract DataProvider
 * call onto either a stored procedure or caller-supplied SQL text. The constructor reads the
 * DotNetNuke "data" provider configuration once and caches the connection string, database owner
 * and object qualifier. Every stored-procedure call then builds its name as owner + qualifier +
 * procedure name. Procedures run through SqlHelper with positional value arrays, so each array's
 * order must match the procedure's parameter order, and GetNull turns DotNetNuke null markers into
 * DBNull on the way in. Write methods that take an optional SqlTransaction run inside it when one
 * is given, and the external-table methods build typed SqlParameters from FormMappingInfo lists
 * for the caller's own SQL.
 */
#region Usings

using System;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;

using Microsoft.ApplicationBlocks.Data;

using DotNetNuke.Framework.Providers;
using DotNetNuke.Common;

using VelsaLia.FormMaster.Business;

#endregion

namespace VelsaLia.FormMaster.Data
{
    /// <summary>
    /// SqlDataProvider
    /// This is the SQL Server Data Provider for the FormMaster module
    /// </summary>
    public class SqlDataProvider : DataProvider
    {
        #region Private Members
        /// <summary>
        /// Key passed to ProviderConfiguration.GetProviderConfiguration; it selects the site's data
        /// provider section, so this module uses the same database settings as the rest of the
        /// site.
        /// </summary>
        private const string ProviderType = "data";
        /// <summary>
        /// Set once in the constructor and only read there; the values below are extracted from it
        /// and cached for the provider's lifetime.
        /// </summary>
        private ProviderConfiguration _providerConfiguration;
        /// <summary>
        /// Resolved connection string for every stored-procedure call. The ad-hoc query and
        /// external-table methods fall back to it when their own connection string is empty.
        /// </summary>
        private string _connectionString;
        private string _providerPath;
        /// <summary>
        /// Table and procedure name prefix; the constructor guarantees that a non-empty value ends
        /// in an underscore.
        /// </summary>
        private string _objectQualifier;
        /// <summary>
        /// Schema prefix; the constructor guarantees that a non-empty value ends in a dot.
        /// </summary>
        private string _databaseOwner;
        private const string ModuleQualifier = "";

        #endregion

        #region Constructors

        /// <summary>
        /// Resolves all connection and naming settings up front, so every method below can build
        /// names and open connections without reading configuration again.
        /// </summary>
        public SqlDataProvider()
        {
            // Read the configuration specific information for this provider
            _providerConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType);

            // Picks the provider entry named by the section's DefaultProvider. Its attributes
            // supply the connection string, path, qualifier and owner read below.
            Provider objProvider = ((Provider)(_providerConfiguration.Providers[_providerConfiguration.DefaultProvider]));

            // The named entry in the application's connectionStrings section wins only when the
            // provider names one and that entry's text is non-empty; otherwise the provider's own
            // inline connectionString attribute is used.
            if ((objProvider.Attributes["connectionStringName"] != "" && System.Configuration.ConfigurationManager.ConnectionStrings[objProvider.Attributes["connectionStringName"]].ConnectionString != ""))
            {
                _connectionString = System.Configuration.ConfigurationManager.ConnectionStrings[objProvider.Attributes["connectionStringName"]].ConnectionString;
            }
            else
            {
                _connectionString = objProvider.Attributes["connectionString"];
            }

            // Cached only so that the ProviderPath property can return it; no query in this class
            // builds anything from it.
            _providerPath = objProvider.Attributes["providerPath"];
            _objectQualifier = objProvider.Attributes["objectQualifier"];

            // Normalises the prefix so names join without a separator: "dnn" becomes "dnn_",
            // "dnn_" is left as is, and an empty qualifier stays empty, so procedure names then
            // carry no prefix.
            if (_objectQualifier != "" & _objectQualifier.EndsWith("_") == false)
            {
                _objectQualifier += "_";
            }

            _databaseOwner = objProvider.Attributes["databaseOwner"];

            // Same normalisation for the schema: "dbo" becomes "dbo.". With qualifier "dnn_" a
            // procedure is then called as "dbo.dnn_PELNEREL_FormGet".
            if (_databaseOwner != "" & _databaseOwner.EndsWith(".") == false)
            {
                _databaseOwner += ".";
            }

        }

        #endregion

        #region Properties

        /// <summary>
        /// Returns the connection string resolved in the constructor. The ad-hoc query methods also
        /// use it as their default target.
        /// </summary>
        public override string ConnectionString
        {
            get { return _connectionString; }
        }

        public string ProviderPath
        {
            get { return _providerPath; }
        }

        /// <summary>
        /// Already carries its trailing underscore when non-empty, so callers can prepend it
        /// straight to a name.
        /// </summary>
        public override string ObjectQualifier
        {
            get { return _objectQualifier; }
        }

        public string DatabaseOwner
        {
            get { return _databaseOwner; }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Produces the same owner + qualifier + name string that the earlier methods build inline.
        /// The order matters: the schema must come first, and the qualifier is part of the object
        /// name.
        /// </summary>
        private string GetFullyQualifiedName(string name)
        {
            return DatabaseOwner + ObjectQualifier + name;
        }

        #endregion

        #region  Public Methods

        /// <summary>
        /// Returns a IDataReader containing module data
        /// </summary>
        /// <param name="moduleId">Unique instance identifier</param>
        public override IDataReader GetForm(int moduleId)
        {
            // SqlHelper looks up the procedure's parameters and assigns the array values in order.
            // The returned reader keeps its connection open until the caller closes it, so every
            // reader-returning method here hands that duty to the caller.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormGet", new object[] {moduleId});
        }

        public override IDataReader ListForm()
        {
            // No values are passed, so the procedure is called with only its own defaults.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormList");
        }

        public override int AddForm(int portalID, int moduleID, string formName, byte emailFromAction, string fromAddress, string emailSendFromControl, string bccAddress, byte emailSendAction, string emailSendTo, string emailSendToControl, bool saveData, byte tableColumns, byte tableRows, string tableClass, byte labelPosition, bool showCcMe, string emailCcMeControl, string connString, string formQuery, bool useCaptcha, string captchaCharacters, bool useExtTable, string ExtIdentityColumn, string extTableConnStr, string extTableName, byte replyToAction, string replyTo, string replyToControl, string formDefinition, int createdByID, bool ExtTableForEachPage)
        {
            // The new row's key comes back as the procedure's single scalar result. Values wrapped
            // in GetNull reach the database as DBNull when they hold DotNetNuke's null marker for
            // their type, while unwrapped ones, such as emailCcMeControl and formDefinition, are
            // sent exactly as given. Adding a parameter means inserting it at the same position
            // here and in the procedure.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormAdd", new object[] { portalID, moduleID, formName, emailFromAction, fromAddress, GetNull(emailSendFromControl), GetNull(bccAddress), emailSendAction, GetNull(emailSendTo), GetNull(emailSendToControl), saveData, tableColumns, tableRows, GetNull(tableClass), labelPosition, showCcMe, emailCcMeControl, GetNull(connString), GetNull(formQuery), GetNull(useCaptcha), GetNull(captchaCharacters), GetNull(useExtTable), GetNull(ExtIdentityColumn), GetNull(extTableConnStr), GetNull(extTableName), GetNull(replyToAction), GetNull(replyTo), GetNull(replyToControl), formDefinition, createdByID, ExtTableForEachPage }));
        }

        public override void UpdateForm(int moduleID, string formName, byte emailFromAction, string fromAddress, string emailSendFromControl, string bccAddress, byte emailSendAction, string emailSendTo, string emailSendToControl, bool saveData, byte tableColumns, byte tableRows, string tableClass, byte labelPosition, bool showCcMe, string emailCcMeControl, string connString, string formQuery, bool useCaptcha, string captchaCharacters, bool useExtTable, string ExtIdentityColumn, string extTableConnStr, string extTableName, byte replyToAction, string replyTo, string replyToControl, string formDefinition, int lastModifiedByID, bool ExtTableForEachPage)
        {
            // Uses the same value order as AddForm, except that portalID is dropped and
            // lastModifiedByID stands where createdByID was. The row is identified by moduleID,
            // not by a form key.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormUpdate", new object[] { moduleID, formName, emailFromAction, fromAddress, GetNull(emailSendFromControl), GetNull(bccAddress), emailSendAction, GetNull(emailSendTo), GetNull(emailSendToControl), saveData, tableColumns, tableRows, GetNull(tableClass), labelPosition, showCcMe, emailCcMeControl, GetNull(connString), GetNull(formQuery), GetNull(useCaptcha), GetNull(captchaCharacters), GetNull(useExtTable), GetNull(ExtIdentityColumn), GetNull(extTableConnStr), GetNull(extTableName), GetNull(replyToAction), GetNull(replyTo), GetNull(replyToControl), formDefinition, lastModifiedByID, ExtTableForEachPage});
        }

        public override void DeleteForm(int formID)
        {
            // Unlike GetForm and UpdateForm, this is keyed by the form's own ID rather than by the
            // module ID.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDelete", new object[] { formID });
        }

        public override void UpdateFormDefinition(int moduleId, string formDefinition, int lastModifiedById)
        {
            // Changes only the stored definition and who last modified it, leaving the other form
            // settings alone.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormUpdateDef", new object[] { moduleId, formDefinition, lastModifiedById});
        }

        public override bool HasUserPosted(int moduleId, int userId)
        {
            bool result = false;

            // Whatever positive number the procedure returns counts as "has posted". If it returns
            // no row, ExecuteScalar yields null, Convert.ToInt32 turns that into 0 and the method
            // returns false.
            if (Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormHasUserPosted", new object[] { moduleId, userId })) > 0)
            {
                result = true;
            }

            return result;
        }

        public override IDataReader GetFormData(int formDataID, int moduleId)
        {
            // Both IDs are sent, so a data row is looked up together with its module ID.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataGet", new object[] { formDataID, moduleId});
        }

        public override IDataReader ListFormData(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize)
        {
            // The two dates go through GetNull, so a date equal to DotNetNuke's null date arrives
            // as DBNull. pageNum and pageSize are passed through unchanged for the procedure to
            // page on.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataList", new object[] { moduleId, GetNull(dtStart), GetNull(dtEnd), pageNum, pageSize});
        }

        public override IDataReader ListFormDataExt(int moduleId, DateTime dtStart, DateTime dtEnd, int pageNum, int pageSize)
        {
            // Takes the same five values in the same order as ListFormData but calls a separate
            // procedure.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataListExt", new object[] { moduleId, GetNull(dtStart), GetNull(dtEnd), pageNum, pageSize});
        }

        public override int AddFormData(int formID, int portalID, int moduleID, string formData, int extTableRowId, int createdByID, SqlTransaction objTransaction = null)
        {
            // Without a transaction, SqlHelper opens and closes its own connection for this single
            // call.
            if (objTransaction == null)
            {
                return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataAdd", new object[] { formID, portalID, moduleID, formData, extTableRowId, createdByID }));
            }
            else
            {
                // Runs on the transaction's connection, so the insert commits or rolls back with
                // whatever else the caller did in that transaction. The caller owns the
                // transaction and must still commit or roll it back.
                return Convert.ToInt32(SqlHelper.ExecuteScalar(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataAdd", new object[] { formID, portalID, moduleID, formData, extTableRowId, createdByID }));
            }

        }

        public override void UpdateFormData(int formDataId, int formID, int portalID, int moduleID, string formData, int extTableRowId, int lastModifiedByID, SqlTransaction objTransaction = null)
        {
            // Same split as AddFormData: its own connection when no transaction is given,
            // otherwise the caller's transaction.
            if (objTransaction == null)
            {
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataUpdate", new object[] { formDataId, formID, portalID, moduleID, formData, extTableRowId, lastModifiedByID });
            }
            else
            {
                SqlHelper.ExecuteNonQuery(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataUpdate", new object[] { formDataId, formID, portalID, moduleID, formData, extTableRowId, lastModifiedByID });
            }
            
        }

        public override void DeleteFormDataRange(int moduleId, DateTime dtStart, DateTime dtEnd, SqlTransaction objTransaction = null)
        {
            if (objTransaction == null)
            {
                // The two dates are sent raw here, unlike in ListFormData, so a DotNetNuke null
                // date reaches the procedure as an actual date value rather than DBNull.
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataDeleteRange", new object[] { moduleId, dtStart, dtEnd });
            }
            else
            {
                SqlHelper.ExecuteNonQuery(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataDeleteRange", new object[] { moduleId, dtStart, dtEnd });
            }
            
        }

        public override IDataReader GetExtIdByDate(int moduleId, DateTime dtStart, DateTime dtEnd)
        {
            // Returns a reader over the procedure's result for one module and a date range; the
            // dates are passed without GetNull.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataExtIdByDate", new object[] { moduleId, dtStart, dtEnd });
        }

        public override void DeleteFormData(int moduleId, int formDataId, SqlTransaction objTransaction = null)
        {
            if (objTransaction == null)
            {
                // The value order is module first, then data row, the reverse of GetFormData's
                // order.
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataDelete", new object[] { moduleId, formDataId});
            }
            else
            {
                SqlHelper.ExecuteNonQuery(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormDataDelete", new object[] { moduleId, formDataId});
            }

        }

        /// <summary>
        /// Runs caller-written SQL with one typed input parameter per mapping and returns its first
        /// scalar as an int. The SQL must refer to each value as "@" followed by the mapping's
        /// FormField. Type handling must stay in step with UpdateExternalTable, which repeats the
        /// same loop.
        /// </summary>
        public override int AddExtTableData(string sql, List<FormMappingInfo> alMappings, string connString, CultureInfo userCulture)
        {

            // Declared outside the loop, so if a mapping's DataType matches no case, its parameter
            // keeps the type chosen for the previous mapping, or BigInt for the first one.
            SqlDbType eSqlDbType = SqlDbType.BigInt;
            // One slot per mapping; an empty list yields no parameters and the SQL runs as
            // written.
            SqlParameter[] aParms = new SqlParameter[alMappings.Count];
            FormMappingInfo mapping = null;

            for (int i = 0; i <= alMappings.Count - 1; i++)
            {
                mapping = alMappings[i];
                aParms[i] = new SqlParameter();

                // Exact, case-sensitive match on lower-case SQL Server type names; "INT" or "Int"
                // would fall through every case.
                switch (mapping.DataType)
                {
                    case "tinyint":
                        eSqlDbType = SqlDbType.TinyInt;
                        // For numeric, date, bit and guid types, empty text leaves Value unset.
                        // The nullable check below is what may turn that into DBNull.
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // The SqlTypes parsers throw on text that is not a valid value for the
                            // type, for example "300" for a tinyint. That stops the method before
                            // any SQL runs.
                            aParms[i].Value = System.Data.SqlTypes.SqlByte.Parse(mapping.Value);
                        }
                        break;
                    case "smallint":
                        eSqlDbType = SqlDbType.SmallInt;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt16.Parse(mapping.Value);
                        }
                        break;
                    case "int":
                        eSqlDbType = SqlDbType.Int;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt32.Parse(mapping.Value);
                        }
                        break;
                    case "bigint":
                        eSqlDbType = SqlDbType.BigInt;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt64.Parse(mapping.Value);
                        }
                        break;
                    case "nchar":
                        eSqlDbType = SqlDbType.NChar;
                        // Character types take the mapping's Length as the parameter size and send
                        // the text unchanged, including an empty string, which differs from a
                        // null.
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "char":
                        eSqlDbType = SqlDbType.Char;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "nvarchar":
                        eSqlDbType = SqlDbType.NVarChar;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "varchar":
                        eSqlDbType = SqlDbType.VarChar;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "ntext":
                        eSqlDbType = SqlDbType.NText;
                        // The large text types set no Size, so the parameter size is left to
                        // ADO.NET.
                        aParms[i].Value = mapping.Value;
                        break;
                    case "text":
                        eSqlDbType = SqlDbType.Text;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "float":
                        eSqlDbType = SqlDbType.Float;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDouble.Parse(mapping.Value);
                        }
                        break;
                    case "real":
                        eSqlDbType = SqlDbType.Real;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlSingle.Parse(mapping.Value);
                        }
                        break;
                    case "money":
                        eSqlDbType = SqlDbType.Money;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlMoney.Parse(mapping.Value);
                        }
                        break;
                    case "smallmoney":
                        eSqlDbType = SqlDbType.SmallMoney;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // smallmoney text is parsed with the SqlMoney parser, and only the
                            // parameter's SqlDbType marks it as smallmoney.
                            aParms[i].Value = System.Data.SqlTypes.SqlMoney.Parse(mapping.Value);
                        }
                        break;
                    case "datetime":
                        eSqlDbType = SqlDbType.DateTime;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // Parsed with the submitting user's culture, so the same text such as
                            // "03/04" reads as day/month or month/day depending on that culture.
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "datetime2":
                        eSqlDbType = SqlDbType.DateTime2;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "smalldatetime":
                        eSqlDbType = SqlDbType.SmallDateTime;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "bit":
                        eSqlDbType = SqlDbType.Bit;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // Only this case produces a SqlBoolean value; any text
                            // SqlBoolean.Parse rejects throws here.
                            aParms[i].Value = System.Data.SqlTypes.SqlBoolean.Parse(mapping.Value);
                        }
                        break;
                    case "uniqueidentifier":
                        eSqlDbType = SqlDbType.UniqueIdentifier;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // Guid text must be in a format SqlGuid.Parse accepts, or it throws.
                            aParms[i].Value = System.Data.SqlTypes.SqlGuid.Parse(mapping.Value);
                        }
                        break;
                    case "decimal":
                        eSqlDbType = SqlDbType.Decimal;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDecimal.Parse(mapping.Value);
                        }
                        break;
                    case "numeric":
                        // numeric is sent as SqlDbType.Decimal, the same as decimal; its precision
                        // and scale come from the mapping below.
                        eSqlDbType = SqlDbType.Decimal;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDecimal.Parse(mapping.Value);
                        }
                        break;
                }

                // Runs after the switch so it overrides whatever the case set. For a nullable
                // mapping, an empty string or an unset numeric becomes DBNull. A non-nullable
                // mapping keeps "" for character types and an unset value for the others.
                if (mapping.Nullable && string.IsNullOrEmpty(mapping.Value))
                {
                    aParms[i].Value = DBNull.Value;
                }

                // The form field name becomes the placeholder name; the mapping's TableField is
                // only attached as the parameter's SourceColumn.
                aParms[i].ParameterName = "@" + mapping.FormField;
                aParms[i].SqlDbType = eSqlDbType;
                aParms[i].Direction = ParameterDirection.Input;
                // Precision and Scale are copied onto every parameter whatever its type, not only
                // onto the decimal ones.
                aParms[i].Precision = mapping.Prec;
                aParms[i].Scale = mapping.Scale;
                aParms[i].IsNullable = mapping.Nullable;
                aParms[i].SourceColumn = mapping.TableField;

            }

            // An empty or null connection string means the external table lives in the site's own
            // database.
            if (string.IsNullOrEmpty(connString))
            {
                connString = ConnectionString;
            }

            // Runs as plain text with the built parameters. If the SQL returns no scalar,
            // Convert.ToInt32(null) gives 0.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connString, CommandType.Text, sql, aParms));

        }

        /// <summary>
        /// Builds its parameters exactly like AddExtTableData, but runs the SQL as a non-query and
        /// returns nothing. Any change to the type mapping must be made in both methods.
        /// </summary>
        public override void UpdateExternalTable(string sql, List<FormMappingInfo> alMappings, string connString, CultureInfo userCulture)
        {

            // Same carry-over rule as in AddExtTableData: an unmatched DataType keeps the type of
            // the previous mapping, or BigInt for the first one.
            SqlDbType eSqlDbType = SqlDbType.BigInt;
            SqlParameter[] aParms = new SqlParameter[alMappings.Count];
            FormMappingInfo mapping = null;

            for (int i = 0; i <= alMappings.Count - 1; i++)
            {
                mapping = alMappings[i];
                aParms[i] = new SqlParameter();

                // The cases and parsing rules match AddExtTableData one for one, including numeric
                // being sent as Decimal.
                switch (mapping.DataType)
                {
                    case "tinyint":
                        eSqlDbType = SqlDbType.TinyInt;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlByte.Parse(mapping.Value);
                        }
                        break;
                    case "smallint":
                        eSqlDbType = SqlDbType.SmallInt;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt16.Parse(mapping.Value);
                        }
                        break;
                    case "int":
                        eSqlDbType = SqlDbType.Int;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt32.Parse(mapping.Value);
                        }
                        break;
                    case "bigint":
                        eSqlDbType = SqlDbType.BigInt;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlInt64.Parse(mapping.Value);
                        }
                        break;
                    case "nchar":
                        eSqlDbType = SqlDbType.NChar;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "char":
                        eSqlDbType = SqlDbType.Char;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "nvarchar":
                        eSqlDbType = SqlDbType.NVarChar;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "varchar":
                        eSqlDbType = SqlDbType.VarChar;
                        aParms[i].Size = mapping.Length;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "ntext":
                        eSqlDbType = SqlDbType.NText;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "text":
                        eSqlDbType = SqlDbType.Text;
                        aParms[i].Value = mapping.Value;
                        break;
                    case "float":
                        eSqlDbType = SqlDbType.Float;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDouble.Parse(mapping.Value);
                        }
                        break;
                    case "real":
                        eSqlDbType = SqlDbType.Real;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlSingle.Parse(mapping.Value);
                        }
                        break;
                    case "money":
                        eSqlDbType = SqlDbType.Money;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlMoney.Parse(mapping.Value);
                        }
                        break;
                    case "smallmoney":
                        eSqlDbType = SqlDbType.SmallMoney;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlMoney.Parse(mapping.Value);
                        }
                        break;
                    case "datetime":
                        eSqlDbType = SqlDbType.DateTime;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            // As in AddExtTableData, date text is read using the user's culture,
                            // not the server's.
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "datetime2":
                        eSqlDbType = SqlDbType.DateTime2;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "smalldatetime":
                        eSqlDbType = SqlDbType.SmallDateTime;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = DateTime.Parse(mapping.Value, userCulture);
                        }
                        break;
                    case "bit":
                        eSqlDbType = SqlDbType.Bit;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlBoolean.Parse(mapping.Value);
                        }
                        break;
                    case "uniqueidentifier":
                        eSqlDbType = SqlDbType.UniqueIdentifier;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlGuid.Parse(mapping.Value);
                        }
                        break;
                    case "decimal":
                        eSqlDbType = SqlDbType.Decimal;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDecimal.Parse(mapping.Value);
                        }
                        break;
                    case "numeric":
                        eSqlDbType = SqlDbType.Decimal;
                        if (!string.IsNullOrEmpty(mapping.Value))
                        {
                            aParms[i].Value = System.Data.SqlTypes.SqlDecimal.Parse(mapping.Value);
                        }
                        break;
                }

                // Overrides what the switch set, so an empty value in a nullable mapping is sent
                // as DBNull.
                if (mapping.Nullable && string.IsNullOrEmpty(mapping.Value))
                {
                    aParms[i].Value = DBNull.Value;
                }

                // The SQL must name each placeholder as "@" followed by the mapping's FormField.
                aParms[i].ParameterName = "@" + mapping.FormField;
                aParms[i].SqlDbType = eSqlDbType;
                aParms[i].Direction = ParameterDirection.Input;
                aParms[i].Precision = mapping.Prec;
                aParms[i].Scale = mapping.Scale;
                aParms[i].IsNullable = mapping.Nullable;
                aParms[i].SourceColumn = mapping.TableField;

            }

            // Falls back to the site's connection when the caller gives no external connection
            // string.
            if (string.IsNullOrEmpty(connString))
            {
                connString = ConnectionString;
            }

            // Runs the statement with the typed parameters; any row count is discarded.
            SqlHelper.ExecuteNonQuery(connString, CommandType.Text, sql, aParms);

        }

        /// <summary>
        /// Runs the given SQL with no parameters, so any key values must already be in the text.
        /// </summary>
        public override void DeleteExternalTable(string sql, string connString)
        {
            // Uses IsNullOrEmpty, so both null and "" mean the site's own database.
            if (string.IsNullOrEmpty(connString))
            {
                connString = ConnectionString;
            }

            SqlHelper.ExecuteNonQuery(connString, CommandType.Text, sql);
        }


        public override IDataReader GetFormDataToCopy(int moduleId, string idCsv)
        {
            // The IDs travel as one comma-separated string parameter; splitting it is left to the
            // procedure.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_GetFormDataToCopy", new object[] { moduleId, idCsv });
        }

        public override int GetFormDataToCopyCount(int moduleId, string idCsv)
        {
            // Takes the same two values as GetFormDataToCopy and returns the procedure's scalar as
            // an int, or 0 when it returns nothing.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_GetFormDataToCopyCount", new object[] { moduleId, idCsv }));
        }

        public override void SetExtTableIdNull(int moduleId)
        {
            // Acts on every row the procedure selects for the module; nothing is returned.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormSetExtTableIdNull", new object[] {moduleId });
        }

        public override void SetPageExtTableIdNull(int formID, int pageNum)
        {
            // Narrower form of SetExtTableIdNull, scoped to one form and one page number.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormSetPageExtTableIdNull", new object[] { formID, pageNum });
        }
        
        public override IDataReader GetFormFileData(int fileDataId)
        {
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataGet", new object[] {fileDataId});
        }

        public override IDataReader ListFormFileData()
        {
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataList");
        }

        public override IDataReader GetFormFileDataByFormData(int formDataID)
        {
            // Returns the file rows the procedure finds for one form data row.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataGetByFormData", new object[] { formDataID });
        }

        public override IDataReader GetFormFileDataByControlId(int formDataId, string controlId)
        {
            // Looks files up by their data row and the ID of the form control that uploaded them.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataGetByControlId", new object[] { formDataId, controlId});
        }

        public override int AddFormFileData(int formDataId, int portalId, int moduleId, string controlId, string contentType, int contentLength, string filePath, string origFileName, string fileName, bool inDB, byte[] fileData, int createdByID, SqlTransaction objTransaction = null)
        {
            if (objTransaction == null)
            {
                // formDataId and fileData go through GetNull, so a null byte array, or an ID equal
                // to DotNetNuke's null integer, is stored as DBNull. The new file row's key is the
                // scalar result.
                return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataAdd", new object[] { GetNull(formDataId), portalId, moduleId, controlId, contentType, contentLength, filePath, origFileName, fileName, inDB, GetNull(fileData), createdByID}));
            }
            else
            {
                // The same insert, enlisted in the caller's transaction so it commits or rolls
                // back together with related form data writes.
                return Convert.ToInt32(SqlHelper.ExecuteScalar(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataAdd", new object[] { GetNull(formDataId), portalId, moduleId, controlId, contentType, contentLength, filePath, origFileName, fileName, inDB, GetNull(fileData), createdByID }));
            }

        }

        public override void UpdateFormFileData(int fileDataId, int formDataId, string contentType, int contentLength, string filePath, string origFileName, string fileName, bool inDB, byte[] fileData, int lastModifiedByID, SqlTransaction objTransaction = null)
        {
            if (objTransaction == null)
            {
                // Uses the same null handling as AddFormFileData for formDataId and fileData; the
                // remaining values are sent as given.
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataUpdate", new object[] { fileDataId, GetNull(formDataId), contentType, contentLength, filePath, origFileName, fileName, inDB, GetNull(fileData), lastModifiedByID });
            }
            else
            {
                SqlHelper.ExecuteNonQuery(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataUpdate", new object[] { fileDataId, GetNull(formDataId), contentType, contentLength, filePath, origFileName, fileName, inDB, GetNull(fileData), lastModifiedByID });
            }
            
        }

        public override void DeleteFormFileData(int fileDataId, SqlTransaction objTransaction = null)
        {
            if (objTransaction == null)
            {
                // Without a transaction, the delete runs and commits on its own.
                SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataDelete", new object[] { fileDataId });
            }
            else
            {
                SqlHelper.ExecuteNonQuery(objTransaction, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFileDataDelete", new object[] { fileDataId });
            }
            
        }

        public override IDataReader GetFilesByModuleID(int moduleId)
        {
            // Returns a reader over the procedure's result for all files of one module.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormGetFilesByModuleId", new object[] { moduleId });
        }

        /// <summary>
        /// Runs an arbitrary query and returns its first result as a DataTable. The connection
        /// string decides whether OLE DB or SqlClient is used.
        /// </summary>
        public override DataTable ExecuteSQL(string connString, string query)
        {
            var result = new DataTable();

            // Only an exact empty string is replaced with the site's connection string; a null is
            // not.
            if (connString == string.Empty)
            {
                connString = ConnectionString;
            }

            // code for OLEDB Data Sources
            if (connString.ToLower().Contains("provider"))
            {
                // Any connection string that contains "provider", in any case, such as one
                // starting "Provider=", is treated as OLE DB. A SQL Server string that happens to
                // contain that word takes this branch too.
                var conn = new System.Data.OleDb.OleDbConnection(connString);
                conn.Open();
                var sqlCommand = new System.Data.OleDb.OleDbCommand(query, conn);
                var sqlAdapter = new System.Data.OleDb.OleDbDataAdapter { SelectCommand = sqlCommand };
                var dataSet = new DataSet();

                try
                {
                    // Fill loads all rows into a table named "AdHocQuery"; the finally block
                    // closes the connection even if the query throws.
                    sqlAdapter.Fill(dataSet, "AdHocQuery");
                }
                finally
                {
                    conn.Close();
                }

                // Only the first result set is returned; a query with several SELECTs loses the
                // rest.
                result = dataSet.Tables[0];
            }
            else
            {
                // code for SQL
                var reader = SqlHelper.ExecuteReader(connString, CommandType.Text, query);
                // A null reader yields an empty table instead of an exception.
                if (reader != null)
                {
                    // DotNetNuke's helper copies the reader's rows into a DataTable, so the caller
                    // receives a table rather than an open reader.
                    result = Globals.ConvertDataReaderToDataTable(reader);
                }
                else
                {
                    result = new DataTable();
                }
            }


            return result;
        }

        public override DataSet ExecuteDataSet(string connString, string query)
        {
            // Same fallback as ExecuteSQL: only "" is replaced; a null string is passed on
            // unchanged.
            if (connString == string.Empty)
            {
                connString = ConnectionString;
            }
            // Unlike ExecuteSQL, this always goes through SqlClient and keeps every result set as
            // a separate table.
            return SqlHelper.ExecuteDataset(connString, CommandType.Text, query);
        }

        public override IDataReader ExecuteDataReader(string connString, string query)
        {
            if (connString == string.Empty)
            {
                connString = ConnectionString;
            }
            // Returns an open reader, so the caller must close it to release the connection.
            return SqlHelper.ExecuteReader(connString, CommandType.Text, query);
        }

        public override IDataReader GetWsFormData(int formDataId, string moduleIds, DateTime dtStart, DateTime dtEnd)
        {
            // moduleIds is passed as a single string and the dates are sent without GetNull.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormGetWsFormData", new object[] { formDataId, moduleIds, dtStart, dtEnd});
        }

        public override IDataReader GetFormMappingByForm(int formID)
        {
            // Returns every mapping for the form, whatever its page.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormMappingGetByForm", new object[] { formID});
        }

        public override IDataReader GetFormMappingByPage(int formID, int pageNum)
        {
            // Page-scoped variant, used when each page maps to its own external table.
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormMappingGetByPage", new object[] { formID, pageNum});
        }

        public override int AddFormMapping(int formID, string formField, string tableField, string dataType, int length, byte prec, byte scale, string nullable, int pageNum)
        {
            // prec, scale and pageNum go through GetNull, so DotNetNuke null markers become
            // DBNull; nullable is sent as the given string, not converted to a bool.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormMappingAdd", new object[] { formID, formField, tableField, dataType, length, GetNull(prec), GetNull(scale), nullable, GetNull(pageNum)}));
        }

        public override void DeleteFormMappings(int formID)
        {
            // Removes a form's mappings across all pages; DeleteFormMappingsByPage removes only
            // one page's mappings.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormMappingsDelete", new object[] { formID });
        }

        public override void DeleteFormMappingsByPage(int formID, int pageNum)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormMappingsDeleteByPage", new object[] { formID, pageNum });
        }

        public override IDataReader GetFormFieldRulesByForm(int formID)
        {
            return SqlHelper.ExecuteReader(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFieldRulesGetByForm", new object[] { formID});
        }

        public override int AddFormFieldRules(int formID, string sourceField, string sourceFieldName, string containsValue, byte fieldType, string formFields)
        {
            // Stores one rule and returns the procedure's scalar as an int; formFields is passed
            // as a single string.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFieldRulesAdd", new object[] { formID, sourceField, sourceFieldName, containsValue, fieldType, formFields}));
        }

        public override void DeleteFormFieldRules(int fieldRuleID)
        {
            // Deletes a single rule by its own ID; DeleteFormFieldRulesByForm deletes every rule
            // of a form.
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFieldRulesDelete", new object[] { fieldRuleID });
        }

        public override void DeleteFormFieldRulesByForm(int formID)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, DatabaseOwner + ObjectQualifier + "PELNEREL_FormFieldRulesDeleteByForm", new object[] { formID });
        }
        public override IDataReader GetFormPage(int formPageID)
        {
            // From here on, names are built with GetFullyQualifiedName, which gives the same
            // string as the inline concatenation above.
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageGet"), new object[] { formPageID });
        }

        public override IDataReader ListFormPages()
        {
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageList"));
        }
        
        public override int AddFormPage(int formID, int pageNum, byte tableColumns, byte tableRows, byte labelPosition, string title, string shortName, string pageData, bool useTitle, string ExtIdentityColumn, string ExtTableConnStr, string ExtTableName, int createdByID, DateTime createdDate, int lastModifiedByID, DateTime lastModifiedDate)
        {
            // No value goes through GetNull here, so the dates and strings supplied by the caller
            // reach the procedure exactly as given, including DotNetNuke null markers.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageAdd"), new object[] { formID, pageNum, tableColumns, tableRows, labelPosition, title, shortName, pageData, useTitle, ExtIdentityColumn, ExtTableConnStr, ExtTableName, createdByID, createdDate, lastModifiedByID, lastModifiedDate }));
        }

        public override void UpdateFormPage(int formPageID, int formID, int pageNum, byte tableColumns, byte tableRows, byte labelPosition, string title, string shortName, string pageData, bool useTitle, string ExtIdentityColumn, string ExtTableConnStr, string ExtTableName, int createdByID, DateTime createdDate, int lastModifiedByID, DateTime lastModifiedDate)
        {
            // Sends every page column, including the created-by values, in the same order as
            // AddFormPage with formPageID first.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageUpdate"), new object[] { formPageID, formID, pageNum, tableColumns, tableRows, labelPosition, title, shortName, pageData, useTitle, ExtIdentityColumn, ExtTableConnStr, ExtTableName, createdByID, createdDate, lastModifiedByID, lastModifiedDate });
        }

        public override void DeleteFormPage(int formPageID)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageDelete"), new object[] { formPageID });
        }

        public override void DeleteFormPageByFormID(int formID)
        {
            // Removes all pages of a form; DeleteFormPageByPageNum removes a single page.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageDeleteByFormID"), new object[] { formID });
        }

        public override IDataReader GetFormPagesByFormID(int formID)
        {
            // Returns a reader over all pages the procedure finds for one form.
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageGetByForm"), new object[] {formID });
        }

        public override void DeleteFormPageByPageNum(int formID, int pageNum)
        {
            // A page is addressed by its form and its page number rather than by its own ID.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_FormPageDeleteByPageNum"), new object[] { formID, pageNum});
        }

        public override IDataReader GetGlobal(int globalID)
        {
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalGet"), new object[] {globalID });
        }

        public override IDataReader GetGlobalByKey(string itemKey)
        {
            // Looks a setting up by its text key instead of its numeric ID.
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalGetByKey"), new object[] { itemKey});
        }

        public override IDataReader ListGlobals()
        {
            return SqlHelper.ExecuteReader(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalList"));
        }

        public override int AddGlobal(string itemKey, string itemValue)
        {
            // Stores a key/value pair and returns the procedure's scalar as the new row's ID, or 0
            // if it returns nothing.
            return Convert.ToInt32(SqlHelper.ExecuteScalar(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalAdd"), new object[] { itemKey, itemValue}));
        }

        public override void UpdateGlobal(int globalID, string itemKey, string itemValue)
        {
            // Both key and value are rewritten, so the row is identified only by globalID.
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalUpdate"), new object[] { globalID, itemKey, itemValue });
        }

        public override void DeleteGlobal(int globalID)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, GetFullyQualifiedName("PELNEREL_GlobalDelete"), new object[] { globalID});
        }

        #endregion

        /// <summary>
        /// Converts a nullable field to its value or DBNull
        /// </summary>
        /// <param name="Field">Field to Convert</param>
        private object GetNull(object Field)
        {
            // Hands the value to DotNetNuke's Null helper with DBNull.Value as the replacement. A
            // null reference, or a value equal to the null marker for its type, comes back as
            // DBNull, and any other value is returned unchanged.
            return DotNetNuke.Common.Utilities.Null.GetNull(Field, DBNull.Value);
        }

    }
}
