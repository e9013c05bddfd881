/*
 * Records guest actions as rows of the Portal_GuestActions table and reads them back, using
 * DataLayer to run the SQL. CreateTable creates the table once. AddAction inserts one row under a
 * fresh GUID and returns that GUID. GetAction later reads the row by that GUID. Both result
 * classes carry an ErrorMessage that is empty on success, so callers check it before using the
 * other fields.
 */
using System;
using System.Collections;
using System.Data;

namespace gecko.runtime.BusinessModels
{
    public class GuestActions
    {
        private const string cTableName = "Portal_GuestActions";

        public static string CreateTable(string connectString, DataLayer.ProviderType dbProvider)
        {
            // The existence check runs first so that a repeated call does not fail on a second
            // CREATE. If the table already exists, the method returns a fixed German notice
            // instead of a DataLayer message.
            if (!DataLayer.DbTableExists(cTableName, connectString, dbProvider, "LC"))
            {
                string sSQL = "CREATE TABLE Portal_GuestActions";
                sSQL = sSQL + "(ID varchar(40) NOT NULL PRIMARY KEY";
                sSQL = sSQL + ", ACTION int, REFTBL varchar(40), REFTBL_ID varchar(40), OBJEKT_ID varchar(40)";
                sSQL = sSQL + ", USER_LOGIN varchar(150), ACCOUNT varchar(20)";
                sSQL = sSQL + ", LC varchar(1), MDATUM varchar(10), BENUTZER varchar(150))";
                DataLayer.DbOperationResult result = DataLayer.ExecuteSqlCommand(sSQL, connectString, dbProvider);
                // Callers get either the DataLayer error text or its success text as a plain
                // string, so they must compare the content to tell which one happened.
                if (result.ErrorMessage.Length != 0)
                {
                    return result.ErrorMessage;
                }
                else
                {
                    return result.MessageOK; ;
                }
            }
            return "Tabelle Portal_GuestActions besteht bereits.";
        }

        /// <summary>
        /// Doubles each single quote so that a value can sit inside a quoted SQL literal; for
        /// example, O'Neil becomes O''Neil. A null value becomes an empty string.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        public class AddActionResult
        {
            public string ErrorMessage{ get; internal set; }
            public string ID { get; internal set; }
        }
        /// <summary>
        /// Builds the INSERT as literal SQL text. Every string the caller supplies passes through
        /// SqlText, while the GUID, the table marker and the date come from this method itself.
        /// </summary>
        public static AddActionResult AddAction(int actionNo, string refTblId, string refObjectId
            , string userLogin, string accountID, string connectString, DataLayer.ProviderType pt)
        {
            string sTable = "";
            // Only action number 40 names a referenced table. Every other number stores "-" in
            // REFTBL.
            if (actionNo == 40)
            {
                sTable = "RaumBelegt";
            }

            AddActionResult result = new AddActionResult();
            result.ErrorMessage = "";
            result.ID = "";
            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
                return result;
            }

            // Empty values are stored as "-", so these two columns never hold an empty string from
            // this method.
            if (refObjectId.Length == 0) { refObjectId = "-"; }
            if (sTable.Length == 0) { sTable = "-"; }

            string sd, sGuid;
            DateTime dt = DateTime.Today;
            // MDATUM receives today's date as formatted by Format.Datum, and the column holds at
            // most 10 characters.
            sd = Format.Datum(dt.ToString());

            sGuid = gecko.runtime.FormatValue.NewGUID();
            //GUID generieren
            DataLayer.DbOperationResult ret;

            string sSQLIst = "INSERT INTO Portal_GuestActions";
            sSQLIst = sSQLIst + "([ID],[ACTION],[REFTBL],[REFTBL_ID],[OBJEKT_ID],[USER_LOGIN],[ACCOUNT],[BENUTZER],[MDATUM],[LC])";
            sSQLIst = sSQLIst + " VALUES ";
            sSQLIst = sSQLIst + "('" + sGuid + "'," + actionNo.ToString();
            sSQLIst = sSQLIst + ",'" + sTable + "','" + SqlText(refTblId) + "','" + SqlText(refObjectId) + "','" + SqlText(userLogin) + "'";
            sSQLIst = sSQLIst + ",'" + SqlText(accountID) + "'";
            // The login is written twice, once as USER_LOGIN and once as BENUTZER, and LC is set
            // to 'N' for a new row.
            sSQLIst = sSQLIst + ",'" + SqlText(userLogin) + "','" + sd + "','N')";
            ret = DataLayer.ExecuteSqlCommand(sSQLIst, connectString, pt);
            if (ret.ErrorMessage.Length != 0)
            {
                result.ErrorMessage = ret.ErrorMessage;
                return result;
            }
            else
            {
                // ID is filled only after a successful insert, so an empty ID together with an
                // error message means nothing was stored.
                result.ID = sGuid;
            }


            return result;

        }

        public class GetActionResult
        {
            public string ErrorMessage { get; set; }
            public int ActionID { get; internal set; }
            public string AccountID { get; internal set; }
            public string UserLogin { get; internal set; }
            public string TableName { get; internal set; }
            public string ItemID { get; internal set; }
            public string ObjektID { get; internal set; }

            /// <summary>
            /// These defaults let a caller read every field even when no row is found. In that case
            /// the result has ActionID 0, empty strings and an empty ErrorMessage.
            /// </summary>
            public GetActionResult()
            {
                this.ErrorMessage = "";
                this.ActionID = 0;
                this.AccountID = "";
                this.UserLogin = "";
                this.TableName = "";
                this.ItemID = "";
                this.ObjektID = "";
            }
        }
        /// <summary>
        /// Unlike AddAction, this method derives the provider from the connection string and passes
        /// the ID as a parameter instead of splicing it into the SQL text.
        /// </summary>
        public static GetActionResult GetAction(string id, string connectString)
        {
            GetActionResult result = new GetActionResult();

            if (connectString.Length == 0)
            {
                result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
                return result;
            }
            DataLayer.ProviderType pt = DataLayer.GetProviderType(connectString);
            string @param = DataLayer.GetParameterPlaceholder(connectString, pt);

            ArrayList keySchemaList = new ArrayList();
            string sSQL;
            sSQL = "SELECT Portal_GuestActions.ACTION";
            sSQL = sSQL + ", Portal_GuestActions.REFTBL";
            sSQL = sSQL + ", Portal_GuestActions.REFTBL_ID";
            sSQL = sSQL + ", Portal_GuestActions.OBJEKT_ID";
            sSQL = sSQL + ", Portal_GuestActions.USER_LOGIN";
            sSQL = sSQL + ", Portal_GuestActions.ACCOUNT";
            sSQL = sSQL + " FROM Portal_GuestActions";

            string col = "ID";
            keySchemaList.Add(DataLayer.GetDataColumn(col, id, false));
            // A placeholder of "@" becomes the named parameter @ID. Any other placeholder is used
            // exactly as DataLayer returned it.
            if (@param == "@")
            {
                sSQL = sSQL + " WHERE Portal_GuestActions." + col + "=" + @param + col;
            }
            else
            {
                sSQL = sSQL + " WHERE Portal_GuestActions." + col + "=" + @param;
            }

            DataColumn[] keys = DataLayer.GetKeyColumns(keySchemaList);
            var dr = DataLayer.GetDataRow(sSQL, keys, connectString, pt, true);

            // A null row leaves the defaults in place, so a missing ID is not reported as an
            // error.
            if (dr != null)
            {
                result.ActionID = Validation.ToInteger(dr["ACTION"]);
                result.AccountID = Format.ToString(dr["ACCOUNT"]);
                result.TableName = Format.ToString(dr["REFTBL"]);
                result.ItemID = Format.ToString(dr["REFTBL_ID"]);
                result.ObjektID = Format.ToString(dr["OBJEKT_ID"]);
                result.UserLogin = Format.ToString(dr["USER_LOGIN"]);
            }
            
            return result;
        }


    }
}
