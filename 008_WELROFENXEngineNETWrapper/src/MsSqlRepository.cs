/*
 * Builds a SQL Server copy of the tables and saved queries described by an MsAccessRepository,
 * then copies the rows across. CreateSqlSchema walks the repository's table dictionary and creates
 * each table with SMO, followed by its primary key and other indexes. It then runs .sql script
 * files found under ApplicationPath and turns each saved query and procedure into a view, stored
 * procedure or user-defined function. ImportInformation afterwards streams every table's rows from
 * an OLE DB connection into the new tables with SqlBulkCopy, so the schema must exist before it
 * runs. ConnectionString, DatabaseName and ApplicationPath are read by these steps and must be set
 * first; each step reports failure as a false result plus an out message, and CheckCancel is
 * polled between tables and objects.
 */
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.OleDb;
using Microsoft.Data.SqlClient;
using System.IO;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// No connection is kept open between calls: each SQL Server method builds a fresh
    /// SqlConnection, wraps it in an SMO ServerConnection and Server, and looks the database up by
    /// DatabaseName, so a changed setting takes effect on the very next call.
    /// </summary>
    public class MsSqlRepository : IMsSqlRepository
    {
        #region Miembros

        /// <summary>
        /// ConnectionString.
        /// </summary>
        private string _connectionString;

        /// <summary>
        /// DatabaseName.
        /// </summary>
        private string _databaseName;

        /// <summary>
        /// ApplicationPath.
        /// </summary>
        private string _applicationPath;

        #endregion

        #region Propiedades

        /// <summary>
        /// ConnectionString.
        /// </summary>
        public string ConnectionString
        {
            // Read by every SQL Server method; when null or empty, TestConnection returns a
            // message and each SMO method returns false with messageError left null, while
            // ImportInformation hands it unchanged to SqlBulkCopy.
            get
            {
                return _connectionString;
            }
            set
            {
                _connectionString = value;
            }
        }

        /// <summary>
        /// DatabaseName.
        /// </summary>
        public string DatabaseName
        {
            // Names the database that each SMO method looks up in the server's Databases
            // collection; ImportInformation does not read it, so the bulk copy writes into
            // whatever database the connection string opens.
            get
            {
                return _databaseName;
            }
            set
            {
                _databaseName = value;
            }
        }

        /// <summary>
        /// ApplicationPath.
        /// </summary>
        public string ApplicationPath
        {
            // Folder holding the four .sql scripts run by CreateScalarFunctions,
            // CreateManagementStoredProcedures, CreateSubQueryViews and
            // UpdateChartsAndExportToExcelInformation; each file name is joined to it with
            // Path.Combine, so a missing folder or file surfaces as that step's exception message.
            get
            {
                return _applicationPath;
            }
            set
            {
                _applicationPath = value;
            }
        }

        #endregion

        #region Eventos

        /// <summary>
        /// CheckCancel.
        /// </summary>
        public event System.EventHandler<CancelEventArgs> CheckCancel;

        #endregion

        #region Metodos

        /// <summary>
        /// OnCheckCancel.
        /// </summary>
        private bool OnCheckCancel()
        {
            // Copying the delegate to a local before the null check means a handler removed on
            // another thread between the check and the call cannot turn the call into a null
            // invocation.
            var checkCancelHandler = CheckCancel;

            if (checkCancelHandler != null)
            {
                var e = new CancelEventArgs();
                // All subscribers receive this same CancelEventArgs in turn, so the value returned
                // is whatever Cancel holds after the last one has run; with no subscribers the run
                // is never cancelled.
                checkCancelHandler(this, e);
                return e.Cancel;
            }

            return false;
        }

        /// <summary>
        /// TestConnection.
        /// </summary>
        public bool TestConnection(out String messageError)
        {
            // Returns true only when Open succeeds; the using block closes the connection straight
            // afterwards, so this checks that the server is reachable and the login works without
            // touching DatabaseName.
            messageError = null;
            var connectionResult = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        connection.Open();
                        connectionResult = true;
                    }
                    catch (Exception exception)
                    {
                        // Any failure from Open is caught and handed back as text rather than
                        // thrown, so callers only need to look at the result and the message.
                        messageError = exception.Message;
                    }
                }
            }
            else
            {
                // Only this method gives a message for an empty connection string; the SMO methods
                // return false with a null message in that case.
                messageError = "Cadena de conexión de MSSQL no está definido.";
            }

            return connectionResult;
        }

        /// <summary>
        /// CreateSqlSchema.
        /// </summary>
        public bool CreateSqlSchema(MsAccessRepository msAccess, out String messageError)
        {
            // Steps run in a fixed order: tables with their indexes, the scalar-function script,
            // the management-procedures script, the saved queries, the procedures, and last the
            // subquery-views script, so objects created later can refer to ones created earlier.
            // The first failing step returns false with its message; a cancel returns false
            // without setting a message of its own.
            messageError = null;

            foreach (string tableName in msAccess.TablesFieldsDictionary.Keys)
            {
                if (this.OnCheckCancel())
                {
                    // Cancellation is checked before each table, so a table already started is
                    // finished, indexes included, before the run stops.
                    return false;
                }

                // A false result stops the run only when it carries a message. CreateTable returns
                // false with a null message when the connection string is empty, so the loop goes
                // on; with an empty ConnectionString every table is passed over this way and the
                // run then stops at CreateScalarFunctions, still with messageError null.
                if (!CreateTable(tableName, msAccess.TablesFieldsDictionary, msAccess.TablesIndexesDictionary, out messageError) && !string.IsNullOrEmpty(messageError))
                {
                    return false;
                }
            }

            // Checked once more after the last table so a cancel requested during it stops the run
            // before any script executes.
            if (this.OnCheckCancel())
            {
                return false;
            }

            // A false here aborts before any view, procedure or function from the repository is
            // created.
            if (!CreateScalarFunctions(out messageError))
            {
                return false;
            }

            if (!CreateManagementStoredProcedures(out messageError))
            {
                return false;
            }

            // Each QueriesList entry becomes either a view or a stored procedure, depending on the
            // type id the repository reports for it.
            foreach (var query in msAccess.QueriesList)
            {
                if (this.OnCheckCancel())
                {
                    return false;
                }

                // A null definition skips this query and the loop continues with the next one.
                var viewFunctionDefinition = msAccess.GetViewFunctionDefinition(query, out messageError);

                if (viewFunctionDefinition != null)
                {
                    // Only the Query type becomes a view under its own name; every other type id
                    // goes through CreateProcedure, which also renames it.
                    if (viewFunctionDefinition.AccessViewTypeId == (Byte)Comercial.Enums.AccessViewType.Query)
                    {
                        if (!CreateView(query, viewFunctionDefinition, out messageError))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        if (!CreateProcedure(query, viewFunctionDefinition, out messageError))
                        {
                            return false;
                        }
                    }
                }
            }

            // Every ProceduresList entry is created as a user-defined function, after all views
            // and stored procedures; a null definition skips the entry as above.
            foreach (var sqlFunction in msAccess.ProceduresList)
            {
                if (this.OnCheckCancel())
                {
                    return false;
                }

                var viewFunctionDefinition = msAccess.GetViewFunctionDefinition(sqlFunction, out messageError);

                if (viewFunctionDefinition != null)
                {
                    if (!CreateFunction(sqlFunction, viewFunctionDefinition, out messageError))
                    {
                        return false;
                    }
                }
            }

            // Runs after every table, function, view and procedure above already exists.
            if (!CreateSubQueryViews(out messageError))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Create table.
        /// </summary>
        private bool CreateTable(String tableName, Dictionary<String, Dictionary<String, Dictionary<String, String>>> accessTablesDictionary, Dictionary<String, List<Entities.TableIndex>> accessTablesIndexesDictionary, out String messageError)
        {
            // Builds the table in memory from the column metadata, creates it in one call, then
            // adds indexes in a separate pass through CreateTableIndexes. Any failure, including
            // one from the index pass, ends in a catch that sets messageError and leaves result
            // false; a table already created by then stays in the database.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        // The using block disposes the wrapped SqlConnection on every exit from
                        // this method, whether SMO succeeded or threw.
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        // The Table object is only a description held in memory until Create is
                        // called below.
                        var table = new Table(database, tableName);

                        var primaryKeyColumnName = new List<String>();
                        var tableInfo = new Dictionary<String, Dictionary<String, String>>();

                        // The caller passes a key taken from this same dictionary, so the lookup
                        // is expected to succeed; if it failed, the method would return false with
                        // messageError still null.
                        if (accessTablesDictionary.TryGetValue(tableName, out tableInfo))
                        {
                            // Each inner dictionary holds one column's schema values as strings
                            // under the keys read below; a missing key or a value Convert cannot
                            // parse throws and is reported by the general catch.
                            foreach (KeyValuePair<String, Dictionary<String, String>> columnInfo in tableInfo)
                            {
                                var columnName = columnInfo.Value["ColumnName"];
                                var columnSize = System.Convert.ToInt32(columnInfo.Value["ColumnSize"]);
                                var dataType = columnInfo.Value["DataType"];
                                var providerType = System.Convert.ToInt32(columnInfo.Value["ProviderType"]);
                                var isPrimaryKey = System.Convert.ToBoolean(columnInfo.Value["IsKey"]);
                                var isAutoIncrement = System.Convert.ToBoolean(columnInfo.Value["IsAutoIncrement"]);
                                var allowDBNull = System.Convert.ToBoolean(columnInfo.Value["AllowDBNull"]);

                                // GetColumnByDataType picks the SQL type and may add a default
                                // constraint; the Nullable and identity settings applied next come
                                // afterwards and override what it set.
                                var column = GetColumnByDataType(table, dataType, columnName, columnSize, isAutoIncrement, allowDBNull);
                                if (isPrimaryKey)
                                {
                                    primaryKeyColumnName.Add(columnName);
                                }
                                column.Nullable = allowDBNull;

                                // Example: an auto-increment column reported with AllowDBNull true
                                // ends up NOT NULL with IDENTITY(1,1), and gets no zero default
                                // because GetColumnByDataType adds that only when isAutoIncrement
                                // is false.
                                if (isAutoIncrement)
                                {
                                    column.Nullable = false;
                                    column.Identity = true;
                                    column.IdentityIncrement = 1;
                                    column.IdentitySeed = 1;
                                }

                                table.Columns.Add(column);
                            }

                            // Columns are added in the dictionary's enumeration order, and the
                            // whole table with its default constraints is created by this single
                            // call.
                            table.Create();

                            var tableIndexes = (List<Entities.TableIndex>)null;

                            // Tables with no entry in the index dictionary are created without any
                            // primary key or index.
                            if (accessTablesIndexesDictionary.TryGetValue(tableName, out tableIndexes))
                            {
                                if (!CreateTableIndexes(tableName, tableIndexes, out messageError))
                                {
                                    // Throwing here sends the index error through the catch below,
                                    // which copies the same text back into messageError for the
                                    // caller.
                                    throw new SqlServerManagementException(messageError);
                                }
                            }

                            result = true;
                        }
                    }
                    catch (SqlServerManagementException ex)
                    {
                        // Both catches build the same text: the exception message, then " - " and
                        // the inner exception's message when there is one.
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Get column by data type.
        /// </summary>
        private Column GetColumnByDataType(Table table, String dataType, String columnName, int columnSize, bool isAutoIncrement, bool allowDBNull)
        {
            // Maps the .NET type name reported for a column to an SMO column type by exact string
            // match. For example System.Int16 becomes int, System.Int32 becomes bigint and
            // System.UInt64 becomes decimal(29,4).
            var column = (Column)null;

            switch (dataType)
            {
                case "System.Boolean":
                    column = new Column(table, columnName, DataType.Bit);
                    // Bit columns get a default of 0 whether or not nulls are allowed; for table
                    // Orders and column Paid the constraint is named
                    // DF_Orders_Paid_FalseByDefault.
                    var celForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_FalseByDefault", table.Name, columnName));
                    celForDataTable.Text = "0";
                    break;

                case "System.Byte":
                    column = new Column(table, columnName, DataType.TinyInt);

                    // The zero default is added only for nullable, non-identity columns, so NOT
                    // NULL columns get no default and inserts must supply a value; the numeric
                    // cases below follow the same rule.
                    if (allowDBNull && !isAutoIncrement)
                    {
                        column.Nullable = allowDBNull;
                        var byteColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_ZeroByDefault", table.Name, columnName));
                        byteColumnForDataTable.Text = "0";
                    }
                    break;

                case "System.Int16":
                case "System.SByte":
                    column = new Column(table, columnName, DataType.Int);

                    if (allowDBNull && !isAutoIncrement)
                    {
                        column.Nullable = allowDBNull;
                        var sByteColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_ZeroByDefault", table.Name, columnName));
                        sByteColumnForDataTable.Text = "0";
                    }
                    break;

                case "System.Int32":
                case "System.UInt16":
                case "System.Int64":
                case "System.UInt32":
                    column = new Column(table, columnName, DataType.BigInt);

                    if (allowDBNull && !isAutoIncrement)
                    {
                        column.Nullable = allowDBNull;
                        var bigIntColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_ZeroByDefault", table.Name, columnName));
                        bigIntColumnForDataTable.Text = "0";
                    }
                    break;

                case "System.Decimal":
                case "System.UInt64":
                    // decimal(29,4) keeps 25 digits before the point and 4 after it.
                    column = new Column(table, columnName, DataType.Decimal(29, 4));

                    if (allowDBNull && !isAutoIncrement)
                    {
                        column.Nullable = allowDBNull;
                        var decimalColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_ZeroByDefault", table.Name, columnName));
                        decimalColumnForDataTable.Text = "0";
                    }
                    break;

                case "System.Single":
                case "System.Double":
                    column = new Column(table, columnName, DataType.Float);

                    if (allowDBNull && !isAutoIncrement)
                    {
                        column.Nullable = allowDBNull;
                        var floatColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_ZeroByDefault", table.Name, columnName));
                        floatColumnForDataTable.Text = "0";
                    }
                    break;

                case "System.Char":
                    // A single character becomes nchar(1) with no default.
                    column = new Column(table, columnName, DataType.NChar(1));
                    break;

                case "System.String":
                case "System.Char[]":
                    // These two sizes map to nvarchar(max); any other size becomes nvarchar of
                    // exactly that length, so 255 gives nvarchar(255).
                    if (columnSize == 536870910 || columnSize == 1073741823)
                    {
                        column = new Column(table, columnName, DataType.NVarCharMax);
                    }
                    else
                    {
                        column = new Column(table, columnName, DataType.NVarChar(columnSize));
                    }
                    break;

                case "System.DateTime":
                    // datetime2(0) keeps whole seconds. Only a nullable column named exactly
                    // CreatedOn, compared case-sensitively, gets the GETDATE() default, named
                    // DF_<table>_CreatedOn_TodayByDefault.
                    column = new Column(table, columnName, DataType.DateTime2(0));

                    if (column.Name.Equals("CreatedOn") && allowDBNull)
                    {
                        column.Nullable = allowDBNull;
                        var dateTime2ColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_TodayByDefault", table.Name, columnName));
                        dateTime2ColumnForDataTable.Text = "GETDATE()";
                    }
                    break;

                case "System.DateTimeOffset":
                    // Same CreatedOn rule as the datetime case, with datetimeoffset(0).
                    column = new Column(table, columnName, DataType.DateTimeOffset(0));

                    if (column.Name.Equals("CreatedOn") && allowDBNull)
                    {
                        column.Nullable = allowDBNull;
                        var dateTimeOffsetColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_TodayByDefault", table.Name, columnName));
                        dateTimeOffsetColumnForDataTable.Text = "GETDATE()";
                    }
                    break;

                case "System.TimeSpan":
                    column = new Column(table, columnName, DataType.Time(0));

                    if (column.Name.Equals("CreatedOn") && allowDBNull)
                    {
                        column.Nullable = allowDBNull;
                        var timeColumnForDataTable = column.AddDefaultConstraint(String.Format("DF_{0}_{1}_TodayByDefault", table.Name, columnName));
                        timeColumnForDataTable.Text = "GETDATE()";
                    }
                    break;

                case "System.Data.Linq.Binary":
                case "System.Runtime.Serialization.ISerializable":
                case "System.Byte[]":
                    // These types all become varbinary(max) whatever columnSize says.
                    column = new Column(table, columnName, DataType.VarBinaryMax);
                    break;

                case "System.Guid":
                    column = new Column(table, columnName, DataType.UniqueIdentifier);
                    break;

                case "System.Object":
                    // DataType.Variant creates a sql_variant column.
                    column = new Column(table, columnName, DataType.Variant);
                    break;
            }

            // Null when dataType matched no case; CreateTable's general catch then reports the
            // exception raised when it uses the column.
            return column;
        }

        /// <summary>
        /// Create View.
        /// </summary>
        private bool CreateView(string viewName, Entities.ViewFunctionDefinition viewFunctionDefinition, out String messageError)
        {
            // Creates one view under the query's own name from the definition text supplied by
            // MsAccessRepository; TextMode true makes SMO build the definition from TextHeader and
            // TextBody as given.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];

                        var view = new View(database, viewName)
                        {
                            TextHeader = viewFunctionDefinition.TextHeader,
                            TextBody = viewFunctionDefinition.TextBody,
                            TextMode = true
                        };

                        view.Create();
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        // Unlike the other methods, this catch also appends the inner exception's
                        // own inner message, giving up to three parts: outer - inner - innermost.
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);

                            if (ex.InnerException.InnerException != null)
                            {
                                messageError += String.Format(" - {0}", ex.InnerException.InnerException.Message);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Create Procedure.
        /// </summary>
        private bool CreateProcedure(string procedureName, Entities.ViewFunctionDefinition viewFunctionDefinition, out String messageError)
        {
            // Used for every saved query whose type id is not Query; the definition text is passed
            // to SMO as given, with TextMode set as in CreateView.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        // A name starting with vw has every occurrence of vw replaced by
                        // usp_britevex_comercial_, so vwSales becomes
                        // usp_britevex_comercial_Sales; any other name gets that prefix added, so
                        // Totals becomes usp_britevex_comercial_Totals.
                        procedureName = procedureName.StartsWith("vw") ? procedureName.Replace("vw", "usp_britevex_comercial_") : String.Format("{0}{1}", "usp_britevex_comercial_", procedureName);

                        var storedProcedure = new StoredProcedure(database, procedureName)
                        {
                            TextHeader = viewFunctionDefinition.TextHeader,
                            TextBody = viewFunctionDefinition.TextBody,
                            TextMode = true
                        };

                        storedProcedure.Create();
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// CreateScalarFunctions.
        /// </summary>
        private bool CreateScalarFunctions(out String messageError)
        {
            // Runs the whole of Comercial Scalar Functions.sql from ApplicationPath against the
            // target database in one ExecuteNonQuery call; a missing file or any failing statement
            // returns false with the exception message.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var scalarFunctionsFile = new FileInfo(Path.Combine(_applicationPath, "Comercial Scalar Functions.sql"));
                        // OpenText reads the file as UTF-8 text and ReadToEnd loads all of it into
                        // a single string.
                        var scalarFunctionsCommands = scalarFunctionsFile.OpenText().ReadToEnd();
                        database.ExecuteNonQuery(scalarFunctionsCommands);
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Create Management Stored Procedures.
        /// </summary>
        private bool CreateManagementStoredProcedures(out String messageError)
        {
            // Same pattern as CreateScalarFunctions with Comercial Management Tools.sql;
            // CreateSqlSchema runs it after the scalar functions and before any view or procedure.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var managementProceduresFile = new FileInfo(Path.Combine(_applicationPath, "Comercial Management Tools.sql"));
                        var managementProceduresCommands = managementProceduresFile.OpenText().ReadToEnd();
                        database.ExecuteNonQuery(managementProceduresCommands);
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Create SubQuery Views.
        /// </summary>
        public bool CreateSubQueryViews(out String messageError)
        {
            // Runs Comercial Views with Subqueries.sql in the same way; CreateSqlSchema calls it
            // as its final step, and being public it can also be called on its own.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var subQueryFile = new FileInfo(Path.Combine(_applicationPath, "Comercial Views with Subqueries.sql"));
                        var subQueryCommands = subQueryFile.OpenText().ReadToEnd();
                        database.ExecuteNonQuery(subQueryCommands);
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Create Function.
        /// </summary>
        public bool CreateFunction(string functionName, Entities.ViewFunctionDefinition viewFunctionDefinition, out String messageError)
        {
            // Creates the function under the name as given, without the rename CreateProcedure
            // applies; TextMode is not set here, unlike CreateView and CreateProcedure.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];

                        var userDefinedFunction = new UserDefinedFunction(database, functionName)
                        {
                            TextHeader = viewFunctionDefinition.TextHeader,
                            TextBody = viewFunctionDefinition.TextBody
                        };

                        userDefinedFunction.Create();
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Import info.
        /// </summary>
        public bool ImportInformation(MsAccessRepository msAccess, out string messageError)
        {
            // Copies rows table by table, all through one OLE DB connection, while each table gets
            // its own SqlBulkCopy built from ConnectionString. The first exception stops the
            // import and returns false with the table name in front of the message; rows already
            // written stay in SQL Server.
            messageError = null;

            using (OleDbConnection msAccessConnection = new OleDbConnection(msAccess.ConnectionString))
            {
                // Holds the table being copied so each catch can name it; it is still empty if
                // opening the connection fails, giving a message such as " - " followed by the
                // error.
                var currentTable = String.Empty;

                try
                {
                    // Opened once here and shared by every command below; the using block closes
                    // it when the loop ends or an exception is caught.
                    msAccessConnection.Open();

                    foreach (var tableName in msAccess.TablesFieldsDictionary.Keys)
                    {
                        currentTable = tableName;

                        // Checked before each table, so a cancel returns false with messageError
                        // null and leaves earlier tables fully copied.
                        if (this.OnCheckCancel())
                        {
                            return false;
                        }

                        // Brackets the name and doubles any closing bracket inside it, so
                        // Order]Items becomes [Order]]Items]; a null name becomes []. The same
                        // quoted text is used for the SELECT and for the destination table.
                        var quotedTableName = "[" + (tableName ?? String.Empty).Replace("]", "]]") + "]";

                        using (OleDbCommand oleDbCommand = new OleDbCommand("SELECT * FROM " + quotedTableName, msAccessConnection))
                        {
                            using (OleDbDataReader oleDbDataReader = oleDbCommand.ExecuteReader())
                            {
                                // KeepIdentity writes the source values into identity columns
                                // instead of letting SQL Server number them, so keys match the
                                // source rows. No column mappings are set, so columns are matched
                                // by position and the reader's column order must match the table
                                // CreateTable built.
                                using (var sqlBulkCopy = new SqlBulkCopy(_connectionString, SqlBulkCopyOptions.KeepIdentity))
                                {
                                    // A timeout of 0 means no time limit, and rows go to the
                                    // server in batches of 1000.
                                    sqlBulkCopy.BulkCopyTimeout = 0;
                                    sqlBulkCopy.DestinationTableName = quotedTableName;
                                    sqlBulkCopy.BatchSize = 1000;
                                    // WriteToServer reads the reader to its end; the bulk copy,
                                    // reader and command are disposed before the next table
                                    // starts.
                                    sqlBulkCopy.WriteToServer(oleDbDataReader);
                                }
                            }
                        }
                    }
                }
                catch (OleDbException oleDbExcepton)
                {
                    // Every catch formats the message as the table name, then the exception
                    // message, then the inner message when there is one.
                    messageError = String.Format("{0} - {1}", currentTable, oleDbExcepton.Message);

                    if (oleDbExcepton.InnerException != null)
                    {
                        messageError += String.Format(" - {0}", oleDbExcepton.InnerException.Message);
                    }

                    return false;
                }
                catch (SqlException sqlExcepton)
                {
                    // OleDbException comes from reading the source and SqlException from the SQL
                    // Server side; anything else falls to the last catch.
                    messageError = String.Format("{0} - {1}", currentTable, sqlExcepton.Message);

                    if (sqlExcepton.InnerException != null)
                    {
                        messageError += String.Format(" - {0}", sqlExcepton.InnerException.Message);
                    }

                    return false;
                }
                catch (Exception excepton)
                {
                    messageError = String.Format("{0} - {1}", currentTable, excepton.Message);

                    if (excepton.InnerException != null)
                    {
                        messageError += String.Format(" - {0}", excepton.InnerException.Message);
                    }

                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Create Chart & Export to Excel Updates.
        /// </summary>
        public bool UpdateChartsAndExportToExcelInformation(out String messageError)
        {
            // Runs Comercial Charts & Export To Excel Updates.sql the same way as the other script
            // steps; nothing in this class calls it, so the caller decides when it runs relative
            // to CreateSqlSchema and ImportInformation.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var chartsUpdatesFile = new FileInfo(Path.Combine(_applicationPath, "Comercial Charts & Export To Excel Updates.sql"));
                        var chartsUpdatesCommands = chartsUpdatesFile.OpenText().ReadToEnd();
                        database.ExecuteNonQuery(chartsUpdatesCommands);
                        result = true;
                    }
                    catch (SqlServerManagementException ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        messageError = ex.Message;

                        if (ex.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", ex.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// CreateTableIndexes.
        /// </summary>
        public bool CreateTableIndexes(string tableName, List<Entities.TableIndex> tableIndexes, out String messageError)
        {
            // Sorts the index rows into one primary key and a set of named indexes, creating the
            // primary key first and the others after it. Example: rows (PrimaryKey, Id, primary),
            // (IX_Code, Code), (IX_Code, Region) give a primary key on Id and one index IX_Code on
            // Code then Region.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var updatedTable = database.Tables[tableName];
                        var primaryKeyColumnNames = new List<String>();
                        var nonClusteredIndexColumnNames = new List<String>();
                        var nonClusteredTableIndexes = new Dictionary<String, List<Entities.TableIndex>>();
                        var primaryKeyName = (String)null;

                        foreach (var tableIndex in tableIndexes)
                        {
                            // Only the first primary-key row's index name is used, and a column
                            // listed twice is added once, so key columns keep the order of their
                            // first appearance.
                            if (tableIndex.IsPrimaryKey)
                            {
                                if (String.IsNullOrEmpty(primaryKeyName))
                                {
                                    primaryKeyName = tableIndex.IndexName;
                                }

                                if (!primaryKeyColumnNames.Contains(tableIndex.ColumnName))
                                {
                                    primaryKeyColumnNames.Add(tableIndex.ColumnName);
                                }
                            }
                            else
                            {
                                // Rows sharing an IndexName are grouped in arrival order, and that
                                // order becomes the column order of the index.
                                var nonClusteredIndex = (List<Entities.TableIndex>)null;

                                if (!nonClusteredTableIndexes.ContainsKey(tableIndex.IndexName))
                                {
                                    nonClusteredIndex = new List<Entities.TableIndex>();
                                    nonClusteredIndex.Add(tableIndex);
                                    nonClusteredTableIndexes.Add(tableIndex.IndexName, nonClusteredIndex);
                                }
                                else
                                {
                                    if (nonClusteredTableIndexes.TryGetValue(tableIndex.IndexName, out nonClusteredIndex))
                                    {
                                        nonClusteredIndex.Add(tableIndex);
                                        nonClusteredTableIndexes[tableIndex.IndexName] = nonClusteredIndex;
                                    }
                                }
                            }
                        }

                        if (!String.IsNullOrEmpty(primaryKeyName))
                        {
                            // If either index step fails, result stays false and messageError
                            // keeps that step's message.
                            if (!CreateTablePrimaryKeyIndex(tableName, primaryKeyName, primaryKeyColumnNames, out messageError))
                            {
                                return false;
                            }
                        }

                        // The other indexes are created even when there is no primary key; an
                        // empty dictionary still counts as success.
                        if (CreateTableNonClusteredIndexes(tableName, nonClusteredTableIndexes, out messageError))
                        {
                            result = true;
                        }
                    }
                    catch (SqlServerManagementException exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                    catch (Exception exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// CreateTablePrimaryKeyIndex.
        /// </summary>
        private bool CreateTablePrimaryKeyIndex(string tableName, string primaryKeyName, List<String> primaryKeyColumnName, out String messageError)
        {
            // Each nullable key column is first altered to NOT NULL, with one ALTER per column,
            // because SQL Server requires primary key columns to be non-nullable; only then is the
            // key created.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var updatedTable = database.Tables[tableName];

                        foreach (var columnName in primaryKeyColumnName)
                        {
                            var column = updatedTable.Columns[columnName];

                            if (column.Nullable)
                            {
                                column.Nullable = false;
                                column.Alter();
                            }
                        }

                        // Named PK_<table>_<indexName>_Index, so table Customers with key
                        // PrimaryKey gives PK_Customers_PrimaryKey_Index; columns follow the list
                        // order.
                        var primaryKeyIndex = new Index(updatedTable, String.Format("PK_{0}_{1}_Index", tableName, primaryKeyName));

                        foreach (var columnName in primaryKeyColumnName)
                        {
                            var indexedColumn = new IndexedColumn(primaryKeyIndex, columnName);
                            primaryKeyIndex.IndexedColumns.Add(indexedColumn);
                        }

                        // DriPrimaryKey makes SMO create a PRIMARY KEY constraint rather than a
                        // plain index.
                        primaryKeyIndex.IndexKeyType = IndexKeyType.DriPrimaryKey;
                        primaryKeyIndex.Create();
                        result = true;
                    }
                    catch (SqlServerManagementException exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                    catch (Exception exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// CreateTableNonClusteredIndexes.
        /// </summary>
        private bool CreateTableNonClusteredIndexes(string tableName, Dictionary<String, List<Entities.TableIndex>> nonClusteredTableIndexes, out String messageError)
        {
            // Each group becomes one index named <table>_<IndexName>_Index, so table Orders with
            // IX_Code gives Orders_IX_Code_Index. Creation stops at the first failure, and indexes
            // created before it remain.
            messageError = null;
            var result = false;

            if (!string.IsNullOrEmpty(_connectionString))
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    try
                    {
                        var serverConnection = new ServerConnection(connection);
                        var server = new Server(serverConnection);
                        var database = server.Databases[_databaseName];
                        var updatedTable = database.Tables[tableName];

                        foreach (var tableIndexName in nonClusteredTableIndexes.Keys)
                        {
                            var tableIndex = (List<Entities.TableIndex>)null;

                            if (nonClusteredTableIndexes.TryGetValue(tableIndexName, out tableIndex))
                            {
                                var clusteredIndex = new Index(updatedTable, String.Format("{0}_{1}_Index", tableName, tableIndex[0].IndexName));

                                foreach (var tableIndexColumn in tableIndex)
                                {
                                    var indexedColumn = new IndexedColumn(clusteredIndex, tableIndexColumn.ColumnName);
                                    clusteredIndex.IndexedColumns.Add(indexedColumn);
                                }

                                // A unique group becomes a UNIQUE constraint through DriUniqueKey,
                                // otherwise None gives an ordinary index; uniqueness and
                                // clustering both come from the group's first row only, so a group
                                // can produce a clustered index.
                                clusteredIndex.IndexKeyType = tableIndex[0].IsUnique ? IndexKeyType.DriUniqueKey : IndexKeyType.None;
                                clusteredIndex.IsClustered = tableIndex[0].IsClustered;
                                clusteredIndex.IsUnique = tableIndex[0].IsUnique;
                                clusteredIndex.Create();
                            }
                        }

                        // Success is reported only after every group has been created.
                        result = true;
                    }
                    catch (SqlServerManagementException exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                    catch (Exception exception)
                    {
                        messageError = exception.Message;

                        if (exception.InnerException != null)
                        {
                            messageError += String.Format(" - {0}", exception.InnerException.Message);
                        }
                    }
                }
            }

            return result;
        }

        #endregion
    }
}
