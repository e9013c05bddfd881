/*
 * Stores and checks portal user accounts in the Portal_Users table and maps role names to the role
 * lists used for access checks. Rollen turns a SecurityLevel into a semicolon-separated list of
 * allowed role names, and IsInRoles matches a user's stored role text against such a list. Users
 * builds parameterised SELECT statements through DataLayer, using named "@Column" placeholders or
 * a bare provider placeholder, and reads single values, rows or tables back. Writes go through
 * DataLayer.UpdateRow, keyed on the ID column, with passwords encrypted by
 * Encryption.EncryptPassword before storage. Every static method takes the connection string and
 * provider type from its caller and returns an empty or null result, or an error text, when the
 * connection string is empty.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.Security.Cryptography;

namespace gecko.runtime
{
    /// <summary>
    /// Groups the role definitions (Rollen) and the user table access (Users) as nested classes;
    /// the outer class holds no state of its own.
    /// </summary>
    public class UsersModel
    {
        public UsersModel()
        { }

        /// <summary>
        /// Role numbers, role display names and the role-list checks used to decide whether a
        /// user's stored RoleID grants access.
        /// </summary>
        public class Rollen
        {
            /// <summary>
            /// Numeric role identifiers; SecurityLevel takes its values from these constants, so
            /// changing one renumbers the matching enum member too.
            /// </summary>
            public struct ID
            {
                public const short Administrator = 1;
                public const short SuperUser = 2;
                public const short SiteMaster = 3;
                public const short Executive = 4;
                public const short Guest = 5;
            }
            /// <summary>
            /// Role name strings. IstGastkonto compares a stored RoleID against Guest here, and
            /// Administrator equals the SecurityLevel member name Admins, so stored role text and
            /// enum names line up.
            /// </summary>
            public struct Bezeichnung
            {
                public const string Administrator = "Admins";
                public const string SuperUser = "SuperUser";
                public const string SiteMaster = "SiteMaster";
                public const string Executive = "Executive";
                public const string Guest = "Guest";
                public const string Caretaker = "Caretaker";
            }

            /// <summary>
            /// Members are named so that their ToString() text is the role text stored in RoleID
            /// and checked by IsInRole. Caretaker has no explicit value and so follows Guest as 6.
            /// </summary>
            public enum SecurityLevel
            {
                Admins = ID.Administrator,
                SuperUser = ID.SuperUser,
                SiteMaster = ID.SiteMaster,
                Exekutive = ID.Executive,
                Guest = ID.Guest,
                Caretaker
            }

            /// <summary>
            /// The numeric values do not give the privilege order here: SuperUser (2) admits
            /// Admins, SiteMaster and SuperUser, while SiteMaster (3) admits only Admins and
            /// SiteMaster. Any other level yields an empty string, which IsInRoles treats as no
            /// allowed role.
            /// </summary>
            public static string AllowedRoles(SecurityLevel level)
            {
                if (level == SecurityLevel.Admins) return "Admins;";
                else if (level == SecurityLevel.SiteMaster) return "Admins;SiteMaster;";
                else if (level == SecurityLevel.SuperUser) return "Admins;SiteMaster;SuperUser;";
                else return string.Empty;
            }

            /// <summary>
            /// Splits the list on ';' and returns true at the first entry that is "All Users" or
            /// matches the user's role. Example: roles "Admins;SiteMaster;" and user role
            /// "sitemaster" splits to "Admins", "SiteMaster" and "" and fails at Enum.IsDefined,
            /// because that name check is case-sensitive, while "SiteMaster" matches on the second
            /// entry. A null list returns false.
            /// </summary>
            public static bool IsInRoles(string roles, string userRoleID)
            {
                if (roles != null)
                {
                    foreach (string role in roles.Split(';'))
                    {
                        // "All Users" grants access before the user's role is looked at, so it
                        // passes even for an empty or unknown userRoleID.
                        if (role.Length > 0 && role == "All Users")
                        {
                            return true;
                        }
                        // The trailing ';' of AllowedRoles produces an empty last entry; IsInRole
                        // rejects it through its length check.
                        if (IsInRole(userRoleID, role))
                            return true;
                    }
                }

                return false;
            }
            /// <summary>
            /// All conditions must hold: the list entry is non-empty and not "-", userRoleID is an
            /// exact SecurityLevel member name, and the two strings are equal ignoring case. A user
            /// stored with RoleID "-" (the AddUser default) therefore matches no role, and only
            /// "All Users" lets them through.
            /// </summary>
            private static bool IsInRole(string userRoleID, string inRole)
            {
                // Benutzerrolle entspricht dem Eintrag aus der Rollenliste
                if (inRole != null && inRole.Length != 0 && inRole != "-" && Enum.IsDefined(typeof(SecurityLevel), userRoleID) && userRoleID.ToLower() == inRole.ToLower())
                    // Benutzerrolle ist vorhanden
                    return true;
                // Falls die Bedingung nicht zutrifft wird false zurückgegeben
                return false;
            }
        }

        /// <summary>
        /// Data access for the Portal_Users table: column names, the record classes and static
        /// lookup and update methods that all share the same placeholder-based query building.
        /// </summary>
        public class Users
        {
            // Hauptstruktur
            public struct DefTbl
            {
                /// <summary>
                /// Column names of Portal_Users; these constants are placed both into SQL text and
                /// into the parameter column list, so each must equal the real column name.
                /// </summary>
                public const string ID = "ID";
                public const string EMAIL = "EMAIL";
                public const string BEZ = "BEZ";
                public const string GRUPPE = "GRUPPE";
                public const string KENNWORT = "KENNWORT";
                public const string ACCOUNT = "ACCOUNT";
                public const string AUTHUSER = "AUTHUSER";
                public const string WEBUSER = "WEBUSER";
                public const string RoleID = "RoleID";
                public const string AREAID = "AREAID";
                public const string MDATUM = "MDATUM";
                public const string BENUTZER = "BENUTZER";
                public const string LastIpAdresse = "LastIpAdresse";
                public const string LastLoginDate = "LastLoginDate";
                public const string LastActivityDate = "LastActivityDate";
            }
            /// <summary>
            /// Used for every UpdateRow and UpdateDate call; the SELECT and UPDATE strings below
            /// spell out "Portal_Users" literally, so a rename has to change both.
            /// </summary>
            private const string cTableName = "Portal_Users";

            public enum Gruppe
            {
                Administrator,
                User
            }

            #region model specific functions

            /// <summary>
            /// Read-only snapshot of one user located by login name or e-mail; all properties stay
            /// "" when no row matches, so callers can test ID.Length to see whether the user was
            /// found.
            /// </summary>
            public class User
            {
                public string ID { get; private set; }
                public string Name { get; private set; }
                public string Email { get; private set; }
                public string RoleID { get; private set; }
                public string Gruppe { get; private set; }

                /// <summary>
                /// Detects the provider from the connection string itself and queries "BEZ = login
                /// OR EMAIL = login" with both parameters bound to the same login value.
                /// </summary>
                public User(string userLogin, string connectUserDb)
                {
                    ID = "";
                    Name = "";
                    Email = "";
                    RoleID = "";
                    Gruppe = "";

                    // The provider decides the placeholder text; with "@" each parameter is named
                    // after its column, otherwise the bare placeholder is written and only the
                    // order of dbColumnList ties values to placeholders.
                    DataLayer.ProviderType dataProtocol = DataLayer.GetProviderType(connectUserDb);
                    string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, dataProtocol);
                    var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                    // Select Query
                    string sql = "SELECT ID";
                    sql += ", BEZ";
                    sql += ", EMAIL";
                    sql += ", RoleID";
                    sql += ", GRUPPE";
                    sql += " FROM Portal_Users";
                    sql += " WHERE (";
                    string columnName = DefTbl.BEZ;
                    // Named form, e.g. "BEZ=@BEZ"; the other branch writes only the placeholder,
                    // e.g. "BEZ=?" for a placeholder of "?".
                    if (sPlaceholder == "@")
                        sql += columnName + "=" + sPlaceholder + columnName;
                    else
                        sql += columnName + "=" + sPlaceholder;
                    // Parameters are appended in the same order as their placeholders appear in
                    // the SQL; keep the two in step when adding conditions.
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, userLogin, false));
                    columnName = UsersModel.Users.DefTbl.EMAIL;
                    if (sPlaceholder == "@")
                        sql += " OR " + columnName + "=" + sPlaceholder + columnName;
                    else
                        sql += " OR " + columnName + "=" + sPlaceholder;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, userLogin, false));
                    // Closes the bracket opened after WHERE so the two OR alternatives stay
                    // grouped if further AND conditions are ever added.
                    sql += ")";

                    System.Data.DataColumn[] dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                    // If more than one row matches (one user's name equal to another user's
                    // e-mail), the row chosen depends on DataLayer.GetDataRow.
                    DataRow dr = DataLayer.GetDataRow(sql, dbColumns, connectUserDb, dataProtocol);

                    if (dr != null)
                    {
                        ID = Format.ToString(dr["ID"]);
                        Name = Format.ToString(dr["BEZ"]);
                        Email = Format.ToString(dr["EMAIL"]);
                        RoleID = Format.ToString(dr["RoleID"]);
                        Gruppe = Format.ToString(dr["GRUPPE"]);
                    }
                }
            }

            /// <summary>
            /// Outcome of LoginIsValid; IsValid is true only when a row matched name or e-mail
            /// together with the encrypted password.
            /// </summary>
            public class LoginIsValidResult
            {
                public bool IsValid { get; set; }
                public string ErrorMessage { get; set; }
                public string UserID { get; set; }
                public string UserEmail { get; set; }
                public string UserAccountID { get; set; }
            }

            /// <summary>
            /// Outcome of AddUser: UserID is filled on success, ErrorMessage otherwise, and the
            /// other one stays "".
            /// </summary>
            public class AddUserResult
            {
                public string UserID { get; set; }
                public string ErrorMessage { get; set; }
            }

            /// <summary>
            /// Editable copy of one user row; FindUser fills it and Save writes it back. All
            /// backing fields start as "" or false, so no property is null unless a caller assigns
            /// null.
            /// </summary>
            public class Item
            {
                private string _id = "";
                private string _name = "";
                private string _email = "";
                private string _kennwort = "";
                private string _account = "";
                private string _gruppe = "";
                private string _roleID = "";
                private bool _authUser = false;
                private bool _webUser = false;
                private string _applicationName = "";
                private string _updatedBy = "";
                private string _updatedWhen = "";

                public string UserID
                {
                    get { return _id; }
                    set { _id = value; }
                }
                public string Name
                {
                    get { return _name; }
                    set { _name = value; }
                }
                public string Email
                {
                    get { return _email; }
                    set { _email = value; }
                }
                public string Kennwort
                {
                    get { return _kennwort; }
                    set { _kennwort = value; }
                }
                public string Account
                {
                    get { return _account; }
                    set { _account = value; }
                }
                public string Gruppe
                {
                    get { return _gruppe; }
                    set { _gruppe = value; }
                }
                /// <summary>
                /// Holds the RoleID column value; Save writes it only for non-Windows users.
                /// </summary>
                public string Role
                {
                    get { return _roleID; }
                    set { _roleID = value; }
                }
                /// <summary>
                /// Maps the AUTHUSER column ("1" true, any other text false when loaded by
                /// FindUser).
                /// </summary>
                public bool UserSystem
                {
                    get { return _authUser; }
                    set { _authUser = value; }
                }
                /// <summary>
                /// Maps the WEBUSER column, converted the same way as UserSystem.
                /// </summary>
                public bool UserWeb
                {
                    get { return _webUser; }
                    set { _webUser = value; }
                }
                /// <summary>
                /// Written to the ApplicationName column by Save for non-Windows users; FindUser
                /// does not read that column, so a loaded Item keeps "" here until set.
                /// </summary>
                public string UserApplicationName
                {
                    get { return _applicationName; }
                    set { _applicationName = value; }
                }
                public string UpdatedBy
                {
                    get { return _updatedBy; }
                    set { _updatedBy = value; }
                }
                public string UpdatedWhen
                {
                    get { return _updatedWhen; }
                    set { _updatedWhen = value; }
                }

                /// <summary>
                /// Sichert den Inhalt der geladenen Daten
                /// </summary>
                /// <returns></returns>
                public string Save(bool isWindowsUser, string benutzerID, string connectUserDb)
                {
                    // The provider is detected from connectUserDb itself. The other methods
                    // receive the provider from their caller.
                    string connectString = connectUserDb;
                    // Unlike the static methods, Save has no provider parameter, so the connection
                    // string alone has to identify the provider.
                    DataLayer.ProviderType dbProvider = DataLayer.GetProviderType(connectUserDb);

                    string id = _id;
                    bool isNew = false;
                    // An empty UserID marks a new record: a GUID becomes its key and the return
                    // value later switches to the new id.
                    if (id.Length == 0)
                    {
                        // Neuen Datensatz anlegen
                        id = FormatValue.NewGUID();
                        isNew = true;
                    }
                    else if (!isWindowsUser)
                    {
                        // E-Mail des vorhandenen Datensatzes wird nur bei Non-Windows-Usern abgefragt
                        string tmpEmail = UsersModel.Users.UserEmail(id, connectString, dbProvider);
                        string tmpName = UsersModel.Users.UserName(id, connectString, dbProvider);
                    }

                    // Boolean flags are stored as the text "1" or "0" in AUTHUSER and WEBUSER.
                    string authUser = "0";
                    if (_authUser) authUser = "1";
                    string webUser = "0";
                    if (_webUser) webUser = "1";

                    // Felder
                    string[] keyColumns = new string[] { DefTbl.ID };
                    // ID is the only key column; it receives the existing id or the new GUID.
                    string[] keyValues = new string[] { id };
                    // valueColumns and newValues are parallel arrays; the value at each index is
                    // written to the column at the same index.
                    string[] valueColumns = new string[] { DefTbl.BEZ, DefTbl.KENNWORT, DefTbl.EMAIL, DefTbl.ACCOUNT, DefTbl.GRUPPE, DefTbl.AUTHUSER, DefTbl.WEBUSER };
                    string[] newValues = new string[] { _name, _kennwort, _email, _account, _gruppe, authUser, webUser };

                    // For non-Windows users RoleID and ApplicationName are appended as two extra
                    // column/value pairs; Windows users keep whatever those columns already hold.
                    if (!isWindowsUser)
                    {
                        Array.Resize(ref valueColumns, valueColumns.Length + 1);
                        Array.Resize(ref newValues, newValues.Length + 1);
                        valueColumns[valueColumns.Length - 1] = DefTbl.RoleID;
                        newValues[newValues.Length - 1] = _roleID;

                        Array.Resize(ref valueColumns, valueColumns.Length + 1);
                        Array.Resize(ref newValues, newValues.Length + 1);
                        valueColumns[valueColumns.Length - 1] = "ApplicationName";
                        newValues[newValues.Length - 1] = _applicationName;
                    }

                    // The same UpdateRow call serves new and existing ids; benutzerID is passed as
                    // the user recorded for the change.
                    DataLayer.DbOperationResult result = DataLayer.UpdateRow(cTableName, keyColumns, keyValues, valueColumns, newValues, benutzerID, connectString, dbProvider, false, false);
                    // The return value means different things: for a new record, a non-empty id
                    // means success and "" means failure; for an existing record, "" means success
                    // and any text is the error message.
                    if (isNew)
                    {
                        if (result.ErrorMessage.Length == 0)
                        {
                            // Save war erfolgreich, neuer Datensatz
                            return id;
                        }
                        else
                        {
                            // Fehler in insert
                            return "";
                        }
                    }
                    else
                        return result.ErrorMessage;
                }

            }

            #endregion

            /// <summary>
            /// Gibt die E-Mail bzw. ID des Gastkontos zurück
            /// </summary>
            /// <param name="accountID"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="getId">Retourniert die ID anstelle der E-Mail</param>
            /// <param name="dbProvider"></param>
            /// <returns>E-Mail bzw. ID oder String.Empty falls keine Verbindung definiert ist</returns>
            public static string Gastkonto(string accountID, string connectUserDb, DataLayer.ProviderType dbProvider, bool getId = false)
            {
                // Benutzer ermitteln
                if (connectUserDb.Length > 0)
                {
                    string sPlaceHolder = DataLayer.GetParameterPlaceholder(connectUserDb, dbProvider);
                    var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                    string sColumnName = "EMAIL";
                    // The selected column name comes from two fixed literals only, so it can be
                    // placed into the SQL text directly.
                    if (getId)
                        sColumnName = "ID";

                    // Select Query
                    string sql = "SELECT " + sColumnName + " FROM Portal_Users";
                    // Role and LC filters are constants in the SQL text; only the account value is
                    // passed as a parameter.
                    sql += " WHERE RoleID='Guest'";
                    sql += " AND LC<>'J'";

                    string columnName = DefTbl.ACCOUNT;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, accountID, false));
                    if (sPlaceHolder == "@")
                        sql += " AND " + columnName + "=" + sPlaceHolder + columnName;
                    else
                        sql += " AND " + columnName + "=" + sPlaceHolder;

                    var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                    var result = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, dbProvider);
                    return result;
                }
                return string.Empty;
            }

            /// <summary>
            /// Prüft ob der User ein Gastkonto ist
            /// </summary>
            /// <param name="userLogin">Benutzername</param>
            /// <param name="connectUserDb"></param>
            /// <param name="dbProvider"></param>
            /// <returns>True falls ein Gastkonto bei einem Fehler ist das Ergebnis false</returns>
            public static bool IstGastkonto(string userLogin, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                bool result = false;
                // Benutzer ermitteln
                if (connectUserDb.Length > 0)
                {
                    string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, dbProvider);
                    var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                    // Select Query
                    string sql = "SELECT RoleID FROM Portal_Users";

                    string columnName = DefTbl.EMAIL;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, userLogin, false));
                    // The WHERE clause is "EMAIL = login OR BEZ = login" with no other condition,
                    // so no brackets are needed, and rows flagged LC 'J' are not excluded here.
                    if (sPlaceholder == "@")
                        sql += " WHERE " + columnName + "=" + sPlaceholder + columnName;
                    else
                        sql += " WHERE " + columnName + "=" + sPlaceholder;
                    columnName = DefTbl.BEZ;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, userLogin, false));
                    if (sPlaceholder == "@")
                        sql += " OR " + columnName + "=" + sPlaceholder + columnName;
                    else
                        sql += " OR " + columnName + "=" + sPlaceholder;

                    var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                    var RoleID = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, dbProvider);

                    if (RoleID.Length > 0 && RoleID == Rollen.Bezeichnung.Guest)
                    {
                        result = true;
                    }
                }
                return result;
            }



            /// <summary>
            /// Returns the BEZ of a SuperUser or SiteMaster in the given account (LC not 'J'), or
            /// "" when accountID or the connection string is empty or nothing matches.
            /// </summary>
            public static string FindTempUser(string accountID, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                // Benutzer ermitteln
                if (accountID.Length > 0 && connectUserDb.Length > 0)
                {
                    string sPlaceHolder = DataLayer.GetParameterPlaceholder(connectUserDb, dbProvider);
                    var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                    // Builds the constant list "('SuperUser','SiteMaster')" from the enum member
                    // names, so it matches the RoleID text that PortalRolesToList offers for those
                    // roles.
                    string vwRollen = "('" + Rollen.SecurityLevel.SuperUser.ToString() + "','" + Rollen.SecurityLevel.SiteMaster.ToString() + "')";

                    // Select Query
                    string sql = "SELECT " + DefTbl.BEZ;
                    sql += " FROM Portal_Users";
                    sql += " WHERE Portal_Users." + DefTbl.RoleID + " IN " + vwRollen;
                    sql += " AND Portal_Users.LC<>'J'";
                    string columnName = UsersModel.Users.DefTbl.ACCOUNT;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, accountID, false));
                    if (sPlaceHolder == "@")
                        sql += " AND Portal_Users." + columnName + "=" + sPlaceHolder + columnName;
                    else
                        sql += " AND Portal_Users." + columnName + "=" + sPlaceHolder;

                    var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                    var result = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, dbProvider);
                    return result;
                }
                return string.Empty;
            }

            /// <summary>
            /// Sucht einen Anwender in der Tabelle Portal_Users
            /// </summary>
            /// <param name="userId">BNTUserID</param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static Item FindUser(string userId, string userEmail, string connectUserDb, DataLayer.ProviderType pt)
            {
                // Anwender laden
                if (connectUserDb.Length == 0) return null;

                string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, pt);
                var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                // Select Query
                string sql = "SELECT ID";
                sql += ", BEZ";
                sql += ", EMAIL";
                sql += ", KENNWORT";
                sql += ", ACCOUNT";
                sql += ", GRUPPE";
                sql += ", RoleID";
                sql += ", AUTHUSER";
                sql += ", WEBUSER";
                sql += ", BENUTZER";
                sql += ", MDATUM";
                sql += " FROM Portal_Users";
                string columnName = DefTbl.ID;
                string columnValue = userId;
                if (userId.Length == 0)
                {
                    columnName = DefTbl.EMAIL;
                    columnValue = userEmail;
                }
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, columnValue, false));
                if (sPlaceholder == "@")
                    sql += " WHERE " + columnName + "=" + sPlaceholder + columnName;
                else
                    sql += " WHERE " + columnName + "=" + sPlaceholder;
                sql += " AND LC<>'J'";

                System.Data.DataColumn[] dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                var dr = DataLayer.GetDataRow(sql, dbColumns, connectUserDb, pt);

                if (dr != null)
                {
                    var item = new UsersModel.Users.Item();

                    var userID = Format.ToString(dr["ID"]);
                    item.UserID = userID;

                    item.Email = Format.ToString(dr["EMAIL"]);
                    item.Account = Format.ToString(dr["ACCOUNT"]);
                    item.Name = Format.ToString(dr["BEZ"]);
                    item.Kennwort = Format.ToString(dr["KENNWORT"]);
                    item.Gruppe = Format.ToString(dr["GRUPPE"]);
                    item.Role = Format.ToString(dr["RoleID"]);
                    // Only the exact text "1" sets the flag; "0", empty or any other value leaves
                    // it false.
                    if (Format.ToString(dr["AUTHUSER"]) == "1")
                    {
                        item.UserSystem = true;
                    }
                    else
                    {
                        item.UserSystem = false;
                    }
                    if (Format.ToString(dr["WEBUSER"]) == "1")
                    {
                        item.UserWeb = true;
                    }
                    else
                    {
                        item.UserWeb = false;
                    }
                    item.UpdatedBy = Format.ToString(dr["BENUTZER"]);
                    item.UpdatedWhen = Format.ToString(dr["MDATUM"]);
                    return item;
                }
                else
                    return null;
            }

            /// <summary>
            /// Sucht nach dem Namen eines existierenden Benutzers und gibt zurück ob der Benutzer vorhanden ist.
            /// </summary>
            /// <param name="UserName"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns>True falls der Benutzer gefunden wird andernfalls false</returns>
            public static bool FindUserByName(string userName, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByName(userName, "ID", connectUserDb, pt);
                if (result.Length == 0)
                    return false;
                else
                    return true;
            }

            /// <summary>
            /// Sucht nach der Email eines existierenden Benutzers
            /// </summary>
            /// <param name="eMail"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <param name="userId"></param>
            /// <returns></returns>
            public static bool IsExistingByEmail(string eMail, string connectUserDb, DataLayer.ProviderType pt, string userID = "")
            {
                return IsExisting(DefTbl.EMAIL, eMail, userID, connectUserDb, pt);
            }

            /// <summary>
            /// Sucht nach dem Namen eines existierenden Benutzers
            /// </summary>
            /// <param name="UserName"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <param name="userId"></param>
            /// <returns></returns>
            public static bool IsExistingByName(string userName, string connectUserDb, DataLayer.ProviderType pt, string userID = "")
            {
                return IsExisting(DefTbl.BEZ, userName, userID, connectUserDb, pt);
            }

            /// <summary>
            /// Returns true when the connection string is empty, so callers treat a missing
            /// connection as "already taken" and stop. Otherwise it selects LC for rows with
            /// spaltenName equal to spaltenWert and reports true only when the returned LC text is
            /// non-empty.
            /// </summary>
            private static bool IsExisting(string spaltenName, string spaltenWert, string userID, string connectUserDb, DataLayer.ProviderType pt)
            {
                // Benutzerdaten ermitteln

                if (connectUserDb.Length == 0)
                {
                    // Wenn die Verbindung nicht ermittelt werden kann wird erstmal ja retourniert und abgebrochen.
                    return true;
                }

                string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, pt);
                var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                // Select Query
                string sql = "SELECT LC FROM Portal_Users";
                // spaltenName is written into the SQL text as a column name; both callers pass
                // DefTbl constants.
                dbColumnList.Add(DataLayer.GetDataColumn(spaltenName, spaltenWert, false));
                if (sPlaceholder == "@")
                    sql += " WHERE " + spaltenName + "=" + sPlaceholder + spaltenName;
                else
                    sql += " WHERE " + spaltenName + "=" + sPlaceholder;
                // Example: editing user X whose e-mail is unchanged adds "AND ID<>X", so X's own
                // row does not report the e-mail as a duplicate.
                if (userID.Length > 0)
                {
                    // Im Falle von Änderungen muss der Datensatz ausgeschlossen werden damit er nicht als doppelt angezeigt wird.
                    string columnName = UsersModel.Users.DefTbl.ID;
                    dbColumnList.Add(DataLayer.GetDataColumn(columnName, userID, false));
                    if (sPlaceholder == "@")
                        sql += " AND " + columnName + "<>" + sPlaceholder + columnName;
                    else
                        sql += " AND " + columnName + "<>" + sPlaceholder;
                }

                System.Data.DataColumn[] dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                string result = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, pt);
                if (result.Length == 0)
                    return false;
                else
                    return true;
            }

            /// <summary>
            /// Prüft den Log in
            /// </summary>
            /// <param name="loginName">E-Mail oder Benutzername</param>
            /// <param name="passwordEncrypted">Verschlüsseltes Passwort</param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static LoginIsValidResult LoginIsValid(string loginName, string passwordEncrypted, string connectUserDb, DataLayer.ProviderType pt)
            {
                LoginIsValidResult result = new LoginIsValidResult();
                result.IsValid = false;
                result.ErrorMessage = "";
                result.UserID = "";
                result.UserEmail = "";
                result.UserAccountID = "";
                // Benutzerdaten ermitteln
                if (connectUserDb.Length == 0)
                {
                    result.ErrorMessage = "Verbindungsparameter nicht definiert.";
                    return result;
                }

                string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, pt);
                var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                // Select Query
                string sql = "SELECT ID";
                sql += ", EMAIL";
                sql += ", ACCOUNT";
                sql += " FROM Portal_Users";
                // The brackets are required: without them AND binds tighter than OR, and "EMAIL=x
                // OR BEZ=x AND KENNWORT=y" would accept any row whose e-mail matches, whatever the
                // password.
                sql += " WHERE (";
                string columnName = DefTbl.EMAIL;
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, loginName, false));
                if (sPlaceholder == "@")
                    sql += columnName + "=" + sPlaceholder + columnName;
                else
                    sql += columnName + "=" + sPlaceholder;
                columnName = DefTbl.BEZ;
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, loginName, false));
                if (sPlaceholder == "@")
                    sql += " OR " + columnName + "=" + sPlaceholder + columnName;
                else
                    sql += " OR " + columnName + "=" + sPlaceholder;
                sql += ")";
                columnName = DefTbl.KENNWORT;
                // The password parameter is added third, after EMAIL and BEZ, matching its
                // position in the SQL.
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, passwordEncrypted, false));
                if (sPlaceholder == "@")
                    sql += " AND " + columnName + "=" + sPlaceholder + columnName;
                else
                    sql += " AND " + columnName + "=" + sPlaceholder;
                sql += " AND LC<>'J'";

                System.Data.DataColumn[] dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                DataRow dr = DataLayer.GetDataRow(sql, dbColumns, connectUserDb, pt);
                if (dr != null)
                {
                    // BNTUserID ermitteln
                    result.IsValid = true;
                    result.UserID = Format.ToString(dr["ID"]);
                    result.UserEmail = Format.ToString(dr["EMAIL"]);
                    result.UserAccountID = Format.ToString(dr["ACCOUNT"]);
                }
                return result;
            }
            
            /// <summary>
            /// Benutzerpasswort ändern über LoginName (E-Mail) und gibt einen Fehler zurück
            /// </summary>
            /// <param name="userID"></param>
            /// <param name="newPassword"></param>
            /// <param name="userLogin"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="dbProvider">ProviderType</param>
            /// <returns></returns>
            public static string ChangePassword(string userID, string newPassword, string userLogin, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                if (connectUserDb.Length == 0) return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";

                // UserId returns "" for an unknown login or an empty connection string, which ends
                // in the error message below.
                if (userID.Length == 0)
                    userID = UserId(userLogin, connectUserDb, dbProvider);
                if (userID.Length == 0)
                    return "UserID konnte nicht ermittelt und Passwort kann nicht neu gesetzt werden.";
                else
                {
                    string errorMessage = ChangePassword(userID, newPassword, connectUserDb, dbProvider);
                    return errorMessage;
                }
            }

            /// <summary>
            /// Benutzerpasswort ändern über UserID und gibt einen Fehler zurück
            /// </summary>
            /// <param name="userID"></param>
            /// <param name="passwordNotEncrypted"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="dbProvider">ProviderType</param>
            /// <returns></returns>
            public static string ChangePassword(string userID, string passwordNotEncrypted, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                if (userID.Length == 0) return "User ID nicht bekannt.";

                string encPassword = Encryption.EncryptPassword(passwordNotEncrypted);

                // Felder
                var sColumnNames = new string[] { Users.DefTbl.ID }; // Benutzer ID
                var sColumnValues = new string[] { userID }; // Benutzer ID

                var sValueColumnnNames = new string[] { UsersModel.Users.DefTbl.KENNWORT };
                var sValueColumnnNewValues = new string[] { encPassword };
                DataLayer.DbOperationResult opResult = DataLayer.UpdateRow(UsersModel.Users.cTableName, sColumnNames, sColumnValues, sValueColumnnNames, sValueColumnnNewValues, "SYSTEM", connectUserDb, dbProvider, false, false);
                return opResult.ErrorMessage;
            }

            /// <summary>
            /// Benutzer anlegen
            /// </summary>
            /// <param name="name"></param>
            /// <param name="kennwortClearString"></param>
            /// <param name="email"></param>
            /// <param name="accountID"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <param name="userGruppe"></param>
            /// <param name="roleID"></param>
            /// <param name="bAuthUser"></param>
            /// <returns></returns>
            public static AddUserResult AddUser(string name,
                string kennwortClearString, string email, string accountID,
                string connectUserDb, DataLayer.ProviderType pt,
                string userGruppe = "",
                string roleID = "",
                bool bAuthUser = false)
            {
                AddUserResult result = new AddUserResult();
                result.UserID = "";
                result.ErrorMessage = "";

                if (connectUserDb.Length == 0) 
                {
                    result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
                    return result;
                }
                
                string id = FormatValue.NewGUID();

                
                // The clear password is encrypted here, so callers must not encrypt it first or
                // LoginIsValid will not match it later.
                string kennwort = Encryption.EncryptPassword(kennwortClearString);

                // An empty account becomes "Default", the same fallback GetUserNames uses, so such
                // users are listed under that account.
                if (accountID.Length == 0) accountID = "Default";

                // Datum
                System.DateTime zulDatum = System.DateTime.Today;
                string sdate = Format.Datum(zulDatum.ToString());

                // Gruppe
                if (userGruppe.Length == 0) userGruppe = Enums.AnwenderGruppe.User.ToString();

                // Rollen
                if (roleID.Length == 0) roleID = "-";
                // New users are always stored with WEBUSER "1"; AUTHUSER follows bAuthUser.
                string webAccess = "1";
                string authUser = "0";
                if (bAuthUser) authUser = "1";


                // Felder / Werte
                string[] keyColumnNames = new string[] { Users.DefTbl.ID }; // BNTUserID (ID)
                string[] keyColumnValues = new string[] { id }; // BNTUserID (ID)
                string[] columnNames = new string[] { Users.DefTbl.BEZ, Users.DefTbl.EMAIL, Users.DefTbl.KENNWORT, Users.DefTbl.GRUPPE, Users.DefTbl.ACCOUNT, Users.DefTbl.WEBUSER, Users.DefTbl.RoleID, Users.DefTbl.AUTHUSER };
                // Must stay index-aligned with columnNames above: BEZ gets name, EMAIL gets email,
                // and so on.
                string[] newValues = new string[] { name, email, kennwort, userGruppe, accountID, webAccess, roleID, authUser };

                // Speichern
                DataLayer.DbOperationResult opResult = DataLayer.UpdateRow(UsersModel.Users.cTableName, keyColumnNames, keyColumnValues, columnNames, newValues, "SYSTEM", connectUserDb, pt, false, false);
                if (opResult.ErrorMessage.Length > 0)
                {
                    result.ErrorMessage = opResult.ErrorMessage;
                }
                else
                {
                    result.UserID = id;
                }
                return result;
            }

            /// <summary>
            /// gibt die vorhandenen Portalrollen zurück.
            /// </summary>
            /// <param name="includeRolleAdmins">Gibt vor ob die Admin-Rollen retourniert oder entfernt werden sollen</param>
            /// <returns></returns>
            public static List<KeyValuePair<string, string>> PortalRolesToList(bool includeRolleAdmins)
            {
                var list = new List<KeyValuePair<string, string>>();
                // The empty key stands for "no role chosen".
                list.Add(new KeyValuePair<string, string>("", "..."));
                if (includeRolleAdmins)
                {
                    // Keys come from enum member names so the stored text matches what IsInRole
                    // checks against SecurityLevel.
                    list.Add(new KeyValuePair<string, string>(UsersModel.Rollen.SecurityLevel.Admins.ToString(), "Administrator"));
                }
                list.Add(new KeyValuePair<string, string>(UsersModel.Rollen.SecurityLevel.SiteMaster.ToString(), "SiteMaster"));
                list.Add(new KeyValuePair<string, string>(UsersModel.Rollen.SecurityLevel.SuperUser.ToString(), "SuperUser"));
                list.Add(new KeyValuePair<string, string>(UsersModel.Rollen.SecurityLevel.Guest.ToString(), "Gastkonto"));
                list.Add(new KeyValuePair<string, string>(UsersModel.Rollen.SecurityLevel.Caretaker.ToString(), "Hauswartung"));
                return list;
            }

            /// <summary>
            /// Gibt die User-Rolle über die UserID bzw. Login (E-Mail oder Anwendername) zurück
            /// </summary>
            /// <param name="userLogin"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserRole(string value, bool searchByUserName, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                if (connectUserDb.Length == 0) return "";

                string result = "";
                if (searchByUserName)
                    result = GetValueByName(value, DefTbl.RoleID, connectUserDb, dbProvider);
                else
                    result = GetValueByID(value, DefTbl.RoleID, connectUserDb, dbProvider);
                return result;
            }

            /// <summary>
            /// Datensatz lesen
            /// </summary>
            /// <param name="itemID"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            public static Item GetItem(string itemID, string connectUserDb, DataLayer.ProviderType pt)
            {
                if (connectUserDb.Length == 0) return null;

                var oItem = FindUser(itemID, "", connectUserDb, pt);
                return oItem;
            }

            /// <summary>
            /// Speichert den Datensatz
            /// </summary>
            /// <returns></returns>
            public static string SaveItem(string id, string userGruppe, string userEmail, string userRole, bool isAuthUser,
                string userLogin, string connectString, string connectUserDb, DataLayer.ProviderType pt)
            {
                if (connectUserDb.Length == 0) return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";

                string ret = "";

                Users.Item oUser = FindUser(id, "", connectUserDb, pt);
                if (oUser != null)
                {
                    // Passing id excludes the user's own row, so keeping the same e-mail is not
                    // reported as a duplicate; an empty connection string cannot reach here
                    // because it returns earlier.
                    if (IsExisting(DefTbl.EMAIL, userEmail, id, connectUserDb, pt))
                        return "Die E-Mail Adresse " + userEmail + " ist schon vergeben.";
                    else
                    {
                        oUser.Gruppe = userGruppe;
                        oUser.Email = userEmail;
                        oUser.Role = userRole;
                        oUser.UserSystem = isAuthUser;
                        // For an existing id Save returns "" on success, so any text here is an
                        // error and is returned to the caller.
                        ret = oUser.Save(false, userLogin, connectUserDb);
                        if (ret.Length > 0)
                        {
                            return ret;
                        }
                    }
                }
                else
                {
                    return "Der Datensatz konnte nicht gelesen werden. Aktion abgebrochen.";
                }

                ret = oUser.Save(false, userLogin, connectUserDb);
                return ret;
            }

            
            /// <summary>
            /// Retourniert eine DataTable mit allen Usern eines Accounts
            /// </summary>
            /// <param name="accountID"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="dbProvider"></param>
            /// <returns>DataTable. Falls keine Verbindung definiert ist wird ein Wert von null retourniert.</returns>
            public static DataTable GetUserNames(string accountID, string connectUserDb, DataLayer.ProviderType dbProvider)
            {
                // Benutzer ermitteln
                if (connectUserDb.Length > 0)
                {
                    string sPlaceHolder = DataLayer.GetParameterPlaceholder(connectUserDb, dbProvider);
                    var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                    // After this default accountID is never empty, so the WHERE branch below
                    // always runs.
                    if (accountID.Length == 0) accountID = "Default";

                    // Select Query
                    string sql = "SELECT " + DefTbl.ID;
                    sql += ", " + DefTbl.BEZ;
                    sql += ", " + DefTbl.EMAIL;
                    sql += " FROM Portal_Users";
                    if (accountID.Length > 0)
                    {
                        string columnName = Users.DefTbl.ACCOUNT;
                        dbColumnList.Add(DataLayer.GetDataColumn(columnName, accountID, false));
                        if (sPlaceHolder == "@")
                            sql += " WHERE Portal_Users." + columnName + "=" + sPlaceHolder + columnName;
                        else
                            sql += " WHERE Portal_Users." + columnName + "=" + sPlaceHolder;
                    }

                    var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                    var result = DataLayer.GetData(sql, dbColumns, connectUserDb, dbProvider);
                    return result;
                }
                else
                    return null;
            }

            /// <summary>
            /// Ermittelt die UserID über den Login (Emailadresse oder Benutzername)
            /// </summary>
            /// <param name="userLogin">Mail oder BEZ</param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserId(string userLogin, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByName(userLogin, DefTbl.ID, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt den Benutzernamen (BEZ) für die Emailadresse zurück
            /// </summary>
            /// <param name="userLogin"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserNameForEmail(string userLogin, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByName(userLogin, DefTbl.BEZ, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt die E-Mail (EMAIL) des Benutzers zurück
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserEmail(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByID(userId, DefTbl.EMAIL, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt den Benutzernamen (BEZ) des Benutzers zurück
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserName(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByID(userId, DefTbl.BEZ, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt das verschlüsselte Passwort des Benutzers zurück
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserPassword(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByID(userId, DefTbl.KENNWORT, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt die Gruppe (GRUPPE) des Benutzers zurück
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserGruppe(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByID(userId, DefTbl.GRUPPE, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt den Bereich ID (AREAID) des Benutzers zurück
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UserAreaID(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                var result = GetValueByID(userId, DefTbl.AREAID, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Returns one column of the row with this ID, skipping rows flagged LC 'J'.
            /// columnNameToRetrieve is placed into the SQL text unchanged; every caller in this
            /// class passes a DefTbl constant.
            /// </summary>
            private static string GetValueByID(string userId, string columnNameToRetrieve, string connectUserDb, DataLayer.ProviderType pt)
            {
                if (connectUserDb.Length == 0) return "";
                string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, pt);
                var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                // Select Query
                string sql = "SELECT " + columnNameToRetrieve + " FROM Portal_Users";
                string columnName = DefTbl.ID;
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, userId, false));
                if (sPlaceholder == "@")
                    sql += " WHERE " + columnName + "=" + sPlaceholder + columnName;
                else
                    sql += " WHERE " + columnName + "=" + sPlaceholder;
                sql += " AND LC<>'J'";

                var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                var result = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Gibt den Wert einer Spalte über die E-Mail oder den Benutzernamen zurück.
            /// </summary>
            /// <param name="name"></param>
            /// <param name="columnNameToRetrieve"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            private static string GetValueByName(string name, string columnNameToRetrieve, string connectUserDb, DataLayer.ProviderType pt)
            {
                if (connectUserDb.Length == 0) return "";
                string sPlaceholder = DataLayer.GetParameterPlaceholder(connectUserDb, pt);
                var dbColumnList = new List<DataLayer.GetDataColumnResult>();

                // Select Query
                string sql = "SELECT " + columnNameToRetrieve;
                sql += " FROM Portal_Users";
                sql += " WHERE (";
                string columnName = DefTbl.EMAIL;
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, name, false));
                if (sPlaceholder == "@")
                    sql += columnName + "=" + sPlaceholder + columnName;
                else
                    sql += columnName + "=" + sPlaceholder;
                columnName = DefTbl.BEZ;
                dbColumnList.Add(DataLayer.GetDataColumn(columnName, name, false));
                if (sPlaceholder == "@")
                    sql += " OR " + columnName + "=" + sPlaceholder + columnName;
                else
                    sql += " OR " + columnName + "=" + sPlaceholder;
                sql += ")";
                sql += " AND LC<>'J'";

                var dbColumns = DataLayer.CollectKeyColumns(dbColumnList);
                var result = DataLayer.GetSingleStringValue(sql, dbColumns, connectUserDb, pt);
                return result;
            }

            /// <summary>
            /// Ändert die Bereichs-ID eines Benutzerdatensatzes
            /// </summary>
            /// <param name="pUserID"></param>
            /// <param name="pAreaID"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            /// <returns></returns>
            public static string UpdateUserAreaID(string pUserID, string pAreaID, string connectUserDb, DataLayer.ProviderType pt)
            {
                if (connectUserDb.Length == 0) return "Datenbankverbindung konnte nicht korrekt ermittelt werden.";

                string sql = "UPDATE Portal_Users";
                // Null becomes "" and each single quote is doubled so the value stays one SQL
                // string literal, e.g. O'Hara becomes 'O''Hara'.
                sql += " SET AREAID='" + (pAreaID ?? "").Replace("'", "''") + "'";
                sql += " WHERE ID='" + (pUserID ?? "").Replace("'", "''") + "'";

                DataLayer.DbOperationResult opResult = DataLayer.ExecuteSqlCommand(sql, connectUserDb, pt);
                return opResult.ErrorMessage;
            }

            /// <summary>
            /// Aktualisiert LastLoginDate
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            public static void UpdateLastLoginDate(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                // Datenbankverbindung ermitteln
                if (connectUserDb.Length == 0) return;
                DataLayer.UpdateDate(UsersModel.Users.cTableName, DefTbl.ID, userId, DefTbl.LastLoginDate, DateTime.Now, connectUserDb, pt);  // Eintragen
            }

            /// <summary>
            /// Aktualisiert LastActivityDate
            /// </summary>
            /// <param name="userId"></param>
            /// <param name="connectUserDb"></param>
            /// <param name="pt"></param>
            public static void UpdateLastActivityDate(string userId, string connectUserDb, DataLayer.ProviderType pt)
            {
                // Datenbankverbindung ermitteln
                if (connectUserDb.Length == 0) return;
                DataLayer.UpdateDate(UsersModel.Users.cTableName, DefTbl.ID, userId, DefTbl.LastActivityDate, DateTime.Now, connectUserDb, pt); // Eintragen
            }


        }
    }
}
