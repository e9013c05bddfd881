/*
 * Turns OLE DB schema metadata into column type names for SQL Server, Oracle or other providers.
 * GetSchema opens a connection and returns one OLE DB schema table chosen by schemaIndex. For
 * SqlServer it first points the Provider setting at req.dbSqlProvider. GetColumnInfo reads one row
 * of the Columns schema table and passes its type code, a size string, precision and scale to
 * GetDataType, which picks the type name. MapDataTypeOleDb separately maps .NET type names to
 * OleDbType.
 */
using System;
using System.Data;
using System.Data.OleDb;

namespace gecko.runtime
{
    public class DataLayerSchemaInformation
    {
        /// <summary>
        /// Selects which OleDbSchemaGuid collection GetSchema reads.
        /// </summary>
        public enum schemaIndex { Tables, Columns, Indexes, Procedures, Views };

        public const string schemaColumnNameTableName = "TABLE_NAME";

        # region private Routinen

        /// <summary>
        /// Maps a .NET full type name such as "System.Int32" to an OleDbType. Any name not listed,
        /// for example "System.Boolean", falls back to Variant.
        /// </summary>
        static OleDbType MapDataTypeOleDb(string pDataType)
        {
            OleDbType DataType = OleDbType.Variant;
            switch (pDataType)
            {
                case "System.String":
                    DataType = OleDbType.VarChar;
                    break;
                case "System.Byte[]":
                    DataType = OleDbType.Binary;
                    break;
                case "System.DateTime":
                    DataType = OleDbType.DBDate;
                    break;
                case "System.Decimal":
                    DataType = OleDbType.Decimal;
                    break;
                case "System.Double":
                    DataType = OleDbType.Double;
                    break;
                case "System.Single":
                    DataType = OleDbType.Single;
                    break;
                case "System.Int16":
                    DataType = OleDbType.SmallInt;
                    break;
                case "System.Int32":
                    DataType = OleDbType.Integer;
                    break;
                case "System.Int64":
                    DataType = OleDbType.BigInt;
                    break;
            }
            return DataType;
        }

        /// <summary>
        /// Chooses a type name from the OLE DB type code and the provider. ColumnSize is either the
        /// schema's character length or one of the strings "-1", "-2", "-3" set by GetColumnInfo.
        /// Example: code 130 with size "50" gives "VarChar(50)" for SqlServer, "Long" for Oracle
        /// and "Memo" otherwise.
        /// </summary>
        static string GetDataType(int OLEDataType, string ColumnSize, int NumericPrecision, int NumericScale, DataLayer.ProviderType dbProvider)
        {
            switch (OLEDataType)
            {
                case 2: //adSmallInt
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "SmallInt"; }
                    else
                    { return "Integer"; }
                case 3: //adInteger
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    {
                        // On SqlServer the size string decides: "-1" (COLUMN_FLAGS 122 and no
                        // length) gives "Long", "-2" (flags 90) gives "counter(1,1)", anything
                        // else gives "Int".
                        switch (ColumnSize)
                        {
                            case "-1" :
                                return "Long";
                            case "-2" :
                                return "counter(1,1)";
                            default:
                                return "Int";
                        }
                    }
                    else if (dbProvider == DataLayer.ProviderType.Oracle)
                    { return "Int"; }
                    else
                    { return "Long"; }
                case 4: //adSingle
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "Real"; }
                    else
                    { return "Single"; }
                case 5: //adDouble
                    if (dbProvider == DataLayer.ProviderType.SqlServer || dbProvider == DataLayer.ProviderType.Oracle)
                    { return "Float"; }
                    else
                    { return "Double"; }
                case 6: //adCurrency
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "Money"; }
                    else
                    { return "Currency"; }
                case 7: //adDate
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "DateTime"; }
                    else
                    { return "Date"; }
                case 135: //adDBTimeStamp
                    if (dbProvider == DataLayer.ProviderType.Oracle)
                    { return "Date"; }
                    else
                    { return "DateTime"; }
                case 11: //adBoolean
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "Bit"; }
                    else
                    { return "YesNo"; }
                case 14: //adDecimal
                case 131: //adNumeric 
                    // Provider-independent: precision 18 and scale 2 give "Decimal(18,2)".
                    return "Decimal(" + NumericPrecision + "," + NumericScale + ")";
                case 17: //adUnsignedTinyInt
                    return "Byte";
                case 72: //adGUID
                    return "Memo";
                case 128: //adBinary
                case 205: //adLongVarBinary
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    { return "Image"; }
                    else if (dbProvider == DataLayer.ProviderType.Oracle)
                    { return "Blob"; }
                    else
                    { return "OLEObject"; }
                case 129: //adChar
                    return "Char";
                case 130: //adWChar
                case 201: //adLongVarChar
                    if (dbProvider == DataLayer.ProviderType.SqlServer)
                    {
                        // Sizes "-1" and "0" give an unbounded Text type; any other size becomes
                        // the VarChar length.
                        if (ColumnSize == "-1" || ColumnSize == "0") 
                        { return "Text"; }
                        else 
                        { return "VarChar(" + ColumnSize + ")"; }
                    }
                    else if (dbProvider == DataLayer.ProviderType.Oracle)
                    { return "Long"; }
                    else
                    { return "Memo"; }
                // Codes not listed above: "-1", "0" and "-3" give the provider's unbounded type,
                // and any other size string is placed inside VarChar(...) as it stands.
                default:
                    if (ColumnSize == "-1" || ColumnSize == "0" || ColumnSize == "-3") 
                    {
                        if (dbProvider == DataLayer.ProviderType.SqlServer)
                        { return "VarChar(max)"; }
                        else if (dbProvider == DataLayer.ProviderType.Oracle)
                        { return "Long"; }
                        else
                        { return "Memo"; }
                    }
                    else 
                    { return "VarChar(" + ColumnSize + ")"; }
            }
        }
        # endregion

        public class GetSchemaResult
        {
            public string ErrorMessage { get; set; }
            public DataTable Schema { get; set; }
        }

        /// <summary>
        /// dbSqlProvider is read only when dbProvider is SqlServer, as the provider name to put
        /// into the connection string.
        /// </summary>
        public class GetSchemaRequest
        {
            public string ConnectString { get; set; } 
            public DataLayer.ProviderType dbProvider { get; set; }
            public string dbSqlProvider { get; set; }
        }

        /// <summary>
        /// Returns the schema table for the chosen index, or null with ErrorMessage set when
        /// opening or reading fails. tableName is used only for Columns.
        /// </summary>
        public static GetSchemaResult GetSchema(schemaIndex index, GetSchemaRequest req, string tableName = "")
        {
            GetSchemaResult result = new GetSchemaResult();
            result.ErrorMessage = "";
            result.Schema = null;

            string myConnString = req.ConnectString;
            if (req.dbProvider == DataLayer.ProviderType.SqlServer)
            {
                if (myConnString.ToUpper().Contains("PROVIDER"))
                {
                    // SQLOLEDB.1 is tested before SQLOLEDB so that the suffix is replaced too.
                    // With dbSqlProvider "X", "Provider=SQLOLEDB.1" becomes "Provider=X" instead
                    // of "Provider=X.1". When there is no Provider setting, "Provider=X;" is put
                    // in front.
                    if (myConnString.ToUpper().Contains("SQLOLEDB.1"))
                    { myConnString = myConnString.Replace("SQLOLEDB.1", req.dbSqlProvider); }
                    else if (myConnString.ToUpper().Contains("SQLOLEDB"))
                    { myConnString = myConnString.Replace("SQLOLEDB", req.dbSqlProvider); }
                }
                else               
                { myConnString = "Provider=" + req.dbSqlProvider + ";" + myConnString; }
            }

            try
            {
                using (OleDbConnection conn = new OleDbConnection(myConnString))
                {
                    conn.Open();

                    // Alle Tabellen/Spalten/Indexe/Stored Procs/Views ermitteln
                    if (index == schemaIndex.Tables)
                    {
                        // The restrictions are catalog, schema, table name and table type; "TABLE"
                        // limits the result to tables.
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
                        result.Schema = dataTable;
                    }
                    else if (index == schemaIndex.Columns)
                    {
                        // Restricts the columns to the table named by tableName.
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, tableName, null });
                        result.Schema = dataTable;
                    }
                    else if (index == schemaIndex.Indexes)
                    {
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Indexes, new object[] { null, null, null, null });
                        result.Schema = dataTable;
                    }
                    else if (index == schemaIndex.Procedures)
                    {
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Procedures, new object[] { null, null, null, null });
                        result.Schema = dataTable;
                    }
                    else if (index == schemaIndex.Views)
                    {
                        DataTable dataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Views, new object[] { null, null, null, null });
                        result.Schema = dataTable;
                    }
                }
            }
            catch (Exception exceptionError)
            { result.ErrorMessage = exceptionError.Message.ToString(); }

            return result;
        }

        /// <summary>
        /// Builds the type name for one row of the Columns schema table. A DBNull COLUMN_FLAGS
        /// becomes -1, and a DBNull precision or scale becomes 0. DATA_TYPE is converted without a
        /// null check, so a DBNull there makes Convert.ToInt32 throw. Example: DATA_TYPE 130 with
        /// CHARACTER_MAXIMUM_LENGTH 50 gives "VarChar(50)" on SqlServer.
        /// </summary>
        public static string GetColumnInfo(DataRow schemaRow, DataLayer.ProviderType dbProvider)
        {
            int spaltenAttribute = -1;
            if (schemaRow["COLUMN_FLAGS"] != DBNull.Value)
            { spaltenAttribute = Convert.ToInt32(schemaRow["COLUMN_FLAGS"]); }

            int spaltenTyp = Convert.ToInt32(schemaRow["DATA_TYPE"]);
            string defaultWerte = "-3";
            int precisionWerte = 0;
            int scaleWerte = 0;

            // A real character length always wins; only without one do the flags 122 or 90 choose
            // "-1" or "-2", and everything else falls to "-3".
            if (schemaRow["CHARACTER_MAXIMUM_LENGTH"] != DBNull.Value)
            { defaultWerte = schemaRow["CHARACTER_MAXIMUM_LENGTH"].ToString(); }
            else if (spaltenAttribute == 122)  // IMAGEs
            { defaultWerte = "-1"; }
            else if (spaltenAttribute == 90)  // TEXTs
            { defaultWerte = "-2"; }
            else
            { defaultWerte = "-3"; }

            if (schemaRow["NUMERIC_PRECISION"] != DBNull.Value)
            { precisionWerte = Convert.ToInt32(schemaRow["NUMERIC_PRECISION"]); }

            if (schemaRow["NUMERIC_SCALE"] != DBNull.Value)
            { scaleWerte = Convert.ToInt32(schemaRow["NUMERIC_SCALE"]); }

            string info = GetDataType(spaltenTyp, defaultWerte, precisionWerte, scaleWerte, dbProvider);
            return info;
        }
    }
}
