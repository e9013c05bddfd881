/*
 * Schema changes, SQL text building and row reads and writes are gathered here behind one static
 * class that sends each request to DataLayerSqlClient, DataLayerOleDb or DataLayerXml according to
 * a ProviderType, and ProviderType.None is resolved from the connect string in several entry
 * points. Schema helpers probe with small SELECTs and change columns with ALTER TABLE, and
 * resizing or retyping a column goes through a TempFeld column in a fixed chain of add, copy,
 * drop, add and copy back. Row methods turn name and value arrays into DataColumn objects whose
 * DefaultValue carries the value, tidy string values, and hand them to the provider class.
 * Failures come back as message strings or result objects rather than exceptions, and the read
 * paths also append them to an XML log through WriteErrorLog.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Xml;

namespace gecko.runtime
{
    /// <summary>
    /// Enum values are case-insensitive in connectString values, e.g. OLEDB or oledb
    /// </summary>
    public class DataLayer
    {
        #region Enums
        /// <summary>
        /// Chooses the comparison that CreateOperator writes: GLEICH gives "=", UNGLEICH gives
        /// "&lt;&gt;", LIKE gives " LIKE ", and IN gives a list of numbered placeholders.
        /// </summary>
        public enum CreateOperatorRequest
        {
            GLEICH,
            UNGLEICH,
            LIKE,
            IN
        };
        /// <summary>
        /// Chooses whether CreateOperator starts its fragment with " WHERE " or " AND ", so that
        /// conditions can be chained after the first one.
        /// </summary>
        public enum CreateWhereClauseRequest
        {
            Where,
            And,
        };
        /// <summary>
        /// Neutral column types that MapDataType turns into the type text of each provider, and
        /// that DbFieldAdd and the column conversion methods take as their target type.
        /// </summary>
        public enum FieldType
        {
            Text,
            Int16,
            Int32,
            Int64,
            Single,
            Double,
            /// <summary>
            /// Long text: MapDataType turns it into Memo for OleDB, Long for Oracle and
            /// VarChar(max) for the SQL Server branch.
            /// </summary>
            Memo1,
            BLOB,
            Date
        }
        /// <summary>
        /// Selects the branch taken in every dispatching method; provider values with no branch of
        /// their own mostly end in the "Provider nicht implementiert." message.
        /// </summary>
        public enum ProviderType
        {
            /// <summary>
            /// Means "not yet known": GetParameterPlaceholder, CheckConnectString, GetData, AddRow,
            /// UpdateRow and DeleteRow replace it with GetProviderType(connectString) before they
            /// branch.
            /// </summary>
            None,
            OleDB,
            SqlServer,
            Oracle,
            /// <summary>
            /// Chosen when a connect string ends in ".xml"; only GetData and GetDataRow read such a
            /// source, and the schema methods answer with a message, or with true in the existence
            /// checks.
            /// </summary>
            XmlFile,
        }
        /// <summary>
        /// SQL Server client driver names; ProviderToList offers them as choices and DbFieldSize
        /// passes SQLOLEDB to the schema request.
        /// </summary>
        public enum SqlProvider
        {
            SQLOLEDB,
            SQLNCLI,
            SQLNCLI10,
            SQLNCLI11,
        }
        #endregion
        /// <summary>
        /// Holds a column name, its value as text and a numeric flag; GetKeyColumns and
        /// CollectKeyColumns turn these into DataColumn objects through CreateDataColumn.
        /// </summary>
        public class GetDataColumnResult //DataColumn
        {
            public string feldName { get; set; }
            public string feldWert { get; set; }
            /// <summary>
            /// Makes CreateDataColumn type the column as Int32 instead of String.
            /// </summary>
            public bool IsNumeric { get; set; }
        }
        /// <summary>
        /// Table and error text from a provider query; callers in this class take an empty
        /// ErrorMessage to mean success and still check Table for null.
        /// </summary>
        public class GetDataResult
        {
            public DataTable Table { get; set; }
            public string ErrorMessage { get; set; }
        }

        /// <summary>
        /// Outcome of a write; InitOperationResult fills it with zero and empty strings, so callers
        /// can read ErrorMessage.Length without a null check.
        /// </summary>
        public class DbOperationResult
        {
            public int RecordsAffected { get; set; }
            public string MessageOK { get; set; }
            public string ErrorMessage { get; set; }
        }
        /// <summary>
        /// prüft den Providertype des übergebenen ConnectString:
        /// null -> SQL
        /// ".xml" am Ende -> XmlFile
        /// </summary>
        /// <param name="connectString"></param>
        /// <returns></returns>
        public static ProviderType GetProviderType(string connectString)
        {
            // A null connect string falls back to SQL Server before any string call is made on it.
            if (connectString == null)
            {
                return ProviderType.SqlServer;
            }
            //Xml
            if (connectString.ToLower().EndsWith(".xml"))
            {
                return ProviderType.XmlFile;
            }
            
            // Finds the first "PROVIDER" anywhere in the string, case-insensitive, and reads up to
            // the next semicolon.
            var p1 = connectString.IndexOf("PROVIDER", StringComparison.OrdinalIgnoreCase);
            if (p1 != -1)
            {
                var p2 = connectString.IndexOf(";", p1);
                if (p2 == -1)
                {
                    // With no semicolon after the key, the provider value runs to the end of the
                    // string.
                    p2 = connectString.Length;
                }
                if (p2 > p1)
                {
                    // The slice keeps the key itself, e.g. "Provider=OraOLEDB.Oracle;Data
                    // Source=x" yields "Provider=OraOLEDB.Oracle", which contains ORAOLEDB and so
                    // gives Oracle.
                    var providerValue = connectString.Substring(p1, p2 - p1);
                    if (providerValue.ToUpper().Contains("MSDAORA") || providerValue.ToUpper().Contains("ORAOLEDB"))
                    {
                        return ProviderType.Oracle;
                    }
                    if (providerValue.ToUpper().Contains("MICROSOFT.JET.OLEDB"))
                    {
                        return ProviderType.OleDB;
                    }
                }
            }
            // Any other provider value, the SQL Server drivers included, and a string without a
            // PROVIDER key all end here as SqlServer.
            return ProviderType.SqlServer;
        }
        /// <summary>
        /// Builds six pairs of a key and German display text for a provider choice; the first four
        /// keys are SqlProvider names and the last two are ProviderType names, so a consumer has to
        /// tell them apart by value.
        /// </summary>
        public static List<KeyValuePair<string, string>> ProviderToList()
        {
            var l = new List<KeyValuePair<string, string>>();
            l.Add(new KeyValuePair<string, string>(SqlProvider.SQLOLEDB.ToString(), "Microsoft SQL Server"));
            l.Add(new KeyValuePair<string, string>(SqlProvider.SQLNCLI.ToString(), "SQL Server Native Client"));
            l.Add(new KeyValuePair<string, string>(SqlProvider.SQLNCLI10.ToString(), "SQL Server Native Client 10.0"));
            l.Add(new KeyValuePair<string, string>(SqlProvider.SQLNCLI11.ToString(), "SQL Server Native Client 11.0"));
            l.Add(new KeyValuePair<string, string>(ProviderType.OleDB.ToString(), "Microsoft Access Datenbank"));
            l.Add(new KeyValuePair<string, string>(ProviderType.Oracle.ToString(), "Oracle Datenbank"));
            return l;
        }

        /// <summary>
        /// Returns the trimmed value that follows a key up to the next semicolon, or an empty
        /// string when the text is empty or the key is not found; the key match is case-insensitive
        /// and takes the first occurrence.
        /// </summary>
        private static string QueryTag(string valueToSearchIn, string valueToSearchFor)
        {
            var retValue = string.Empty;
            if (valueToSearchIn.Length != 0)
            {
                var pos1 = valueToSearchIn.IndexOf(valueToSearchFor, StringComparison.OrdinalIgnoreCase);
                if (pos1 != -1)
                {
                    // pos2 skips the key plus one character, which is assumed to be the "=" that
                    // follows the key directly.
                    var pos2 = valueToSearchFor.Length + 1;
                    var pos3 = valueToSearchIn.IndexOf(";", pos1 + pos2); // ; wird vom Parser wie eine Kommentarzeile behandelt!
                    if (pos3 == -1)
                    {
                        retValue = valueToSearchIn.Substring(pos1, valueToSearchIn.Length - pos1);
                    }
                    else
                    {
                        retValue = valueToSearchIn.Substring(pos1, pos3 - pos1);
                    }
                    // Example: "Data Source=srv;Initial Catalog=db" with key "Data Source" gives
                    // pos1 0, pos2 12 and pos3 15; the slice "Data Source=srv" minus its first 12
                    // characters is "srv".
                    retValue = retValue.Substring(pos2, retValue.Length - pos2).Trim();
                }
            }
            return retValue;
        }

        /// <summary>
        /// ermittelt ein Datum für die lokale Gebietssschema im Format dd.MM.yyyy (ohne Uhrzeit)
        /// </summary>
        /// <returns></returns>
        internal static string GetCurrentDate()
        {
            // "dd.MM.yyyy" with literal dots, so day 5 of month 3 begins "05.03." whatever the
            // current culture.
            return DateTime.Today.ToString("dd.MM.yyyy");
        }
        /// <summary>
        /// ermittelt den "datasource"-Wert eines ConnectString
        /// </summary>
        /// <param name="connectString"></param>
        /// <returns></returns>
        public static string GetDataSource(string connectString)
        {
            // Empty string when the connect string has no "Data Source" key; a null connect string
            // is not handled by QueryTag.
            var retValue = QueryTag(connectString, "Data Source");
            return retValue;
        }
        /// <summary>
        /// ermittelt den "Initial Catalog"-Wert eines ConnectString
        /// </summary>
        /// <param name="connectString"></param>
        /// <returns></returns>
        public static string GetInitialCatalog(string connectString)
        {
            var retValue = QueryTag(connectString, "Initial Catalog");
            return retValue;
        }
        /// <summary>
        /// ermittelt den Platzhalter für einen SqlStatement-Platzhalter
        /// </summary>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static string GetParameterPlaceholder(string connectString, ProviderType dbProvider)
        {
            // "?" is the positional marker used for OleDB and any provider not named below,
            // XmlFile included; SQL Server gets "@" and Oracle ":", which callers prefix to a
            // parameter name.
            var retValue = "?";
            if(dbProvider==ProviderType.None)
            {
                dbProvider = GetProviderType(connectString);
            }
            if(dbProvider==ProviderType.SqlServer)
            {
                retValue = "@";
            }
            else if(dbProvider==ProviderType.Oracle)
            {
                retValue = ":";
            }
            return retValue;
        }
        /// <summary>
        /// Ermittlung des Datentyps je nach Syntax der jeweiligen Treibertyps
        /// </summary>
        /// <param name="dbProvider"></param>
        /// <param name="feldTYP"></param>
        /// <param name="size"></param>
        /// <returns></returns>
        public static string MapDataType(ProviderType dbProvider, FieldType feldTYP, int size = 1)
        {
            // Returns the type text with a leading space so it can be appended directly after a
            // column name; size is only used for Text. The final branch covers every provider
            // other than OleDB and Oracle, so None and XmlFile get SQL Server types, and the
            // result stays empty only for a FieldType value outside the listed ones.
            var returnValue = "";

            if (dbProvider == ProviderType.OleDB)
            {
                if (feldTYP == FieldType.Text)
                {
                    // Example: Text with size 50 gives " Text(50)" here and " VarChar(50)" in the
                    // Oracle and SQL Server branches.
                    returnValue = " Text(" + size.ToString() + ")";
                }
                else if (feldTYP == FieldType.Int16)
                {
                    returnValue = " Short";
                }
                else if (feldTYP == FieldType.Int32)
                {
                    returnValue = " Integer";
                }
                else if (feldTYP == FieldType.Int64)
                {
                    returnValue = " Long Integer";
                }
                else if (feldTYP == FieldType.Single)
                {
                    returnValue = " Single";
                }
                else if (feldTYP == FieldType.Double)
                {
                    returnValue = " Double";
                }
                else if (feldTYP == FieldType.Memo1)
                {
                    returnValue = " Memo";
                }
                else if (feldTYP == FieldType.BLOB)
                {
                    returnValue = " Image"; // sollte immer "Image" sein (nicht belegt in Access 2007)
                }
                else if (feldTYP == FieldType.Date)
                {
                    returnValue = " Date";
                }
            }
            else if (dbProvider == ProviderType.Oracle)
            {
                if (feldTYP == FieldType.Text)
                {
                    returnValue = " VarChar(" + size.ToString() + ")";
                }
                else if (feldTYP == FieldType.Int16)
                {
                    returnValue = " Number(5)";
                }
                else if (feldTYP == FieldType.Int32)
                {
                    returnValue = " Number(10)";
                }
                else if (feldTYP == FieldType.Int64)
                {
                    returnValue = " Number(18)";
                }
                else if (feldTYP == FieldType.Single)
                {
                    returnValue = " Float(23)"; //größte Zahl für Float(23) = 99999992000000000000.00
                }
                else if (feldTYP == FieldType.Double)
                {
                    returnValue = " Float(49)"; //größte Zahl für Float(49) = 9999999999999999695093126169148856913737706886144.00
                }
                else if (feldTYP == FieldType.Memo1)
                {
                    returnValue = " Long";
                }
                else if (feldTYP == FieldType.BLOB)
                {
                    returnValue = " BLOB"; //Varchar or Blob
                }
                else if (feldTYP == FieldType.Date)
                {
                    returnValue = " Date"; // "Date" ist der speziellere Typ (weitere Möglichkeiten u.U. "TimeStamp" / "DateTime!")
                }
            }
            else
            {
                //sql server default
                if (feldTYP == FieldType.Text)
                {
                    returnValue = " VarChar(" + size.ToString() + ")";
                }
                else if (feldTYP == FieldType.Int16)
                {
                    returnValue = " SmallInt";
                }
                else if (feldTYP == FieldType.Int32)
                {
                    returnValue = " Int";
                }
                else if (feldTYP == FieldType.Int64)
                {
                    returnValue = " BigInt";
                }
                else if (feldTYP == FieldType.Single)
                {
                    returnValue = " Real";
                }
                else if (feldTYP == FieldType.Double)
                {
                    returnValue = " Float";
                }
                else if (feldTYP == FieldType.Memo1)
                {
                    returnValue = " VarChar(max)";
                }
                else if (feldTYP == FieldType.BLOB)
                {
                    returnValue = " varbinary(max)"; //auch durch das Ändern des Datentpyps in SQL Server zu varbinary(max) (4.3.3)
                }
                else if (feldTYP == FieldType.Date)
                {
                    returnValue = " DateTime";
                }
            }

            return returnValue;
        }

        /// <summary>
        /// prüft ob ColumnName als Blob-Feld definiert is
        /// </summary>
        /// <param name="columnName"></param>
        /// <returns></returns>
        public static bool IsBlobField(string tableName, string columnName)
        {
            var isBlob = false;
            // The table name matters only for this case and is compared case-sensitively; the
            // column name is compared upper-cased.
            if(tableName =="MyInternCode" && columnName.ToUpper()=="INFO")isBlob = true;
            // These names count as blob columns in every table; any other name leaves the flag as
            // set above.
            switch (columnName.ToUpper())
            {
                case "CONTENT":
                    isBlob = true;
                    break;
                case "BILD_CONTENT":
                    isBlob = true;
                    break;
                case "DOC_CONTENT":
                    isBlob = true;
                    break;
                case "BB_CONTENT":
                    isBlob = true;
                    break;
                case "PR_CONTENT":
                    isBlob = true;
                    break;
            }
            return isBlob;
        }

        #region Field
        /// <summary>
        /// prüft ob ein Feld existiert
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="columName"></param>
        /// <returns></returns>
        public static bool DbFieldExists(string strTableName, string columName, string connectString, ProviderType dbProvider)
        {
            // Xml sources always report the field as present without any query.
            if (dbProvider == ProviderType.XmlFile)
            {
                return true;
            }
            bool fieldExists = false;
            var tableName = DataLayer.StripTableName(strTableName);
            string strCom;
            if (dbProvider == ProviderType.Oracle)
            {
                // The probe fetches at most one row; existence is inferred from whether the query
                // runs, not from the rows it returns.
                strCom = "SELECT " + columName + " FROM " + tableName;
                strCom += " WHERE ROWNUM <= 1";
            }
            else
            {
                //sql-server-syntax
                strCom = "SELECT TOP 1 [" + columName + "] FROM " + tableName;
            }
            // Only OleDB uses DataLayerOleDb; every other provider, Oracle included, goes to
            // DataLayerSqlClient.
            GetDataResult result = dbProvider == ProviderType.OleDB
                ? DataLayerOleDb.GetData(strCom, null, connectString, "", null)
                : DataLayerSqlClient.GetData(strCom, null, connectString);
            // An error such as an unknown column name makes this false, while a query that runs
            // and returns a table counts as an existing field even when the table has no rows.
            if (result.ErrorMessage.Length == 0 && result.Table != null)
            {
                fieldExists = true;
            }
            return fieldExists;
        }

        /// <summary>
        /// gibt Size des Feldes zurück
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="forColumnName"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static int DbFieldSize(string tableName, string forColumnName, string connectString, ProviderType dbProvider)
        {
            // Reads column metadata through DataLayerSchemaInformation and returns the size of the
            // first column whose name matches case-insensitively; 0 means no match, a schema error
            // or a non-integer size entry.
            var fieldSize = 0;
            // The SQL provider name passed to the schema request is fixed to SQLOLEDB whatever the
            // connect string holds.
            var sqlProvider = SqlProvider.SQLOLEDB.ToString();
            DataLayerSchemaInformation.GetSchemaRequest r = new DataLayerSchemaInformation.GetSchemaRequest();
            r.ConnectString = connectString;
            r.dbProvider = dbProvider;
            r.dbSqlProvider = sqlProvider;
            var schemaResult = DataLayerSchemaInformation.GetSchema(DataLayerSchemaInformation.schemaIndex.Columns, r, tableName);
            if (schemaResult.ErrorMessage.Length == 0 && schemaResult.Schema != null)
            {
                foreach (DataRow row in schemaResult.Schema.Rows)
                {
                    // Position 3 of each schema row is compared with the wanted column name.
                    var columnName = row[3].ToString();
                    if (columnName.ToUpper() == forColumnName.ToUpper())
                    {
                        // Position 13 of the same row is read as the size.
                        var s = row.ItemArray[13].ToString();
                        // A non-integer entry at that position, e.g. an empty one, ends the search
                        // and keeps the size at 0.
                        if (Validation.IsGanzzahl(s) == false)
                        {
                            break;
                        }
                        fieldSize = Validation.ToInteger(s);
                        break;
                    }
                }
            }
            return fieldSize;
        }

        /// <summary>
        /// prüft ob ein Spaltenfeld ein image-Feld (Mit speziellem Blob-Typ als "varchar(max)" wird nicht nachgebessert)
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnName"></param>
        /// <returns></returns>
        private static bool DbFieldTypeIsImage(string tableName, string columnName, string connectString, ProviderType dbProvider)
        {
            // Asks the SQL Server catalog for the type name of one column of a user table (type
            // 'U'), joined only on the type id held in systemTypeIDImage; any other column type
            // yields no row and so an empty string.
            var systemTypeIDImage = 34;
            var getColumnType = "SELECT t.name DATA_TYPE";
            getColumnType+=" FROM (sys.objects o";
            getColumnType+= " INNER JOIN sys.columns c ON c.object_id = o.object_id AND o.type = 'U')";          
            getColumnType += " INNER JOIN sys.types t ON c.system_type_id = t.system_type_id AND t.system_type_id="+systemTypeIDImage;
            // Apostrophes are doubled so that names containing them still form a valid string
            // literal.
            getColumnType += " WHERE o.name='" + tableName.Replace("'", "''") + "'";
            getColumnType += " AND c.name='" + columnName.Replace("'", "''") + "'";
            var getResult = DataLayer.GetSingleStringValue(getColumnType, null, connectString, dbProvider);
            // The string comparison is case-insensitive through ToLower; an empty or failed result
            // gives false.
            if (getResult.ToLower() == "image")
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// prüft ob eine Spalte numerisch ist (Geometrische Typen werden nicht erkannt!)
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnName"></param>
        /// <returns></returns>
        public static bool DbFieldTypeIsZahl(string tableName, string columnName, string connectString, ProviderType dbProvider)
        {
            // Same catalog query as DbFieldTypeIsImage, but the type id must be one of the four in
            // systemTypeZahl; the returned type name itself is not checked.
            var systemTypeZahl = "(52,56,59,62)";
            var getColumnType = "SELECT t.name DATA_TYPE";
            getColumnType+=" FROM (sys.objects o";
            getColumnType+= " INNER JOIN sys.columns c ON c.object_id = o.object_id AND o.type = 'U')";          
            getColumnType += " INNER JOIN sys.types t ON c.system_type_id = t.system_type_id AND t.system_type_id IN "+ systemTypeZahl;
            getColumnType += " WHERE o.name='" + tableName.Replace("'", "''") + "'";
            getColumnType += " AND c.name='" + columnName.Replace("'", "''") + "'";
            var getResult = DataLayer.GetSingleStringValue(getColumnType, null, connectString, dbProvider);
            // No matching row gives an empty string and thus false; any returned type name means
            // numeric.
            if (getResult.Length == 0 || getResult == "0")
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// fügt eine Spalte mit dem Typ colType ein der Größe size
        ///    bei SqlCe nur für varchar einsetzbar (doppelte Size wird bei nvarchar ermittelt)
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldName"></param>
        /// <param name="colType"></param>
        /// <param name="size"></param>
        public static string DbFieldAdd(string strTableName,
                                             string strFeldName,
                                             FieldType colType,
                                             int size, string connectString, ProviderType dbProvider)
        {
            // Adds the column only when DbFieldExists says it is missing; an existing column of
            // any type is left as it is and an empty string is returned, so callers cannot tell
            // "added" from "already there".
            if (dbProvider == ProviderType.XmlFile)
            {
                return "Methode wird für XML Tabellen nicht unterstützt.";
            }
            var tableName = DataLayer.StripTableName(strTableName);
            // The schema prefix is already gone from tableName, and DbFieldExists strips it again
            // without change.
            var fieldExists = DbFieldExists(tableName, strFeldName, connectString, dbProvider);
            if (fieldExists == false)
            {
                string sqlCommand;
                var dataType = MapDataType(dbProvider, colType, size);
                if (dataType.Length == 0)
                {
                    return "Column Type konnte nicht ermittelt werden.";
                }
                // Guards the concatenation below in case a type text comes back without its
                // leading space.
                if (dataType.StartsWith(" ") == false)
                {
                    dataType = " " + dataType;
                }
                sqlCommand = "ALTER TABLE " + tableName;
                // Example: SQL Server, Text, size 50 gives "ALTER TABLE Kunden ADD Name
                // VarChar(50)"; the column name is written without brackets.
                sqlCommand += " ADD " + strFeldName + dataType;

                var result = ExecuteSqlCommand(sqlCommand, connectString, dbProvider);
                if (result.ErrorMessage.Length != 0)
                {
                    return result.ErrorMessage;
                }
            }
            return string.Empty;
        }
        /// <summary>
        /// löscht Spalte von Tabelle
        /// bei SqlCe nur für varchar einsetzbar (doppelte Size wird bei nvarchar ermittelt)
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldName"></param>
        public static string DbFieldDelete(string strTableName, string strFeldName, string connectString, ProviderType dbProvider)
        {
            // Drops the column only when DbFieldExists finds it; a missing column returns an empty
            // string, which the TempFeld chains rely on when they clear a leftover TempFeld.
            if (dbProvider == ProviderType.XmlFile)
            {
                return "Methode wird für XML Tabellen nicht unterstützt.";
            }
            var tableName = DataLayer.StripTableName(strTableName);
            var fieldExists = DbFieldExists(tableName, strFeldName, connectString, dbProvider);
            // For Xml sources this point is never reached, since they return the message above.
            if (fieldExists)
            {
                string sqlCommand;
                if (dbProvider == ProviderType.Oracle)
                {
                    //ALTER TABLE table_name DROP COLUMN column_name
                    sqlCommand = "ALTER TABLE " + tableName + " DROP COLUMN " + strFeldName;
                }
                else
                {
                    // The brackets let names with spaces or reserved words work in SQL Server
                    // syntax; the Oracle branch writes the name plainly.
                    sqlCommand = "ALTER TABLE " + tableName + " DROP COLUMN [" + strFeldName + "]";
                }

                var result = ExecuteSqlCommand(sqlCommand, connectString, dbProvider);
                if (result.ErrorMessage.Length != 0)
                {
                    return result.ErrorMessage;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// benennt ein Feld um ($$$ nur bei SQL Server implementiert!)
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldNameAlt"></param>
        /// <param name="strFeldNameNeu"></param>
        public static string DbFieldRename(string strTableName,
                                                string strFeldNameAlt,
                                                string strFeldNameNeu, string connectString, ProviderType dbProvider)
        {
            // Only SQL Server renames; every other provider gets the not-supported message and
            // nothing is executed.
            if (dbProvider == ProviderType.SqlServer)
            {
                var tableName = DataLayer.StripTableName(strTableName);
                //executes a store procedure (sp_rename)
                string strCom;
                // Example: table "T", old "A", new "B" gives "EXEC sp_rename 'T.A', 'B',
                // 'COLUMN'"; the method returns the error text, which is empty on success.
                strCom = "EXEC sp_rename '" +
                                 tableName.Replace("'", "''") + "." + strFeldNameAlt.Replace("'", "''") + "', '" +
                                 strFeldNameNeu.Replace("'", "''") + "', 'COLUMN'";

                var result = ExecuteSqlCommand(strCom, connectString, dbProvider);
                return result.ErrorMessage;
            }
            else
            {
                return "Diese Methode wird nicht unterstützt.";
            }
        }


        /// <summary>
        /// Möglichkeiten:
        ///  1. Hinzufügen eines neuen Feldes TempFeld mit der gewünschten Größe
        ///  2. Umkopieren aller Werte auf TempFeld
        ///  3. Löschen des alten Textfeldes
        ///  4. Hinzufügen des Textfeldes mit gewünschter Größe
        ///  5. Zurückkopieren der Werte
        ///  6. Löschen des Tempfeldes
        /// 
        /// bisher getestet für SQL SERVER
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldName"></param>
        /// <param name="newSize"></param>
        public static string DbTextFieldResize(string strTableName, string strFeldName, int newSize,
            string connectString, ProviderType dbProvider, bool checkSize = false)
        {
            // Rebuilds a text column with newSize through TempFeld in a fixed order: drop leftover
            // TempFeld, add TempFeld, copy, drop the original, re-add it, copy back, drop
            // TempFeld. An error stops the chain at that step and is returned; if it stops after
            // the original was dropped, the values remain only in TempFeld until step 0 of a later
            // run drops it.
            if (connectString.Length == 0)
            {
                return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
            }

            if (dbProvider == ProviderType.XmlFile)
            {
                return "Methode wird für XML Tabellen nicht unterstützt.";
            }

            var tableName = DataLayer.StripTableName(strTableName);
            int iFieldSize;

            // With checkSize the rebuild is skipped when DbFieldSize already reports newSize, e.g.
            // 100 and 100; a size of 0 from a failed lookup never equals a positive newSize, so
            // the rebuild then runs.
            if (checkSize)
            {
                //pre check
                iFieldSize = DbFieldSize(strTableName, strFeldName, connectString, dbProvider);
                if (iFieldSize == newSize)
                {
                    return "";
                }
            }
 
            //0. Löschen des Teil-Feldes (laut Startbedingung nicht benötigt)
            string strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);
            // Step 0 removes a TempFeld left over from an earlier run, so the add in step 1
            // creates a fresh column of the wanted size rather than being skipped by DbFieldAdd's
            // existence check.
            if (strError.Length != 0)
            {
                return strError;
            }

            //1. Erstellen des Teil-Feldes
            strError = DbFieldAdd(tableName, "TempFeld", FieldType.Text, newSize, connectString, dbProvider);
            if (strError.Length != 0)
            {
                return strError;
            }

            //2. Umkopieren auf Teil-Feld
            var strCom = "UPDATE " + tableName;
            // The copy converts implicitly in the database; values longer than newSize end up in
            // the narrower column or make the UPDATE fail, depending on the database.
            strCom += " SET TempFeld=" + strFeldName;

            var result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //3. Löschen des Feldes mit unzureichender Size
            strError = DbFieldDelete(tableName, strFeldName, connectString, dbProvider);
            // From here on the original values exist only in TempFeld.
            if (strError.Length != 0)
            {
                return strError;
            }

            //4. Hinzufügen des Feldes mit größerer Size
            strError = DbFieldAdd(tableName, strFeldName, FieldType.Text, newSize, connectString, dbProvider);
            // The column comes back as plain Text of newSize, whatever its type was before.
            if (strError.Length != 0)
            {
                return strError;
            }

            //5. Rückkopieren der Werte von Teil-Feld
            strCom = "UPDATE " + tableName;
            strCom += " SET " + strFeldName + "=TempFeld";

            // The UPDATE has no WHERE clause, so every row gets its value back.
            result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //6. Löschen des Teil-Feldes
            strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);

            //Abschlussmeldung an den Benutzer übergeben:
            return string.Empty;
        }
        /// <summary>
        /// fix für "Ausgabe als numerisches Feld"
        /// Möglichkeiten:
        ///  1. Hinzufügen eines neuen Feldes TempFeld mit der gewünschten Größe
        ///  2. Umkopieren aller Werte auf TempFeld
        ///  3. Löschen des alten Textfeldes
        ///  4. Hinzufügen des Textfeldes mit gewünschter Größe
        ///  5. Zurückkopieren der Werte
        ///  6. Löschen des Tempfeldes
        /// 
        /// bisher getestet für SQL SERVER
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldName"></param>
        public static string DbTextFieldToMemo1(string strTableName, string strFeldName,
            string connectString, ProviderType dbProvider)
        {
            // The checks repeat those in DbTextFieldTo, which does the work with Memo1; newSize
            // keeps its default there, but non-Text targets are added with size 0, so it plays no
            // part.
            if (connectString.Length == 0)
            {
                return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
            }

            if (dbProvider == ProviderType.XmlFile)
            {
                return "Methode wird für XML Tabellen nicht unterstützt.";
            }
            // An empty string means the column now has the Memo1 type of the provider.
            var r = DataLayer.DbTextFieldTo(strTableName, strFeldName, FieldType.Memo1, connectString, dbProvider);
            return r;
        }
        /// <summary>
        /// entsprechende Felder in Zahl oder Text wandeln
        /// ACHTUNG: bei Size-Erhöhuung wird nur eine SQL-Warnung beim Hinzufügen gesendet:
        ///      [SQL Server]Beim CONVERT wurde ein abschneidendes Ergebnis in Zeile 0 festgestellt. Wert: asdf
        ///      
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="strFeldName"></param>
        /// <param name="ft"></param>
        /// <param name="newSize"></param>
        public static string DbTextFieldTo(string strTableName, string strFeldName, FieldType ft,
            string connectString, ProviderType dbProvider, short newSize = 255)
        {
            // Rebuilds a column as Text of newSize or as one of the numeric or Memo1 types, using
            // the same TempFeld chain as DbTextFieldResize; the conversion of each value is left
            // to the database during the two UPDATE copies.
            if (connectString.Length == 0)
            {
                return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
            }

            if (dbProvider == ProviderType.XmlFile)
            {
                return "Methode wird für XML Tabellen nicht unterstützt.";
            }

            // Date and BLOB are refused before any change is made; Memo1 is let through.
            if (ft == FieldType.Date || ft == FieldType.BLOB)
            {
                return "Es werden nur die Spaltenwerte 'Text' und Zahlen (Double, Single, Long, Integer) unterstützt.";
            }
            
            var tableName = DataLayer.StripTableName(strTableName);
            
            //0. Löschen des Teil-Feldes (laut Startbedingung nicht benötigt)
            string strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);
            if (strError.Length != 0)
            {
                return strError;
            }

            //1. Erstellen des Teil-Feldes (varchar mit newSize)
            if (ft == FieldType.Text)
            {
                // Only Text needs a size; the default is 255.
                strError = DbFieldAdd(tableName, "TempFeld", FieldType.Text, newSize, connectString, dbProvider);
            }
            else
            {
                // Size 0 is harmless here because MapDataType uses the size only for Text.
                strError = DbFieldAdd(tableName, "TempFeld", ft, 0, connectString, dbProvider);
            }
            if (strError.Length != 0)
            {
                return strError;
            }

            //2. Umkopieren auf Teil-Feld
            var strCom = "UPDATE " + tableName;
            strCom += " SET TempFeld=" + strFeldName;

            // A value the database cannot convert to the new type makes this UPDATE fail, and the
            // method returns before the original column is dropped.
            var result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //3. Löschen des Feldes (darum muss auf numerisch oder raus formatiert werden)
            strError = DbFieldDelete(tableName, strFeldName, connectString, dbProvider);
            // Dropping the original is what frees its name for the re-add in step 4.
            if (strError.Length != 0)
            {
                return strError;
            }

            //4. Hinzufügen des Feldes
            if (ft == FieldType.Text)
            {
                // Same size as TempFeld, so the copy back in step 5 cannot truncate further.
                strError = DbFieldAdd(tableName, strFeldName, FieldType.Text, newSize, connectString, dbProvider);
            }
            else
            {
                strError = DbFieldAdd(tableName, strFeldName, ft, 0, connectString, dbProvider);
            }
            if (strError.Length != 0)
            {
                return strError;
            }

            //5. Rückkopieren der Werte von Teil-Feld
            strCom = "UPDATE " + tableName;
            strCom += " SET " + strFeldName + "=TempFeld";

            // A failure here leaves the table without the original values in their column, with
            // them still held in TempFeld.
            result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //6. Löschen des Teil-Feldes
            strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);

            //Abschlussmeldung an den Benutzer übergeben:
            return string.Empty;
        }
        /// <summary>
        /// Blob binary-Objekt isImage=true in image umwandeln
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnName"></param>
        public static string DbTextFieldImageToBinary1(string tableName, string columnName,
                string connectString, ProviderType dbProvider)
        {
            // Converts a SQL Server image column to varbinary(max) in place with ALTER COLUMN,
            // without a TempFeld copy.
            if (connectString.Length == 0)
            {
                return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
            }
            if (dbProvider != ProviderType.SqlServer)
            {
                return "Methode wird nur für SQL SERVER unterstützt.";
            }

            // A column that is not of image type, or cannot be found, is left alone and reported
            // as success with an empty string.
            if (DbFieldTypeIsImage(tableName, columnName, connectString, dbProvider)==false)
            {
                return "";
            }
            // tableName and columnName go into the statement as given, without StripTableName or
            // brackets.
            var alterCom = "ALTER Table " + tableName + " ALTER COLUMN " + columnName + " varbinary(max)";
            var r = ExecuteSqlCommand(alterCom, connectString, dbProvider);
            return r.ErrorMessage;
        }


        /// <summary>
        /// In Tabelle <b>strTableName</b> das Feld <b>strFeldName</b> von char in givenType ändern
        /// <b>ft</b> muss aus Zahlentypen gewählt werden
        /// Wenn Werte nicht in givenType konvertieren können, dann wird die Konvertierung abgebrochen (falscher Datentyp(z.B. Text), GANZZAHLFEHLER)
        /// Ausnahme: Minuszeichen (("-","--","---")), die in NULL umgewandelt werden.
        /// SPEZIALFALL Access Decimals:
        /// 1) var d = 1.215;//----> d = 1,215, in Access:	1,2149999999999999354893917802162468433380126953125
        /// </summary>
        public static string DbTextFieldCharToNumber(string strTableName, string strFeldName, FieldType ft,
            string connectString, ProviderType dbProvider)
        {
            // Turns a text column into a numeric one on SQL Server only, mapping the dash values
            // "-", "--" and "---" to NULL and letting the database convert everything else; a
            // value it cannot convert makes the copy fail and ends the method before the original
            // column is dropped.
            if (connectString.Length == 0)
            {
                return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
            }
            if (dbProvider != ProviderType.SqlServer)
            {
                return "Methode wird nur für SQL SERVER unterstützt.";
            }
            // A column that already has one of the numeric type ids returns an empty string with
            // no change.
            if (DbFieldTypeIsZahl(strTableName, strFeldName, connectString, dbProvider))
            {
                return "";
            }
            // Of the FieldType values only Int16, Int32, Int64, Single and Double pass this check.
            if (ft == FieldType.Date || ft == FieldType.BLOB || ft == FieldType.Memo1 || ft == FieldType.Text)
            {
                return "Es werden nur die Spaltenwerte für Zahlen (Double, Single, Long, Integer) unterstützt.";
            }

            var tableName = DataLayer.StripTableName(strTableName);
            
            //0. Löschen des Teil-Feldes (laut Startbedingung nicht benötigt)
            string strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);
            if (strError.Length != 0)
            {
                return strError;
            }

            //1. Erstellen des Teil-Feldes
            strError = DbFieldAdd(tableName, "TempFeld", ft, 0, connectString, dbProvider);
            if (strError.Length != 0)
            {
                return strError;
            }

            //2. Umkopieren auf Teil-Feld: Minuszeichen ("-","--","---") in NULL umwandeln
            var strCom = "UPDATE " + tableName;
            // Sets TempFeld to NULL in the rows whose source holds one of the dash values, before
            // any converting copy runs.
            strCom += " SET TempFeld=NULL";
            strCom += " WHERE " + strFeldName + " IN ('-','--','---')";
            var result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }
            //3. dann Umkopieren auf Teil-Feld
            strCom = "UPDATE " + tableName;
            // Copies every other non-NULL value, e.g. '12' becomes 12, while 'abc' makes the whole
            // UPDATE fail and the error is returned.
            strCom += " SET TempFeld=" + strFeldName;
            strCom += " WHERE " + strFeldName + " IS NOT NULL";
            strCom += " AND " + strFeldName + " NOT IN ('-','--','---')";
            // Leaving the dash values out here keeps them away from the numeric conversion, which
            // they would not pass.
            result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //4. Löschen des Feldes (darum muss auf numerisch oder raus formatiert werden)
            strError = DbFieldDelete(tableName, strFeldName, connectString, dbProvider);
            if (strError.Length != 0)
            {
                return strError;
            }

            //5. Hinzufügen des Feldes
            strError = DbFieldAdd(tableName, strFeldName, ft, 0, connectString, dbProvider);
            // The re-added column has the target numeric type, so the copy back from TempFeld
            // needs no further conversion.
            if (strError.Length != 0)
            {
                return strError;
            }

            //6. Rückkopieren der Werte von Teil-Feld
            strCom = "UPDATE " + tableName;
            strCom += " SET " + strFeldName + "=TempFeld";

            // Copies all rows back, the NULLs from the dash values included.
            result = ExecuteSqlCommand(strCom, connectString, dbProvider);
            if (result.ErrorMessage.Length != 0)
            {
                return result.ErrorMessage;
            }

            //7. Löschen des Teil-Feldes
            strError = DbFieldDelete(tableName, "TempFeld", connectString, dbProvider);

            //Abschlussmeldung an den Benutzer übergeben:
            return string.Empty;
        }
        #endregion

        #region Column
        /// <summary>
        /// erstellt ein neues DataColum für die Where-Bedingung (SQL- oder Geometrie-Request)
        /// </summary>
        /// <param name="columName"></param>
        /// <param name="value"></param>
        /// <param name="isNumericValue"></param>
        /// <returns></returns>
        public static GetDataColumnResult GetDataColumn(string columName, string value, bool isNumericValue = false)
        {
            // Only collects the arguments; the conversion into a DataColumn happens later in
            // CreateDataColumn.
            var retValue = new GetDataColumnResult();
            retValue.feldName = columName;
            retValue.feldWert = value;
            retValue.IsNumeric = isNumericValue;
            return retValue;
        }
        /// <summary>
        /// erstellt ein neues DataColum für die Where-Bedingung (SQL- oder Geometrie-Request)
        /// </summary>
        /// <param name="columName"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static GetDataColumnResult GetDataColumn(string columName, long value)
        {
            // The number is stored as text with IsNumeric set, so CreateDataColumn later gives it
            // the Int32 column type.
            var retValue = new GetDataColumnResult();
            retValue.feldName = columName;
            retValue.feldWert = value.ToString();
            retValue.IsNumeric = true;
            return retValue;
        }
        /// <summary>
        /// wandelt ArrayList (aus SavedXmlCache-Instanzen) in einen DataColumn-Array
        /// </summary>
        /// <param name="ar"></param>
        /// <returns></returns>
        public static DataColumn[] GetKeyColumns(ArrayList ar)
        {
            // Returns null for a null or empty list, not an empty array, so callers must check for
            // null.
            if (ar != null && ar.Count > 0)
            {
                var dc = new DataColumn[ar.Count];
                for (var i = 0; i < ar.Count; i++)
                {
                    // Every entry must be a GetDataColumnResult; any other object makes the cast
                    // throw InvalidCastException.
                    var k = (GetDataColumnResult)ar[i];
                    var finalColumnName = k.feldName;
                    var finalColumnValue = k.feldWert;
                    dc[i] = CreateDataColumn(finalColumnName, finalColumnValue, k.IsNumeric);
                }
                return dc;
            }
            return null;
        }
        /// <summary>
        /// übergibt Liste-Instanzen an das DataColumn-Array
        /// </summary>
        /// <param name="listT"></param>
        /// <returns></returns>
        public static DataColumn[] CollectKeyColumns(List<GetDataColumnResult> listT)
        {
            // Same conversion as GetKeyColumns for a typed list, keeping the list order in the
            // array; null or empty gives null.
            if (listT != null && listT.Count > 0)
            {
                var dc = new DataColumn[listT.Count];
                var i = 0;
                foreach (var k in listT)
                {
                    dc[i] = CreateDataColumn(
                        k.feldName,
                        k.feldWert,
                        k.IsNumeric);
                    i++;
                }
                return dc;
            }
            return null;
        }
        /// <summary>
        /// erstellt ein neues DataColum für die Where-Bedingung (SQL- oder Geometrie-Request)
        /// </summary>
        /// <param name="columName"></param>
        /// <param name="value"></param>
        /// <param name="isNumericColumn"></param>
        /// <returns></returns>
        public static DataColumn CreateDataColumn(string columName, string value, bool isNumericColumn = false)
        {
            // The column type is String unless isNumericColumn asks for Int32.
            var keyColumnType = Type.GetType("System.String");
            if (isNumericColumn)
            {
                keyColumnType = Type.GetType("System.Int32");
            }
            var keyColumn = new DataColumn(columName, keyColumnType);
            // The value travels in DefaultValue, which the parameter-building code reads when it
            // fills placeholders named after ColumnName.
            keyColumn.DefaultValue = value;
            return keyColumn;
        }

        /// <summary>
        /// Makro zum Ändern von Listenarrays (siehe Aufruferfunktion)
        /// </summary>
        public struct AddKeyColumnsToFeldListeResult
        {
            /// <summary>
            /// Parallel arrays of names and values; a position in one belongs to the same position
            /// in the other.
            /// </summary>
            public string[] feldName;
            public string[] feldWert;
        }

        /// <summary>
        /// ändert feldName und feldWert (return ist pass-by-value)
        /// </summary>
        /// <param name="feldName"></param>
        /// <param name="feldWert"></param>
        /// <param name="keyName"></param>
        /// <param name="keyWert"></param>
        public static AddKeyColumnsToFeldListeResult AddKeyColumnsToFeldListe(string[] feldName, string[] feldWert,
            string[] keyName, string[] keyWert)
        {
            // count is taken before the resize, so the key entries go in right after the last
            // original entry, e.g. names [A,B] plus keys [ID] give [A,B,ID].
            var count = feldName.Length;
            var result = new AddKeyColumnsToFeldListeResult
            {
                feldName = feldName,
                feldWert = feldWert,
            };
            // When the size changes, Array.Resize copies into a new array and points the struct
            // field at it, so the caller's own arrays keep their old length and contents.
            Array.Resize(ref result.feldName, result.feldName.Length + keyName.Length);
            Array.Resize(ref result.feldWert, result.feldWert.Length + keyWert.Length);
            // The loop runs over keyName, so keyWert must be at least as long or an
            // IndexOutOfRangeException is thrown.
            for (var i = 0; i < keyName.Length; i++)
            {
                result.feldName[count + i] = keyName[i];
                result.feldWert[count + i] = keyWert[i];
            }
            return result;
        }
        /// <summary>
        /// erstellt DataColumns aus Feldnamen und Feldwerten
        /// </summary>
        /// <param name="strFeldName"></param>
        /// <param name="strFeldWert"></param>
        public static DataColumn[] CollectDataColumns(string tableName, string[] strFeldName, string[] strFeldWert)
        { 
            //consistenz-check from caller!
            DataColumn[] keyColumns = new DataColumn[strFeldName.Length];
            
            // strFeldWert must have at least as many entries as strFeldName; tableName plays no
            // part in the result.
            for (int i = 0; i < strFeldName.Length; i++)
            {
                // A parameterless DataColumn has the String type, so values are treated as text
                // unless a caller changes the type.
                var keyColumn = new DataColumn();
                keyColumn.ColumnName = strFeldName[i];
                keyColumn.DefaultValue = strFeldWert[i];
                keyColumns[i] = keyColumn;
            }
            return keyColumns;
        }
        /// <summary>
        /// Entfernen eines DB-Schemas(z.B. dbo.) vom Tabellennamen 
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public static string StripTableName(string tableName)
        {
            // Only the last dot counts; a name without a dot is returned unchanged.
            var strippedTableName = tableName;
            // The position of the last dot, or -1 as checked below, comes from the Extract helper
            // rather than string.LastIndexOf.
            var pos1 = Extract.LastIndexOf(".", strippedTableName);
            if (pos1 != -1)
            {
                strippedTableName = Extract.ValueAfterLastIndex(strippedTableName, pos1);
            }
            return strippedTableName;
        }
        #endregion

        #region Tables
        /// <summary>
        /// prüft ob Tabelle existiert
        /// </summary>
        /// <param name="strTableName"></param>
        /// <returns></returns>
        public static bool DbTableExists(string strTableName, string connectString, 
            ProviderType dbProvider, string columnNameToCheck = "LC")
        {
            // Existence is probed by selecting columnNameToCheck, "LC" by default, from the
            // stripped table name, so the probe fails as well for a table that lacks that column.
            if (dbProvider == ProviderType.XmlFile)
            {
                return true;
            }

            var tableName = DataLayer.StripTableName(strTableName);
            if (dbProvider == ProviderType.Oracle)
            {
                var strCom = "SELECT " + columnNameToCheck + " FROM " + tableName;
                strCom += " WHERE ROWNUM <= 1";
            }
            else
            {
                // sql Server
                var strCom = "SELECT TOP 1 " + columnNameToCheck + " FROM " + tableName;
                // Only SQL Server and OleDB run the probe; a failed probe of either gives false,
                // and every other case reaches the final true.
                if (dbProvider == ProviderType.SqlServer)
                {
                    // ExecuteScalar is used only to learn whether the statement runs; its value is
                    // ignored.
                    var result = DataLayerSqlClient.ExecuteScalar(strCom, null, connectString);
                    if (result.ErrorMessage.Length != 0)
                    {
                        return false;
                    }
                }
                else if (dbProvider == ProviderType.OleDB)
                {
                    var result = DataLayerOleDb.ExecuteScalar(strCom, null, connectString);
                    if (result.ErrorMessage.Length != 0)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// erstellt eine neue Tabelle
        /// </summary>
        /// <param name="strTableName"></param>
        /// <param name="colNames"></param>
        public static string DbTableCreate(string strTableName, string colNames, string connectString, ProviderType dbProvider)
        {
            // colNames is inserted unchanged between the parentheses, e.g. "ID VarChar(10), NAME
            // VarChar(50)"; the caller builds the column list, for instance from MapDataType
            // output.
            if (dbProvider == ProviderType.XmlFile)
            {
                return "Es können keine XML-Tabellen neu erstellt werden.";
            }

            var tableName = DataLayer.StripTableName(strTableName);
            string sqlCommand;
            if (dbProvider == ProviderType.SqlServer)
            {
                // SQL Server tables are always created in the dbo schema, whatever prefix
                // strTableName carried.
                sqlCommand = "CREATE TABLE [dbo]." + tableName;
            }
            else
            {
                sqlCommand = "CREATE TABLE " + tableName;
            }

            // The returned error text is empty on success.
            sqlCommand += " (" + colNames + ")";

            var result = ExecuteSqlCommand(sqlCommand, connectString, dbProvider);
            return result.ErrorMessage;
        }

        /// <summary>
        /// löscht Tabelle
        /// </summary>
        /// <param name="strTableName"></param>
        public static bool DbTableDelete(string strTableName, string connectString, ProviderType dbProvider)
        {
            // Xml sources keep the initial false, so they never report a deletion.
            var retValue = false;

            if (dbProvider != ProviderType.XmlFile)
            {
                var tableName = StripTableName(strTableName);
                //prüfung
                if (DbTableExists(tableName, connectString, dbProvider) == false)
                {
                    // A table that DbTableExists does not find counts as deleted, so a repeated
                    // call returns true.
                    return true; // bereits erfolgreich gelöscht worden
                }

                //ausführung
                var sqlCommand = "DROP TABLE " + tableName;

                // True only when the DROP ran without an error message.
                var result = ExecuteSqlCommand(sqlCommand, connectString, dbProvider);

                if (result.ErrorMessage.Length == 0)
                {
                    retValue = true;
                }
            }
            return retValue;
        }

        #endregion

        #region ConnectString
        /// <summary>
        /// prüft die Verbindung
        /// </summary>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static string CheckConnectString(string connectString, ProviderType dbProvider)
        {
            // Returns what the provider's OpenConnection reports, or a fixed message for Oracle
            // and XmlFile, which have no branch here.
            if (dbProvider == ProviderType.None)
            {
                dbProvider = DataLayer.GetProviderType(connectString);
            }
            var s = "";
            if (dbProvider == ProviderType.SqlServer)
            {
                // Passes the string on exactly as given, without parsing it.
                s = DataLayerSqlClient.OpenConnection(connectString);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                s = DataLayerOleDb.OpenConnection(connectString);
            }
            else
            {
                // Reached for Oracle and XmlFile, including after a None connect string was
                // detected as one of them.
                s = "Provider nicht implementiert.";
            }

            return s;
        }
        #endregion

        #region Common
        #region Sql-Syntax
        public static string CreateOperator(CreateWhereClauseRequest pClause, CreateOperatorRequest pOperator,
            string tableName, string colName, string placeholder, string[] inRangeValues = null)
        {
            // Builds one WHERE or AND fragment with a leading space. Parameter names are built
            // from colName alone, while the column reference gets the tableName prefix when one is
            // given, e.g. " WHERE T.ID=@ID".
            var strCom = "";
            //Mit IN wird die Placeholder mit dem numerischen Suffix aufgelöst!
            var colNameFull = colName;
            // tableName must not be null; an empty name leaves the column unqualified.
            if (tableName.Length != 0)
            {
                colNameFull = tableName + "." + colName;
            }
            // For IN, inRangeValues must not be null; only its length is used, and the values
            // themselves are bound elsewhere.
            if (pOperator == CreateOperatorRequest.IN)
            {
                // One numbered name per value, counted from 0.
                var inRangeNames = new string[inRangeValues.Length];
                for (int i = 0; i < inRangeValues.Length; i++)
                {
                    if (placeholder == "@")
                    {
                        // With "@" the names carry the column name, e.g. three values for ID give
                        // @ID0, @ID1, @ID2.
                        inRangeNames[i] = String.Format(@"@" + colName + "{0}", i);
                    }
                    else
                    {
                        // Other markers get only the number, e.g. "?0" or ":0".
                        inRangeNames[i] = String.Format(placeholder + "{0}", i);
                    }
                }
                if (pClause == CreateWhereClauseRequest.Where)
                {
                    // Example: " WHERE T.ID IN(@ID0, @ID1, @ID2)".
                    strCom = string.Format(" WHERE " + colNameFull + " IN({0})", string.Join(", ", inRangeNames));
                }
                else
                {
                    strCom = string.Format(" AND " + colNameFull + " IN({0})", string.Join(", ", inRangeNames));
                }
            }
            else
            {
                var str1 = " WHERE ";
                if (pClause == CreateWhereClauseRequest.And)
                {
                    str1 = " AND ";
                }
                string operatorToUse = "=";
                if (pOperator == CreateOperatorRequest.UNGLEICH)
                {
                    operatorToUse = "<>";
                }
                else if (pOperator == CreateOperatorRequest.LIKE)
                {
                    // LIKE carries its own spaces, since the column and placeholder are joined
                    // without any.
                    operatorToUse = " LIKE ";
                }

                // Only "@" gets the column name after the marker; "?" and ":" stand alone, e.g. "
                // AND T.NAME LIKE ?".
                if (placeholder == "@")
                {
                    // Example: And, UNGLEICH, table T, column STATUS gives " AND
                    // T.STATUS<>@STATUS".
                    strCom = str1 + colNameFull + operatorToUse + placeholder + colName;
                }
                else
                {
                    strCom = str1 + colNameFull + operatorToUse + placeholder;
                }
            }
            return strCom;
        }
        internal static string GetSqlInsertCommand(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, bool noDefaultValues, string placeholder)
        {
            // Builds an INSERT whose column list and value list follow the same order: key
            // columns, then data columns, then MDATUM, BENUTZER and LC unless noDefaultValues is
            // set. With "?" the parameters must be bound in exactly that order.
            var sqlCommand = "INSERT INTO " + tableName + " (";
            if (keyColumn != null)
            {
                foreach (var k in keyColumn)
                {
                    sqlCommand += k.ColumnName + ",";
                }
            }

            foreach (var d in dataColumn)
            {
                sqlCommand += d.ColumnName + ",";
            }

            // Every column name was written with a trailing comma, so the audit columns can follow
            // directly and close the list.
            if (noDefaultValues == false)
            {
                // Example: keys [ID], data [NAME] give "INSERT INTO T (ID,NAME, MDATUM, BENUTZER,
                // LC)".
                sqlCommand += " MDATUM, BENUTZER, LC)";
            }
            else
            {
                // Without audit columns the last comma is replaced by the closing parenthesis,
                // e.g. "(ID,NAME)".
                sqlCommand = sqlCommand.Substring(0, sqlCommand.Length - 1) + ")"; //remove last ","
            }
            sqlCommand += " VALUES (";
            if (keyColumn != null)
            {
                foreach (var k in keyColumn)
                {
                    // "?" placeholders are positional and carry no name; other markers are
                    // followed by the column name.
                    if (placeholder == "?")
                    {
                        sqlCommand += "?,";
                    }
                    else
                    {
                        sqlCommand += placeholder + k.ColumnName + ",";
                    }
                }
            }

            foreach (var d in dataColumn)
            {
                if (placeholder == "?")
                {
                    sqlCommand += "?,";
                }
                else
                {
                    sqlCommand += placeholder + d.ColumnName + ",";
                }
            }

            if (noDefaultValues == false)
            {
                if (placeholder == "?")
                {
                    // Three more positional markers for the audit values, e.g. "VALUES
                    // (?,?,?,?,?)" for one key and one data column.
                    sqlCommand += "?,?,?)";
                }
                else
                {
                    // The audit placeholders use "@" for every marker other than "?".
                    sqlCommand += "@MDATUM,@BENUTZER,@LC)";
                }
            }
            else
            {
                // Example with "@" and noDefaultValues: "VALUES (@ID,@NAME)".
                sqlCommand = sqlCommand.Substring(0, sqlCommand.Length - 1) + ")"; //remove last ","
            }

            return sqlCommand;
        }

        internal static string GetSqlDeleteCommand(string tableName, DataColumn[] keyColumn, string placeholder)
        {
            // Each key column adds one equality, the first after WHERE and the rest after AND,
            // e.g. " WHERE ID=@ID AND POS=@POS".
            var sqlCommand = "DELETE FROM " + tableName;
            // An empty key array adds no WHERE clause at all, so the statement then matches every
            // row of the table.
            for (var i = 0; i < keyColumn.Length; i++)
            {
                var keyName = keyColumn[i].ColumnName;
                if (i == 0)
                {
                    if (placeholder == "?")
                    {
                        sqlCommand += " WHERE " + keyName + "=?";
                    }
                    else
                    {
                        // With ":" the result reads e.g. "ID=:ID".
                        sqlCommand += " WHERE " + keyName + "=" + placeholder + keyName;
                    }   
                }
                else
                {
                    if (placeholder == "?")
                    {
                        sqlCommand += " AND " + keyName + "=?";
                    }
                    else
                    {
                        sqlCommand += " AND " + keyName + "=" + placeholder + keyName;
                    }    
                }
            }

            return sqlCommand;
        }
        /// <summary>
        /// wandelt ein enpty/null-Feld (wenn explizit kein Defaultwert definiert ist), in "-" um
        /// </summary>
        /// <param name="c"></param>
        /// <param name="dbValue"></param>
        /// <returns></returns>
        public static object AdjustDataContent1(DataColumn c, object dbValue)
        {
            // Only String columns are changed; values of other columns are returned as given.
            if (c.DataType.FullName == "System.String")
            {
                var retString = Format.ToString(dbValue).Trim();
                // Empty values after trimming, "..." and "--" are all stored as "-"; a lone "-" is
                // not among them and goes to the else branch.
                if (retString.Length == 0 || retString == "..." || retString == "--")
                {
                    dbValue = "-";
                }
                else
                {
                    // Any other value is passed on trimmed and through Validation.StripHochkomma.
                    dbValue = Validation.StripHochkomma(retString);
                }
            }
            return dbValue;
        }

        public static string GetSqlWhereCommandText(DataColumn[] keyColumn, ProviderType dbProvider)
        {
            // Same equality chain as GetSqlDeleteCommand but without the table part, and with only
            // two marker styles: "@" names for SqlServer and "?" for any other provider, Oracle
            // included. An empty array gives an empty string.
            var sqlCommand = "";
            for (var i = 0; i < keyColumn.Length; i++)
            {
                var keyName = keyColumn[i].ColumnName;
                if (i == 0)
                {
                    // Example for keys ID and POS on SQL Server: " WHERE ID=@ID AND POS=@POS".
                    if (dbProvider == ProviderType.SqlServer)
                    {
                        sqlCommand = " WHERE " + keyName + "=@" + keyName;
                    }
                    else
                    {
                        sqlCommand = " WHERE " + keyName + "=?";
                    }
                }
                else
                {
                    if (dbProvider == ProviderType.SqlServer)
                    {
                        sqlCommand += " AND " + keyName + "=@" + keyName;
                    }
                    else
                    {
                        sqlCommand += " AND " + keyName + "=?";
                    }
                }
            }

            return sqlCommand;
        }

        #endregion

        #region Common Data
        /// <summary>
        /// ermittelt die letzte Primatkey-Nummer einer Tabelle (Alpha-Numerische werden durch den ersten ersetzt), +1
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="colNAME"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="pTotalLength">FIXED: Nummer wird 0 vorne aufgefüllt</param>
        /// <returns></returns>
        public static string GetNewID(string tableName, string colNAME, string connectString, ProviderType dbProvider,
            int pTotalLength = 6)
        {
            // Reads every value of the column and takes the largest one that parses as a long, so
            // text IDs are skipped and the order in the SQL does not decide the result.
            var strCom = "SELECT " + colNAME + " FROM " + tableName;
            strCom += " ORDER BY " + colNAME + " DESC";

            long lastID = 0;

            var tempDT = DataLayer.GetData(strCom, null, connectString, dbProvider);
            if (tempDT != null)
            {
                // A null table, e.g. after a failed query that GetData has logged, skips the loop
                // and the result starts again at 1.
                foreach (DataRow r in tempDT.Rows)
                {
                    var tempString = Format.ToString(r[colNAME]);

                    // Example: "000041", "ABC" and "000007" leave lastID at 41, so the next ID is
                    // "000042".
                    if (Validation.IsLong(tempString))
                    {
                        lastID = Math.Max(lastID, Convert.ToInt64(tempString));
                    }
                }
            }
            // An empty table gives 1, i.e. "000001" with the default length.
            lastID++;
            var returnValue = string.Empty;
            // A length of 1 or less means no padding at all.
            if(pTotalLength > 1)
            {
                // PadLeft never shortens, so 1234567 with length 6 stays seven digits.
                returnValue = lastID.ToString().PadLeft(pTotalLength, '0');
            }
            else
            {
                returnValue = lastID.ToString();
            }
            return returnValue;
        }

        /// <summary>
        /// führt die sqlSelectCommand aus, behält den die 1. Spalte des 1. Datensatz in einem String.
        /// </summary>
        /// <param name="sqlSelectCommand"></param>
        /// <param name="keyColumns"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="inRangeColumnName"></param>
        /// <param name="inRangeValues"></param>
        /// <returns></returns>
        public static string GetSingleStringValue(string sqlSelectCommand, DataColumn[] keyColumns,
            string connectString, ProviderType dbProvider, 
            string inRangeColumnName = "", string[] inRangeValues = null)
        {
            // Returns the scalar of the first column of the first row for SQL Server and OleDB;
            // any other provider returns whatever Format.StringValue makes of an empty string,
            // without a query.
            string value = "";
            if (dbProvider == ProviderType.SqlServer)
            {
                var result = DataLayerSqlClient.ExecuteScalar(sqlSelectCommand, keyColumns, connectString,
                    inRangeColumnName, inRangeValues);
                // The error is logged, but the provider's Value is still used, so callers see a
                // failure only as an unexpected value.
                if (result.ErrorMessage.Length != 0)
                {
                    WriteErrorLog(result.ErrorMessage);
                }
                value = result.Value;
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                var result = DataLayerOleDb.ExecuteScalar(sqlSelectCommand, keyColumns, connectString,
                    inRangeColumnName, inRangeValues);
                if (result.ErrorMessage.Length != 0)
                {
                    WriteErrorLog(result.ErrorMessage);
                }
                value = result.Value;
            }
            // Format.StringValue shapes whatever the provider returned before it goes back to the
            // caller.
            return Format.StringValue(value);
        }

        public static string[] GetValue(string tableName, string dataColumnName, ArrayList arKeyColumns,
            string connectString, ProviderType dbProvider)
        {
            // Stays null when no key list is given, so the SELECT then has no WHERE clause and
            // returns the column for every row.
            DataColumn[] kc = null;
            var sqlCommand = "SELECT " + dataColumnName + " FROM " + tableName;
            if (arKeyColumns != null)
            {
                kc = GetKeyColumns(arKeyColumns);
                sqlCommand += GetSqlWhereCommandText(kc, dbProvider);
            }

            var result = new GetDataResult();
            result.ErrorMessage = "";
            // Only SQL Server is queried; for every other provider the result keeps its null Table
            // and the method returns null.
            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.GetData(sqlCommand, kc, connectString);
            }

            // Null stands for an error, no rows, or an unsupported provider; callers cannot tell
            // these cases apart.
            if (result.ErrorMessage.Length == 0 && result.Table != null && result.Table.Rows.Count != 0)
            {
                var erg = new string[result.Table.Rows.Count];
                var i = 0;
                foreach (DataRow r in result.Table.Rows)
                {
                    erg[i] = Format.ToString(r[0]);
                    i += 1;
                }

                return erg;
            }
            return null;
        }

        public static string[] GetValue(string tableName, string dataColumnName, List<GetDataColumnResult> kc,
            string connectString, ProviderType dbProvider)
        {
            // Same as the ArrayList overload, but the keys come from a typed list through
            // CollectKeyColumns.
            var sqlCommand = "SELECT " + dataColumnName + " FROM " + tableName;
            DataColumn[] keyColumns = null;
            if (kc != null)
            {
                keyColumns = CollectKeyColumns(kc);
                sqlCommand += GetSqlWhereCommandText(keyColumns, dbProvider);
            }

            var result = new GetDataResult();
            result.ErrorMessage = "";
            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.GetData(sqlCommand, keyColumns, connectString);
            }


            if (result.ErrorMessage.Length == 0 && result.Table != null && result.Table.Rows.Count != 0)
            {
                var erg = new string[result.Table.Rows.Count];
                var i = 0;
                foreach (DataRow r in result.Table.Rows)
                {
                    erg[i] = Format.ToString(r[0]);
                    i += 1;
                }
                return erg;
            }
            return null;
        }
        #endregion

        #region Generic List
        /// <summary>
        /// ermittelt Daten aus einer SQL-Server einer (einspaltige Treffermenge)
        /// </summary>
        /// <param name="sqlSelectCommand"></param>
        /// <param name="keyColumn"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="inRangeColumnName"></param>
        /// <param name="inRangeValues"></param>
        /// <returns></returns>
        public static List<string> GetGenericList(string sqlSelectCommand, DataColumn[] keyColumn,
            string connectString, ProviderType dbProvider, string inRangeColumnName = "", string[] inRangeValues = null)
        {
            // Returns an empty list for an empty connect string or a provider other than SQL
            // Server and OleDB; a provider error handled inside GetList is not logged here.
            var retValue = new List<string>();
            if (connectString.Length == 0)
            {
                return retValue;
            }

            if (dbProvider == ProviderType.SqlServer)
            {
                retValue = DataLayerSqlClient.GetList(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                retValue = DataLayerOleDb.GetList(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            return retValue;
        }
        #endregion

        #region GetData 
        public static GetDataResult GetData(string sqlSelectCommand, string connectString)
        {
            // Always goes to DataLayerSqlClient whatever the connect string says, and hands back
            // the full result with its error text, without logging.
            return DataLayerSqlClient.GetData(sqlSelectCommand, null, connectString);
        }
        public static DataTable GetData(string sqlSelectCommand, DataColumn[] keyColumn,
            string connectString, ProviderType dbProvider, 
            string inRangeColumnName = "", string[] inRangeValues = null)
        {
            // None is replaced by the provider detected from the connect string, so callers may
            // leave the provider open.
            if (dbProvider == ProviderType.None)
            {
                dbProvider = DataLayer.GetProviderType(connectString);
            }
            var result = new GetDataResult();
            result.ErrorMessage = "";
            result.Table = null;
            if (dbProvider == ProviderType.XmlFile)
            {
                // The Xml path takes only the command and the source; key columns and IN values
                // are not passed on.
                result = DataLayerXml.GetData(sqlSelectCommand, connectString);
            }
            else if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.GetData(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.GetData(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            else
            {
                result.ErrorMessage = "Provider nicht implementiert.";
            }

            // Errors are only logged; the caller receives just the table, which may be null.
            if (result.ErrorMessage.Length != 0)
            {
                WriteErrorLog(result.ErrorMessage);
            }

            // The table is returned even when an error message was set, if the provider supplied
            // one.
            return result.Table;
        }
        #endregion
        #endregion

        #region DataRow
        /// <summary>
        /// führt einen SQL-Request aus.
        /// wenn die Prüfung auf genau einen Record anschlägt, 
        /// wird im zweiten Schritt nur die Primatkeys-Bedingung verwendet und der Record zurückgegeben
        /// </summary>
        /// <param name="sqlSelectCommand"></param>
        /// <param name="keyColumn"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="exactMatch"></param>
        /// <param name="inRangeColumnName"></param>
        /// <param name="inRangeValues"></param>
        /// <returns></returns>
        public static DataRow GetDataRow(string sqlSelectCommand, DataColumn[] keyColumn,
            string connectString, ProviderType dbProvider, bool exactMatch = true, 
            string inRangeColumnName = "", string[] inRangeValues = null)
        {
            // Unlike GetData, None is not resolved from the connect string here, so it ends in the
            // not-implemented branch and the method returns null.
            var result = new GetDataResult();
            result.ErrorMessage = "";
            result.Table = null;
            if (dbProvider == ProviderType.XmlFile)
            {
                result = DataLayerXml.GetData(sqlSelectCommand, connectString);
            }
            else if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.GetData(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.GetData(sqlSelectCommand, keyColumn, connectString,
                    inRangeColumnName, inRangeValues);
            }
            else
            {
                result.ErrorMessage = "Provider nicht implementiert.";
            }

            if (result.ErrorMessage.Length != 0)
            {
                WriteErrorLog(result.ErrorMessage);
            }

            // A null table, after an error or for an unsupported provider, gives null.
            if (result.Table != null)
            {
                if (exactMatch)
                {
                    // With exactMatch, two or more rows give null just as no rows do, e.g. a key
                    // that matches 2 rows yields nothing.
                    if (result.Table.Rows.Count == 1)
                    {
                        return result.Table.Rows[0];
                    }
                }
                else
                {
                    // Without exactMatch the first row of any non-empty result is returned.
                    if (result.Table.Rows.Count != 0)
                    {
                        return result.Table.Rows[0];
                    }
                }
            }
            return null;
        }

        #endregion

        #region DatabaseRequests
        public static DbOperationResult InitOperationResult()
        {
            // Every field starts non-null, so callers can read ErrorMessage.Length even when no
            // provider call was made.
            var retValue = new DbOperationResult();
            retValue.RecordsAffected = 0;
            retValue.MessageOK = "";
            retValue.ErrorMessage = "";
            return retValue;
        }
        public static bool RowIsAdded(string tableName, string[] keyName, string[] keyWert,
            string connectString, ProviderType dbProvider, bool includeColumnLC = false)
        {
            // The answer is true unless a provider check succeeds and says otherwise; an empty
            // connect string, an unsupported provider or a provider error all end in the final
            // true.
            var dataColumns = CollectDataColumns(tableName, keyName, keyWert);
            if (connectString.Length != 0)
            {
                if (dbProvider == ProviderType.SqlServer)
                {
                    var r = DataLayerSqlClient.RowIsAdded(tableName, dataColumns, connectString, includeColumnLC);
                    if (r.ErrorMessage.Length == 0)
                    {
                        return r.IsAdded;
                    }
                }
                else if (dbProvider == ProviderType.OleDB)
                {
                    var r = DataLayerOleDb.RowIsAdded(tableName, dataColumns, connectString, includeColumnLC);
                    if (r.ErrorMessage.Length == 0)
                    {
                        return r.IsAdded;
                    }
                }
            }

            // Callers therefore read true both as "added" and as "could not be checked".
            return true;
        }

        /// <summary>
        /// fügt neue Spalte ein.
        /// Wird noDefaultValues auf true gesetzt, 
        /// sind die MDATUM, BENUTZER, LC nicht enthalten
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="feldName"></param>
        /// <param name="feldWert"></param>
        /// <param name="userLogin"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="noDefaultValues"></param>
        /// <returns></returns>
        public static DbOperationResult AddRow(string tableName,
            string[] feldName, string[] feldWert, string userLogin,
            string connectString, ProviderType dbProvider, bool noDefaultValues = false)
        {
            // The value arrays become string columns through CollectDataColumns, so the overload
            // below treats all of them as text.
            var dataColumns = CollectDataColumns(tableName, feldName, feldWert);
            var result = DataLayer.AddRow(tableName, dataColumns, userLogin, 
                connectString, dbProvider, noDefaultValues);
            return result;
        }

        /// <summary>
        /// fügt neue Spalte ein.
        /// Wird noDefaultValues auf true gesetzt, 
        /// sind die MDATUM, BENUTZER, LC nicht enthalten
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="dataColumn"></param>
        /// <param name="userLogin"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="noDefaultValues"></param>
        /// <returns></returns>
        public static DbOperationResult AddRow(string tableName,
            DataColumn[] dataColumn, string userLogin,
            string connectString, ProviderType dbProvider, bool noDefaultValues = false)
        {
            // Returns a result object in every case; an empty connect string stops the call before
            // any column is touched.
            var result = InitOperationResult();
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                return result;
            }

            if (userLogin.Length == 0)
            {
                // A missing login is recorded as "UNBEKANNT" so the audit column is never left
                // empty.
                userLogin = "UNBEKANNT";
            }
            //prüft und setzt nichtdefinierte Werte auf "-"
            for (int i = 0; i < dataColumn.Length; i++)
            {
                // The normalization writes back into the caller's DataColumn objects, so their
                // DefaultValue is changed after the call, e.g. "  " becomes "-".
                dataColumn[i].DefaultValue = AdjustDataContent1(dataColumn[i], dataColumn[i].DefaultValue);
            }
            // Provider detection happens after the normalization, so the values are adjusted even
            // when the provider then turns out to be unsupported.
            if (dbProvider==ProviderType.None)
            {
                dbProvider = DataLayer.GetProviderType(connectString);
            }
            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.AddRow(tableName, dataColumn, userLogin, connectString, noDefaultValues);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.AddRow(tableName, dataColumn, userLogin, connectString, noDefaultValues);
            }
            else
            {
                // XmlFile and Oracle, given directly or detected, end here without any write.
                result.ErrorMessage="Provider nicht implementiert.";
            }

            return result;
        }

        /// <summary>
        /// aktualisiert eine Spalte. 
        /// Wird noDefaultValues auf true gesetzt, 
        /// sind die MDATUM, BENUTZER, LC nicht enthalten
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="keyName"></param>
        /// <param name="keyWert"></param>
        /// <param name="feldName"></param>
        /// <param name="feldWert"></param>
        /// <param name="userLogin"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="noDefaultValues"></param>
        /// <returns></returns>
        public static DbOperationResult UpdateRow(string tableName, string[] keyName, string[] keyWert,
            string[] feldName, string[] feldWert, string userLogin,
            string connectString, ProviderType dbProvider, bool noDefaultValues = false,
            bool checkColumnsGesperrt = false)
        {
            // Key and data values both become string columns, whatever their content.
            var keyColumns = CollectDataColumns(tableName, keyName, keyWert);
            var dataColumns = CollectDataColumns(tableName, feldName, feldWert);
            var result = DataLayer.UpdateRow(tableName, keyColumns, dataColumns, userLogin, 
                connectString, dbProvider, noDefaultValues, checkColumnsGesperrt);
            return result;
        }

        /// <summary>
        /// aktualisiert eine Spalte. 
        /// Wird noDefaultValues auf true gesetzt, 
        /// sind die MDATUM, BENUTZER, LC nicht enthalten
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="keyColumn"></param>
        /// <param name="dataColumn"></param>
        /// <param name="userLogin"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <param name="noDefaultValues"></param>
        /// <returns></returns>
        public static DbOperationResult UpdateRow(string tableName,
            DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin,
            string connectString, ProviderType dbProvider, bool noDefaultValues = false,
            bool checkColumnsGesperrt = false)
        {
            // Checks run in this order: connect string, login default, key presence, key values,
            // then normalization of data values; the first failure returns its message.
            var result = InitOperationResult();
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                return result;
            }
            if (userLogin.Length == 0)
            {
                userLogin = "UNBEKANNT";
            }
            // Without keys the update would have no row condition, so the call is refused.
            if (keyColumn.Length == 0)
            {
                result.ErrorMessage = "Es sind keine Schlüsselwerte definiert. Aktion abgebrochen.";
                return result;
            }
            for (var i = 0; i < keyColumn.Length; i++)
            {
                // A null default is refused with the column name in the message.
                if (keyColumn[i].DefaultValue == null)
                {
                    result.ErrorMessage = "Schlüsselwert für " + keyColumn[i].ColumnName + " nicht bekannt. Aktion abgebrochen.";
                    return result;
                }
                // An unset DataColumn default is DBNull.Value, whose ToString() is empty, so it is
                // caught here as well as an empty string.
                if (keyColumn[i].DefaultValue.ToString().Length == 0)
                {
                    result.ErrorMessage = "Schlüsselwert für " + keyColumn[i].ColumnName + " nicht bekannt. Aktion abgebrochen.";
                    return result;
                }
            }
            //prüft und setzt nichtdefinierte Werte auf "-"
            for (int i = 0; i < dataColumn.Length; i++)
            {
                // Only the data columns are normalized; key values go to the provider exactly as
                // given.
                dataColumn[i].DefaultValue = AdjustDataContent1(dataColumn[i], dataColumn[i].DefaultValue);
            }

            if (dbProvider==ProviderType.None)
            {
                dbProvider = DataLayer.GetProviderType(connectString);
            }
            if (dbProvider == ProviderType.SqlServer)
            {
                // checkColumnsGesperrt is only passed on; its effect lies in the provider class.
                result = DataLayerSqlClient.UpdateRow(tableName, keyColumn, dataColumn, userLogin, 
                    connectString, noDefaultValues, checkColumnsGesperrt);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.UpdateRow(tableName, keyColumn, dataColumn, userLogin,
                    connectString, noDefaultValues, checkColumnsGesperrt);
            }
            else
            {
                result.ErrorMessage = "Provider nicht implementiert.";
            }

            return result;
        }

        /// <summary>
        /// löscht eine Spalte
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="keyName"></param>
        /// <param name="keyWert"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static DbOperationResult DeleteRow(string tableName, string[] keyName, string[] keyWert,
            string connectString, ProviderType dbProvider)
        {
            // Key values become string columns; no check for empty keys happens on this path.
            var keyColumn = CollectDataColumns(tableName, keyName, keyWert);
            var result = DeleteRow(tableName, keyColumn, connectString, dbProvider);
            return result;
        }

        /// <summary>
        /// löscht eine Spalte
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="keyColumn"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static DbOperationResult DeleteRow(string tableName, DataColumn[] keyColumn,
            string connectString, ProviderType dbProvider)
        {
            // Only the connect string is checked here; the key columns go to the provider as
            // given.
            var result = InitOperationResult();
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                return result;
            }

            if (dbProvider==ProviderType.None)
            {
                dbProvider = DataLayer.GetProviderType(connectString);
            }

            // The provider value used here may have come from detection, as in AddRow and
            // UpdateRow.
            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.DeleteRow(tableName, keyColumn, connectString);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.DeleteRow(tableName, keyColumn, connectString);
            }
            else
            {
                result.ErrorMessage = "Provider nicht implementiert.";
            }

            return result;
        }

        /// <summary>
        /// unabhängiges Ausführen eines SQL-Update-Requests
        /// </summary>
        /// <param name="sqlCommand"></param>
        /// <param name="connectString"></param>
        /// <param name="keyColumn">Parameterwerte (ColumnName, DefaultValue) für die Platzhalter im Befehl</param>
        /// <returns></returns>
        public static DbOperationResult ExecuteSqlCommand(string sqlCommand,
            string connectString, ProviderType dbProvider, DataColumn[] keyColumn = null)
        {
            // Runs a statement that returns no rows, binding keyColumn values by name and
            // DefaultValue; schema methods in this class send their ALTER, UPDATE and DROP
            // statements through here.
            var result = InitOperationResult();
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                return result;
            }

            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.ExecuteSqlCommand(sqlCommand, connectString, keyColumn);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.ExecuteSqlCommand(sqlCommand, connectString, keyColumn);
            }
            else
            {
                // Every other provider value, None included, gets this message, since no detection
                // from the connect string happens here.
                result.ErrorMessage = "Provider nicht implementiert.";
            }
            
            return result;
        }

        #endregion
        
        #region Blobs
        public static string InsertBlob_Objekt(string tableName, string documentID, string documentUrl,
            string connectString, ProviderType dbProvider)
        {
            // A missing file returns an empty string, the same as success, so callers cannot tell
            // that nothing was stored.
            if (File.Exists(documentUrl) == false)
            {
                return "";
            }
            try
            {
                // The type stored in CONTENTTYPE is whatever Extract.FileExtension returns for the
                // path.
                var documentType = Extract.FileExtension(documentUrl);

                using (var fs = new FileStream(documentUrl, FileMode.Open, FileAccess.Read))
                {
                    // The whole file is read into memory at once, so its size is limited by
                    // available memory and by the array size.
                    var content = new byte[fs.Length];
                    fs.Read(content, 0, content.Length);
                    var result = InsertBlob_Objekt(tableName, documentID, documentType, content, connectString, dbProvider);
                    return result;
                }
            }
            catch
            {
                // oops, we have no file we could read. The file-table will be empty!
            }
            // Reached only when reading the file threw; the exception is swallowed and reported as
            // an empty string.
            return "";
        }

        /// <summary>
        /// schreibt ein allgemeines binäres Objekt in eine Datanbanktabelle
        /// (siehe InsertBlob_Objekt)
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="documentID"></param>
        /// <param name="documentType"></param>
        /// <param name="content"></param>
        /// <param name="connectString"></param>
        /// <param name="dbProvider"></param>
        /// <returns></returns>
        public static string InsertBlob_Objekt(string tableName, string documentID, string documentType, byte[] content,
            string connectString, ProviderType dbProvider)
        {
            // Only fills the content of a row that already has this ID; the UPDATE creates no row,
            // and null content returns an empty string without touching the database.
            if (content == null)
            {
                return "";
            }
            var fileLength = content.Length;

            // Example: 2048 bytes of type "pdf" for ID "D1" give "UPDATE T SET CONTENT=@CONTENT,
            // CONTENTTYPE='pdf', CONTENTSIZE=2048 WHERE ID='D1'".
            var sqlCommand = "UPDATE " + tableName;
            sqlCommand += " SET CONTENT=@CONTENT";
            sqlCommand += ", CONTENTTYPE='" + (documentType ?? "").Replace("'", "''") + "'";
            sqlCommand += ", CONTENTSIZE=" + fileLength;
            // A null ID becomes an empty string, so the WHERE clause then looks for ID=''.
            sqlCommand += " WHERE ID='" + (documentID ?? "").Replace("'", "''") + "'";

            // The bytes are bound to @CONTENT by the provider class, while the other values are
            // already inside the SQL text.
            var result = InsertBlobObject(sqlCommand, content, connectString, dbProvider);
            return result.ErrorMessage;
        }

        /// <summary>
        /// fügt einem Datensatz ein "varbinary(max)"-Objekt in SQL Server (2008r2) ein
        /// </summary>
        /// <param name="sqlCommand"></param>
        public static DbOperationResult InsertBlobObject(string sqlCommand, byte[] content,
            string connectString, ProviderType dbProvider, DataColumn[] keyColumn = null)
        {
            // Dispatches a statement with one binary parameter to SQL Server or OleDB; an empty
            // connect string or any other provider returns a message without running anything.
            var result = InitOperationResult();
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                return result;
            }

            if (dbProvider == ProviderType.SqlServer)
            {
                result = DataLayerSqlClient.InsertBlobObject(sqlCommand, content, connectString, keyColumn);
            }
            else if (dbProvider == ProviderType.OleDB)
            {
                result = DataLayerOleDb.InsertBlobObject(sqlCommand, content, connectString, keyColumn);
            }
            else
            {
                result.ErrorMessage = "Provider nicht implementiert.";
            }

            return result;
        }

        /// <summary>
        /// aktualisiert ein DateTime-Feld mit dem übergebenen Zeitstempel
        /// <b>tableName</b>
        /// <b>columnNameDate</b> Spalte, die in die aktueller Zeitstempel geschrieben werden soll,
        /// <b>columnNameID</b> Primärobjekt
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="columnNameID"></param>
        /// <param name="id"></param>
        /// <param name="columnNameDate"></param>
        /// <param name="datum"></param>
        /// <param name="connectString"></param>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static string UpdateDate(string tableName, string columnNameID, string id, string columnNameDate,
            DateTime datum,
            string connectString, ProviderType pt)
        {
            // The timestamp is built by hand as year-month-dayThour:minute:second, independent of
            // the current culture; milliseconds are dropped, e.g. 9:05:07 on day 3 of month 4
            // gives "...-04-03T09:05:07".
            var stampString = datum.Year.ToString() + "-" + datum.Month.ToString().PadLeft(2, '0') + "-" +
                              datum.Day.ToString().PadLeft(2, '0')
                              + "T" + datum.Hour.ToString().PadLeft(2, '0') + ":" +
                              datum.Minute.ToString().PadLeft(2, '0') + ":" +
                              datum.Second.ToString().PadLeft(2, '0');

            var strCom = "UPDATE " + tableName;
            // The column name goes in unquoted; only the timestamp is given as a literal.
            strCom += " SET " + columnNameDate + " = CAST('" + stampString + "' AS DATETIME)"; //SQL SERVER SYNTAX
            // Apostrophes in the ID are doubled, and a null ID becomes an empty string.
            strCom += " WHERE " + columnNameID + "='" + (id ?? "").Replace("'", "''") + "'";

            var result = ExecuteSqlCommand(strCom, connectString, pt);
            var returnValue = result.ErrorMessage;
            return returnValue;
        }
        #endregion

        #region init
        /// <summary>
        /// schreibt eine Fehlermeldung in die Fehlerprotokolldatei
        /// </summary>
        /// <param name="errorMessage"></param>
        public static void WriteErrorLog(string errorMessage)
        {
            // Appends one entry to GeckoErrLog.xml in the current directory by loading the whole
            // file, adding a log element and saving it again, so each call costs more as the log
            // grows.
            var xmlDocument = new XmlDocument();
            // With no resolver, external references in the loaded file are not fetched.
            xmlDocument.XmlResolver = null;
            // The path follows Environment.CurrentDirectory, so the log lands wherever the
            // process's working directory points at the time of the call.
            var path1 = Path.Combine(Environment.CurrentDirectory, "GeckoErrLog.xml");
            try
            {
                xmlDocument.Load(path1);
            }
            catch
            {
                // A missing or unreadable file starts a fresh document, so a log that fails to
                // load is replaced by a new one on the next save.
                xmlDocument.LoadXml("<root></root>");
            }
            var x = xmlDocument.DocumentElement;
            // Each call adds a log element holding a datum and a hinweis child.
            var el = xmlDocument.CreateElement("log");
            x.AppendChild(el);
            var n = xmlDocument.CreateNode(XmlNodeType.Element, @"datum", "");
            // The time text uses DateTime.Now.ToString() with the current culture, so its format
            // depends on the machine settings.
            n.InnerText = DateTime.Now.ToString();
            el.AppendChild(n);
            n = xmlDocument.CreateNode(XmlNodeType.Element, @"hinweis", "");
            n.InnerText = errorMessage;
            el.AppendChild(n);
            try
            {
                // A failed save is ignored, so the logger itself never throws to its callers from
                // here.
                xmlDocument.Save(path1);
            }
            catch (Exception)
            {
            }

        }
        #endregion
    }
}
