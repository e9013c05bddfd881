/*
 * Describes the database tables the runtime works with and upgrades existing databases to that
 * layout. Primary keys per table come from a chain of name tests in GetKeyFieldsDef, with
 * TableWithStandardKey as fallback, and feed HasKeyFields, IsKeyField, GetKeyFields and
 * SetPrimaryKey. Column definitions for CREATE TABLE are built as comma-terminated SQL fragments
 * by DbTableColumnList and its module helpers, and DbTableGetColumnList appends the shared AREAID,
 * BENUTZER, MDATUM and LC columns. UpdateDb walks the modules in a fixed order, creating missing
 * tables from those lists or adding columns to existing ones, and stops at the first error text.
 * GetDataTable reads rows filtered on LC and locks the system-filled columns.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data.Odbc;

namespace gecko.runtime
{
    /// <summary>
    /// Holds only static members plus an empty constructor, so callers use it as a schema catalogue
    /// and never need an instance. Table names are plain strings throughout. The key lookup
    /// lowercases both sides, but the column lists, the upgrade steps and the LC exemption in
    /// GetDataTable compare names exactly. A table name must therefore be spelled with the same
    /// case in every one of those places.
    /// </summary>
    public class DataLayerSchema
    {
        /// <summary>
        /// One column of a table's primary key as GetKeyFieldsDef describes it. Instances exist
        /// only inside the arrays that method builds. Public callers see just the names, through
        /// GetKeyFields, while SetPrimaryKey also reads Type and Length to write its ALTER COLUMN
        /// statement.
        /// </summary>
        private class KeyFieldDef
        {
            /// <summary>
            /// Column name as it must appear in SQL. IsKeyField compares it case-insensitively.
            /// SetPrimaryKey inserts it verbatim into the ALTER statements and into the constraint
            /// name.
            /// </summary>
            internal string Name { get; set; }
            /// <summary>
            /// SQL type word; every definition built here uses either "VarChar" or "SmallInt".
            /// SetPrimaryKey appends a width in parentheses only when this reads varchar, in any
            /// case.
            /// </summary>
            internal string Type { get; set; }
            /// <summary>
            /// Character width used with VarChar; for example 40 becomes "VarChar (40)" in
            /// SetPrimaryKey. The SmallInt keys carry 0, which is never written into SQL because a
            /// width is only appended for VarChar.
            /// </summary>
            internal int Length { get; set; }
        }
        /// <summary>
        /// Returns the primary-key columns of a table, or null for a name it does not know. Tables
        /// with an individual key are tested first in one if/else chain. Only if none matches is
        /// the name looked up in TableWithStandardKey, which always yields a single ID column.
        /// strTableTyp matters only for Stamm. Each branch returns at once, so a name present both
        /// in the chain and in the list gets the chain's key.
        /// </summary>
        private static DataLayerSchema.KeyFieldDef[] GetKeyFieldsDef(string tableName, string strTableTyp = "")
        {
            // Lowercasing the input here and each literal below makes the lookup case-insensitive:
            // "RAUMZUGRIFF" and "raumzugriff" both reach the RaumZugriff branch. A null tableName
            // throws at this call before any branch is tested.
            tableName = tableName.ToLower();
            #region Tables with non-standard Key
            if (tableName == "ImportGVL".ToLower())
            {
                // Every branch follows the same pattern. It allocates the array with fresh
                // KeyFieldDef objects, because an array of a class type starts out holding nulls,
                // then fills Name, Type and Length slot by slot and returns. A new array is built
                // on every call, so callers may change it without affecting later lookups.
                // ImportGVL is keyed by GEBNR at width 20, the same width its column fragment
                // declares.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "GEBNR"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                return arrRC;
            }
            else if (tableName == "InventarZuteilung".ToLower())
            {
                // Five-column key in this order: AREAID, ANLAGE_ID, ZNR, GEBID, RAUM_ID. AREAID is
                // not part of the InventarZuteilung fragment in DbTableColumnListPortfolio. It
                // comes from the shared suffix that DbTableGetColumnList appends to every table,
                // so this key depends on that suffix being present.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[5] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "AREAID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ANLAGE_ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                arrRC[2].Name = "ZNR"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 3;
                arrRC[3].Name = "GEBID"; arrRC[3].Type = "VarChar"; arrRC[3].Length = 40;
                arrRC[4].Name = "RAUM_ID"; arrRC[4].Type = "VarChar"; arrRC[4].Length = 40;
                return arrRC;
            }
            else if (tableName == "Portal_Roles".ToLower())
            {
                // Single-column key RoleID of width 40. Because it has one column, this is the
                // kind of key SetPrimaryKey can turn into a clustered primary key on SQL Server.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "RoleID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                return arrRC;
            }
            else if (tableName == "Portal_UserRoles".ToLower())
            {
                // Composite key RoleID plus UserID, both width 40. Under this key the same UserID
                // may appear in several rows as long as RoleID differs. SetPrimaryKey refuses this
                // table because the key has more than one column.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "RoleID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "UserID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "Portal_UserAccounts".ToLower())
            {
                // Composite key ACCOUNT (width 20) plus UserID (width 40). Slot order is the order
                // in which GetKeyFields reports the names, so any caller that pairs key values by
                // position must put ACCOUNT first and UserID second.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ACCOUNT"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "UserID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "Settings".ToLower())
            {
                // Four-column key: ANWENDER at width 150, then REGISTER, SUBREGISTER and EINTRAG
                // at 20 each. ANWENDER has the same width, 150, as the BENUTZER column that
                // DbTableGetColumnList adds to every table.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[4] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ANWENDER"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 150;
                arrRC[1].Name = "REGISTER"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                arrRC[2].Name = "SUBREGISTER"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 20;
                arrRC[3].Name = "EINTRAG"; arrRC[3].Type = "VarChar"; arrRC[3].Length = 20;
                return arrRC;
            }
            else if (tableName == "Zugriff".ToLower() || tableName == "ZugriffBereich".ToLower() || tableName == "ZugriffDokument".ToLower())
            {
                // Three tables share this branch. UserID (width 40) is always the first key
                // column; only the name of the second column differs. The second slot is created
                // unnamed here and named in the nested test below, and its type and width are then
                // set once for all three cases.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "UserID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                // Worked example: "ZugriffDokument" fails this test, matches the next one and
                // yields UserID plus DOKGRUPPE. Plain "Zugriff" falls through to FUNKTION. Because
                // tableName was lowercased on entry, the literals here are lowercased as well.
                if (tableName == "ZugriffBereich".ToLower())
                {
                    arrRC[1].Name = "BEREICH";
                }
                else if (tableName == "ZugriffDokument".ToLower())
                {
                    arrRC[1].Name = "DOKGRUPPE";
                }
                else
                {
                    arrRC[1].Name = "FUNKTION";
                }
                // Shared by all three variants, so BEREICH, DOKGRUPPE and FUNKTION all get VarChar
                // width 20. Setting it once after the if/else keeps the three cases from
                // diverging.
                arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "MyInternCode".ToLower())
            {
                // Composite key GRUPPE plus ID, both width 20. The same ID may repeat under
                // different GRUPPE values.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "GRUPPE"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "RessortZugriff".ToLower())
            {
                // ID at width 20 and RESSOURCE at width 40, the same widths the RessortZugriff
                // fragment in DbTableColumnList declares. A width change in either place should be
                // repeated in the other so that the key and the table stay aligned.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "Bereich".ToLower() || tableName == "Mandant".ToLower())
            {
                // Bereich and Mandant share a key of MODUL plus ID, both width 20. Because the two
                // names share one branch, giving one of them a different key needs its own else-if
                // placed before this one.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "MODUL"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "Stamm".ToLower())
            {
                // Only for Stamm does the second argument matter. Unlike the table name, it is
                // compared exactly and case-sensitively. "K", "Z" or "C" select the three-column
                // key; any other value, including the empty default and lowercase "k", selects the
                // two-column one. IsKeyField and SetPrimaryKey never pass a type, so for them
                // Stamm always has the two-column key.
                if(strTableTyp=="K" || strTableTyp=="Z" || strTableTyp=="C")
                {
                    // TYP (width 1), ID (20) and BEREICH (20). For these three type codes, rows
                    // with equal TYP and ID are told apart by BEREICH.
                    DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                    arrRC[0].Name = "TYP"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 1;
                    arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                    arrRC[2].Name = "BEREICH"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 20;
                    return arrRC;
                }
                else
                {
                    // Default Stamm key, TYP (1) plus ID (20), used for every type code other than
                    // K, Z and C.
                    DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                    arrRC[0].Name = "TYP"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 1;
                    arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                    return arrRC;
                }
            }
            else if (tableName == "StammJahr".ToLower())
            {
                // Key JAHR (width 4), TYP (1), ID (20): the Stamm default key preceded by a
                // four-character JAHR column.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "JAHR"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 4;
                arrRC[1].Name = "TYP"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 1;
                arrRC[2].Name = "ID"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 20;
                return arrRC;
            }
            else if (tableName == "StammMonat".ToLower() || tableName == "StammWoche".ToLower())
            {
                // StammMonat and StammWoche share JAHR (4), MONAT (2), TYP (1) and ID (20). MONAT
                // holds at most two characters.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[4] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "JAHR"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 4;
                arrRC[1].Name = "MONAT"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 2;
                arrRC[2].Name = "TYP"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 1;
                arrRC[3].Name = "ID"; arrRC[3].Type = "VarChar"; arrRC[3].Length = 20;
                return arrRC;
            }
            else if (tableName == "SollStdDt".ToLower())
            {
                // ID (20) plus DATUM. DATUM is a VarChar of width 10 rather than a date type, as
                // are most DATUM columns in the column lists.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "DATUM"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 10;
                return arrRC;
            }
            else if (tableName == "AdrGruppe".ToLower())
            {
                // ID plus ADRESSE_ID, both width 40. One ID value can pair with many ADRESSE_ID
                // values.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "ADRESSE_ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "AdrKontakt".ToLower())
            {
                // ID and ID2 at 40 each, plus GRUPPE of only two characters. Because GRUPPE is
                // part of the key, the same ID pair may appear once per GRUPPE value.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "ID2"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                arrRC[2].Name = "GRUPPE"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 2;
                return arrRC;
            }
            else if (tableName == "Anstoss".ToLower())
            {
                // ID and ID2 at width 20 each, matching the Anstoss fragment in
                // DbTableColumnListPortfolio.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID2"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "Besitzer".ToLower())
            {
                // ID (20), ID2 (40) and GULTIGBIS (10). With GULTIGBIS in the key, the same ID
                // pair may appear again with a different GULTIGBIS value. The Besitzer column list
                // declares the same three widths.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID2"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                arrRC[2].Name = "GULTIGBIS"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 10;
                return arrRC;
            }
            else if (tableName == "Projekt".ToLower())
            {
                // ID (20) plus ZNR (2). Every Proj* table that carries both PROJEKT and ZNR
                // declares them with these same widths, 20 and 2.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ZNR"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 2;
                return arrRC;
            }
            else if (tableName == "ProjSatz".ToLower())
            {
                // PROJEKT plus RESSOURCE, both width 20, as in the ProjSatz fragment.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "PROJEKT"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "RaumGroups".ToLower() || tableName == "RaumRelation".ToLower())
            {
                // RaumGroups and RaumRelation have identical keys, TOP_ID plus RAUM_ID at width
                // 20. DbTableColumnListReservationen likewise builds one fragment for both names.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "TOP_ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "RAUM_ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "RaumMaterialRel".ToLower())
            {
                // RAUM_ID plus MATERIAL_ID, width 20 each. These two columns make up the whole
                // RaumMaterialRel fragment, so apart from the shared suffix every column of that
                // table is a key column.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "RAUM_ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "MATERIAL_ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "RaumZugriff".ToLower())
            {
                // GRUPPE (20), ID (20) and USER_ID (40). These are the three columns of the
                // RaumZugriff fragment, so, as with RaumMaterialRel, every table-specific column
                // is part of the key.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "GRUPPE"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                arrRC[2].Name = "USER_ID"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 40;
                return arrRC;
            }
            else if (tableName == "JumboBereich".ToLower())
            {
                // BEREICH (20) plus RESSOURCE at width 150, wider than the RESSOURCE key columns
                // of the other tables here.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "BEREICH"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 150;
                return arrRC;
            }
            else if (tableName == "JumboZugriff".ToLower() || tableName == "QmsPenZugriff".ToLower())
            {
                // JumboZugriff and QmsPenZugriff share a key of ID and RESSOURCE, both width 150.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 150;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 150;
                return arrRC;
            }
            else if (tableName == "FibuBuchung".ToLower())
            {
                // ID (40) plus AREAID (20). AREAID has the width of the shared suffix column that
                // DbTableGetColumnList appends to every table.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "AREAID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "Faktura".ToLower() || tableName == "Buchung".ToLower())
            {
                // Faktura and Buchung: MODUL (20), TYP (1), ID (40). With TYP in the key, one ID
                // may occur once per type code within a module.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "MODUL"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "TYP"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 1;
                arrRC[2].Name = "ID"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 40;
                return arrRC;
            }
            else if (tableName == "BuchRechnung".ToLower())
            {
                // MODUL (20) plus ID (40): the Faktura/Buchung key without TYP.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "MODUL"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "GebTeileKategorie".ToLower())
            {
                // Single ID key of width 20, although GebTeileKategorie also has a BKPNR column.
                // The fragment in DbTableColumnListPortfolio declares ID VarChar(20) to match.
                // With one column, SetPrimaryKey can apply this key.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                return arrRC;
            }
            else if (tableName == "SollStd".ToLower())
            {
                // ID (20) plus JAHR (4), allowing one row per combination of ID and JAHR.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "JAHR"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 4;
                return arrRC;
            }
            else if (tableName == "StdZugriff".ToLower())
            {
                // ID plus RESSOURCE, both width 20. RessortZugriff uses the same column names but
                // RESSOURCE width 40, which is why the two tables have separate branches.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                return arrRC;
            }
            else if (tableName == "StdJahresWerte".ToLower())
            {
                // RESSOURCE (20), JAHR (4) and BUCHCODE (3).
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "RESSOURCE"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "JAHR"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 4;
                arrRC[2].Name = "BUCHCODE"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 3;
                return arrRC;
            }
            else if (tableName == "StdSatz".ToLower())
            {
                // JAHR (4), RESSOURCE (20), BEREICH (20), AUFTRAG (20). Because the key has four
                // columns, SetPrimaryKey reports that this table has no unique key.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[4] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "JAHR"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 4;
                arrRC[1].Name = "RESSOURCE"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 20;
                arrRC[2].Name = "BEREICH"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 20;
                arrRC[3].Name = "AUFTRAG"; arrRC[3].Type = "VarChar"; arrRC[3].Length = 20;
                return arrRC;
            }
            else if (tableName == "KeyInhaber".ToLower())
            {
                // Single ID key of width 40. KeyInhaber is not in TableWithStandardKey, yet the
                // result equals what that list gives a table in its default-width group.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                return arrRC;
            }
            else if (tableName == "Org_Mitglieder".ToLower())
            {
                // ORGAN (20), PERSON (40), ROLLE (20). The same PERSON may appear under one ORGAN
                // with several ROLLE values.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ORGAN"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 20;
                arrRC[1].Name = "PERSON"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                arrRC[2].Name = "ROLLE"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 20;
                return arrRC;
            }
            else if (tableName == "VorsPerson".ToLower() || tableName == "VorsAHV".ToLower())
            {
                // VorsPerson and VorsAHV share ID (40) plus TYP (1).
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "TYP"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 1;
                return arrRC;
            }
            else if (tableName == "VorsPersonVariante".ToLower())
            {
                // Person_ID and RelatedPerson_ID, width 40 each. The mixed-case names do not
                // matter to IsKeyField, which compares uppercase forms.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "Person_ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "RelatedPerson_ID"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 40;
                return arrRC;
            }
            else if (tableName == "VorsKinder".ToLower())
            {
                // PERSON (40) plus VORNAME (30). Rows of one PERSON are told apart by the VORNAME
                // text, so two rows with equal PERSON and VORNAME would collide under this key.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[2] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "PERSON"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "VORNAME"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 30;
                return arrRC;
            }
            else if (tableName == "VorsBudget".ToLower())
            {
                // Single key PERSON (40), allowing one row per PERSON value.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "PERSON"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                return arrRC;
            }
            else if (tableName == "VorsAnlage".ToLower() || tableName == "VorsLeistung".ToLower())
            {
                // VorsAnlage and VorsLeistung are keyed by ID at width 40, the same result the
                // standard list gives its default-width tables.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                return arrRC;
            }
            else if (tableName == "VorsLohn".ToLower())
            {
                // PERSON (40), TYP (1) and BEGINN (10).
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[3] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "PERSON"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "TYP"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 1;
                arrRC[2].Name = "BEGINN"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 10;
                return arrRC;
            }
            else if (tableName == "VorsAHV_Skala44".ToLower())
            {
                // The only numeric Vors key: ID is SmallInt and Length stays 0, so SetPrimaryKey
                // writes the bare type "SmallInt" with no width. VorsAHV_Skala44 is also the one
                // table GetDataTable reads without the LC filter.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ID"; arrRC[0].Type = "SmallInt"; arrRC[0].Length = 0;
                return arrRC;
            }
            else if (tableName == "VorsAHV_IK".ToLower())
            {
                // PERSON (40), TYP (1), JAHR (4), KASSE (20).
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[4] { new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef(), new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "PERSON"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                arrRC[1].Name = "TYP"; arrRC[1].Type = "VarChar"; arrRC[1].Length = 1;
                arrRC[2].Name = "JAHR"; arrRC[2].Type = "VarChar"; arrRC[2].Length = 4;
                arrRC[3].Name = "KASSE"; arrRC[3].Type = "VarChar"; arrRC[3].Length = 20;
                return arrRC;
            }
            else if (tableName == "Portal_Announcements".ToLower() || tableName == "Portal_Contacts".ToLower() || tableName == "Portal_Documents".ToLower()
                || tableName == "Portal_Links".ToLower() || tableName == "Portal_Events".ToLower()
                || tableName == "Portal_EventMembers".ToLower() || tableName == "Portal_EventContacts".ToLower() || tableName == "Portal_Toc".ToLower())
            {
                // Eight portal tables share a single ItemID key of width 40. Each of their column
                // fragments in DbTableColumnListEvents and DbTableColumnListCMS starts with ItemID
                // VarChar(40).
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ItemID"; arrRC[0].Type = "VarChar"; arrRC[0].Length = 40;
                return arrRC;
            }
            else if (tableName == "Portal_HtmlText".ToLower() || tableName == "Portal_Images".ToLower())
            {
                // Portal_HtmlText and Portal_Images are keyed by a numeric ModuleID. Their
                // fragments declare ModuleID through MapDataType with FieldType.Int16, and
                // SetPrimaryKey writes the type as SmallInt.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "ModuleID"; arrRC[0].Type = "SmallInt"; arrRC[0].Length = 0;
                return arrRC;
            }
            else if (tableName == "Portal_XmlXsl".ToLower())
            {
                // Portal_XmlXsl uses MODUL_ID, not ModuleID, as its SmallInt key. IsKeyField
                // ignores case but not underscores, so the two spellings name different columns.
                DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                arrRC[0].Name = "MODUL_ID"; arrRC[0].Type = "SmallInt"; arrRC[0].Length = 0;
                return arrRC;
            }

            #endregion
            #region Tables with standard Key
            // Fallback for every name not handled above: a linear scan of TableWithStandardKey.
            // Each entry is lowercased before the comparison, so the list itself may use any
            // casing. A table added both to the list and to the branch chain keeps the chain's
            // key.
            for (int x=0; x< TableWithStandardKey.Length; x++)
            {
                if (tableName == TableWithStandardKey[x].ToLower())
                {
                    // The standard key is always one column named ID of type VarChar; only its
                    // width depends on the table.
                    DataLayerSchema.KeyFieldDef[] arrRC = new DataLayerSchema.KeyFieldDef[1] { new DataLayerSchema.KeyFieldDef() };
                    arrRC[0].Name = "ID"; arrRC[0].Type = "VarChar";
                    // Width 20 for these ten tables. Wherever this file builds their column lists
                    // (Raum, Tarif, Parzelle and others), ID is declared VarChar(20) too, so the
                    // key width follows the table layout.
                    if (tableName == "Portal_Accounts".ToLower() || tableName == "Parzelle".ToLower() || tableName == "Tarif".ToLower()
                        || tableName == "GebKlasse".ToLower() || tableName == "Raum".ToLower() || tableName == "RaumMaterial".ToLower()
                        || tableName == "RaumLeistung".ToLower() || tableName == "Org_Organe".ToLower() || tableName == "Org_Rollen".ToLower()
                        || tableName == "VertragArt".ToLower())
                    {
                        arrRC[0].Length = 20;
                    }
                    else if (tableName == "Portal_Areas".ToLower())
                    {
                        // Portal_Areas is the one standard table with width 150.
                        arrRC[0].Length = 150;
                    }
                    else
                    {
                        // Every other standard table gets width 40, the width most ID columns in
                        // the column lists use. Example: "ProjTermin" is not in the branch chain,
                        // is found in the list, belongs to neither width group, and so yields ID
                        // VarChar with width 40.
                        arrRC[0].Length = 40;
                    }
                    return arrRC;
                }
            }
            #endregion
            // Unknown table: null. GetKeyFields passes the null on, HasKeyFields and IsKeyField
            // turn it into false, and SetPrimaryKey reports that no key is defined.
            return null;
        }
        /// <summary>
        /// Names of the three columns the system fills itself. Calling ToString on a member returns
        /// its exact name, so BENUTZER, MDATUM and LC also serve as the SQL column names in
        /// AddDefaultValues, GetDataTable and the LC argument passed to DbTableExists. Renaming a
        /// member renames those columns everywhere.
        /// </summary>
        internal enum ColumnGesperrt { BENUTZER=0, MDATUM, LC }
        /// <summary>
        /// True when a column belongs to the system-filled set; GetDataTable uses this to mark such
        /// columns read-only. The input is uppercased, so "mdatum" matches as well as "MDATUM".
        /// </summary>
        internal static bool IsDataColumnGesperrt(string columnName)
        {
            // An empty name cannot match and returns false without any comparison. A null name is
            // not accepted, because reading its Length throws.
            if(columnName.Length!=0)
            {
                if (columnName.ToUpper() == DataLayerSchema.ColumnGesperrt.LC.ToString()) // Datensatz gelöscht markiert
                {
                    return true;
                }
                if (columnName.ToUpper() == DataLayerSchema.ColumnGesperrt.BENUTZER.ToString()) // angemeldeter Benutzer
                {
                    return true;
                }
                if (columnName.ToUpper() == DataLayerSchema.ColumnGesperrt.MDATUM.ToString()) // aktuelles Datum
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Default value for a column given by name. The name is matched case-insensitively against
        /// the enum names and handed to the enum overload, so both overloads produce the same
        /// values. userLogin matters only for BENUTZER.
        /// </summary>
        internal static string GetDefaultValue(string colName, string userLogin="")
        {
            if (colName.ToUpper() == DataLayerSchema.ColumnGesperrt.BENUTZER.ToString()) // angemeldeter Benutzer
            {
                return GetDefaultValue(DataLayerSchema.ColumnGesperrt.BENUTZER, userLogin);
            }
            if (colName.ToUpper() == DataLayerSchema.ColumnGesperrt.MDATUM.ToString()) // aktuelles Datum
            {
                return GetDefaultValue(DataLayerSchema.ColumnGesperrt.MDATUM);
            }
            if (colName.ToUpper() == DataLayerSchema.ColumnGesperrt.LC.ToString()) // Datensatz gelöscht markiert
            {
                return GetDefaultValue(DataLayerSchema.ColumnGesperrt.LC);
            }
            // A column outside the system set gets the placeholder "-", the same value the enum
            // overload returns for a member it does not handle.
            return "-";
        }
        /// <summary>
        /// Produces the value written into a system column: the login for BENUTZER, the result of
        /// DataLayer.GetCurrentDate for MDATUM, and "N" for LC.
        /// </summary>
        internal static string GetDefaultValue(DataLayerSchema.ColumnGesperrt colName, string userLogin="")
        {
            if (colName == DataLayerSchema.ColumnGesperrt.BENUTZER) // angemeldeter Benutzer
            {
                // Returned exactly as passed in, without any check or trimming.
                return userLogin;
            }
            if (colName == DataLayerSchema.ColumnGesperrt.MDATUM) // aktuelles Datum
            {
                // Computed on every call, so two calls may return different values if the date
                // changes between them.
                return DataLayer.GetCurrentDate();
            }
            if (colName == DataLayerSchema.ColumnGesperrt.LC) // Datensatz gelöscht markiert
            {
                // "N" differs from 'J', so a row with this default passes the LC<>'J' filter that
                // GetDataTable applies when deletedItems is false, and is excluded when
                // deletedItems is true.
                return "N";
            }
            return "-";
        }
        /// <summary>
        /// Returns the given column array extended by two columns, built by
        /// DataLayer.CreateDataColumn: BENUTZER holding the login and MDATUM holding the current
        /// date. LC is not added here. The caller must use the returned array: the parameter is
        /// reassigned only inside this method, so the caller's own array keeps its old length.
        /// </summary>
        internal static DataColumn[] AddDefaultValues(DataColumn[] dataColumn, string userLogin)
        {
            // A null array passes through as null instead of being resized.
            if (dataColumn == null)
            {
                return dataColumn;
            }
            // Array.Resize allocates a new array two slots longer and copies the existing entries
            // into it. Example: three columns in, five out, with the new columns at indices 3 and
            // 4.
            Array.Resize(ref dataColumn, dataColumn.Length + 2);
            // Length - 2 is the first of the two new slots; in the example above, index 3 receives
            // BENUTZER.
            dataColumn[dataColumn.Length - 2] = DataLayer.CreateDataColumn(DataLayerSchema.ColumnGesperrt.BENUTZER.ToString(), DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.BENUTZER, userLogin), false);
            // Length - 1 is the last slot, index 4 in the example, and receives MDATUM. Both calls
            // pass false as the third argument of CreateDataColumn.
            dataColumn[dataColumn.Length - 1] = DataLayer.CreateDataColumn(DataLayerSchema.ColumnGesperrt.MDATUM.ToString(), DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.MDATUM), false);
            return dataColumn;
        }
        /// <summary>
        /// Public wrapper around DataLayer.MapDataType that only reorders the arguments, taking the
        /// field type first and the provider second. fieldSize defaults to 1. Among the column
        /// lists, only the Text column BEURTEILUNG of Projekt passes a size, 3000.
        /// </summary>
        public static string MapDataType(DataLayer.FieldType fieldType, DataLayer.ProviderType dbProvider, int fieldSize = 1)
        {
            string strRC = DataLayer.MapDataType(dbProvider, fieldType, fieldSize);
            return strRC;
        }
        /// <summary>
        /// Names of the content columns that GetDataTable strips from query results. Columns with
        /// other names, such as BILD_CONTENT, DOC_CONTENT or FILE_CONTENT, are not in this list and
        /// stay in the table.
        /// </summary>
        private static string[] GetColumnsContent()
        {
            string[] strRC = { "CONTENT", "CONTENTSIZE", "CONTENTTYPE" };
            return strRC;
        }
        /// <summary>
        /// True when a key definition exists for the table. Every definition has a non-empty first
        /// name, so in practice any non-null result gives true and an unknown table gives false.
        /// strTableTyp is passed through so that Stamm can resolve to its three-column key.
        /// </summary>
        public static bool HasKeyFields(string tableName, string strTableTyp="")
        {
            string[] keyFields = GetKeyFields(tableName, strTableTyp);
            if (keyFields != null)
            {
                if (keyFields[0].Length == 0)
                {
                    return false;
                }
                return true;
            }
            return false;
        }
        /// <summary>
        /// Case-insensitive test of whether columnName is one of the table's key columns. No table
        /// type is passed, so Stamm is checked against TYP and ID only, and BEREICH counts as a
        /// non-key column there.
        /// </summary>
        public static bool IsKeyField(string tableName, string columnName)
        {
            string[] keyFields = GetKeyFields(tableName);
            if (keyFields != null)
            {
                // Linear scan comparing uppercased names. Example: IsKeyField("Portal_UserRoles",
                // "userid") finds "UserID" in slot 1 and returns true. A table with no key
                // definition returns false for every column.
                for(int x=0;x< keyFields.Length; x++)
                {
                    if(keyFields[x].ToUpper()==columnName.ToUpper())
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Projects the key definitions onto their names, keeping their order, and returns null
        /// when the table is unknown. Example: "Settings" gives ANWENDER, REGISTER, SUBREGISTER,
        /// EINTRAG.
        /// </summary>
        public static string[] GetKeyFields(string tableName, string strTableTyp="")
        {
            KeyFieldDef[] arrRC = DataLayerSchema.GetKeyFieldsDef(tableName, strTableTyp);
            if (arrRC != null)
            {
                // A new string array of the same length as the definitions, so the caller receives
                // names only and cannot reach the types or widths.
                string[] arrRC2 = new string[arrRC.Length];
                for (var x=0; x<arrRC.Length; x++)
                {
                    arrRC2[x] = arrRC[x].Name;
                }
                return arrRC2;
            }
            return null;
        }
        /// <summary>
        /// Reads one table into a DataTable. It builds a SELECT from the arguments, runs it, locks
        /// the system columns and drops the content columns. sqlWhereClause and sqlOrderBy are
        /// inserted as given, after the keywords WHERE and ORDER BY, so callers pass only the
        /// expressions. Returns null when no table was produced.
        /// </summary>
        public static DataTable GetDataTable(string tableName, string connectString, bool deletedItems = false, string sqlWhereClause = "", string sqlOrderBy = "", int setTopX = 500, DataLayer.ProviderType pt = DataLayer.ProviderType.None)
        {
            // None means the caller did not name a provider, so it is derived from the connection
            // string; passing a provider skips that step.
            if (pt == DataLayer.ProviderType.None)
            {
                pt = DataLayer.GetProviderType(connectString);
            }
            // Keyword placed before the LC condition. It stays " WHERE " while the statement has
            // no caller filter, and becomes " AND " once the caller's clause has been written.
            string strContinue = " WHERE ";
            string strSql;
            // The row limit applies only when there is no caller filter and setTopX is not 0. With
            // the defaults, at most 500 rows come back; passing setTopX as 0, or any where clause,
            // lifts the limit.
            if (sqlWhereClause.Length == 0 && setTopX != 0)
            {
                // Oracle has no TOP keyword, so the limit is written as a ROWNUM condition instead
                // of in the select list.
                if (pt == DataLayer.ProviderType.Oracle)
                {
                    strSql = "SELECT * FROM " + tableName;
                    strSql = strSql + " WHERE ROWNUM <= " + setTopX.ToString();
                }
                else
                {
                    // Example with the defaults on SQL Server for table Raum: "SELECT TOP 500 *
                    // FROM Raum", to which the LC condition is then added after WHERE.
                    strSql = "SELECT TOP " + setTopX.ToString() + " * FROM " + tableName;
                }
            }
            else
            {
                // This branch has no row limit. Example: the where clause "GRUPPE='A'" gives
                // "SELECT * FROM Raum WHERE GRUPPE='A'", and the LC condition is then joined with
                // AND.
                strSql = "SELECT * FROM " + tableName;
                if (sqlWhereClause.Length != 0)
                {
                    strSql = strSql + " WHERE " + sqlWhereClause;
                    strContinue = " AND ";
                }
            }
            // VorsAHV_Skala44 is read without the LC filter. The test is exact and case-sensitive,
            // unlike the key lookup, so the exemption applies only when the name is passed with
            // exactly this spelling.
            if (tableName != "VorsAHV_Skala44") // non standard
            {
                if (deletedItems)
                {
                    // Deleted view: only rows whose LC is 'J'.
                    strSql = strSql + strContinue + "LC='J'";
                }
                else
                {
                    // Normal view: rows whose LC differs from 'J', which includes the "N" that
                    // GetDefaultValue supplies. Under SQL comparison rules, a row whose LC is NULL
                    // satisfies neither this condition nor LC='J'.
                    strSql = strSql + strContinue + "LC<>'J'";
                }
            }
            // ORDER BY goes last, after the LC condition. Full example for Raum with no where
            // clause, order "BEZ", on SQL Server: "SELECT TOP 500 * FROM Raum WHERE LC<>'J' ORDER
            // BY BEZ".
            if (sqlOrderBy.Length != 0)
            {
                strSql = strSql + " ORDER BY " + sqlOrderBy;
            }
            // Preset to no error and no table, so the check below finds nothing to post-process
            // when no query is run.
            var dr1 = new DataLayer.GetDataResult();
            dr1.ErrorMessage = "";
            dr1.Table = null;
            // Only the SqlServer provider runs the query, through DataLayerSqlClient.GetData with
            // no parameters. For any other provider the preset result remains and the method
            // returns null.
            if (pt == DataLayer.ProviderType.SqlServer)
            {
                dr1 = DataLayerSqlClient.GetData(strSql, null, connectString);
            }
            // Post-processing requires both an empty error text and a table. After an error, the
            // table is returned exactly as GetData left it.
            if (dr1.ErrorMessage.Length == 0 && dr1.Table != null)
            {
                // BENUTZER, MDATUM and LC become read-only, so DataColumn raises an exception if
                // code or a bound editor tries to change them in existing rows. GetDefaultValue
                // supplies values for exactly these three names.
                foreach (DataColumn dc1 in dr1.Table.Columns)
                {
                    if (DataLayerSchema.IsDataColumnGesperrt(dc1.ColumnName))
                    {
                        dc1.ReadOnly = true;
                    }
                }
                // entferne Content-Column
                string[] arrColumnContent = DataLayerSchema.GetColumnsContent();
                // Each content column is removed only if it is present: IndexOf returns -1 for a
                // missing name, and DataColumnCollection.Remove throws for one. Tables such as
                // Raum or Portal_Documents lose CONTENT, CONTENTSIZE and CONTENTTYPE; Journal has
                // none of them and is unchanged.
                foreach (string colName in arrColumnContent)
                {
                    if (dr1.Table.Columns.IndexOf(colName) != -1)
                    {
                        dr1.Table.Columns.Remove(colName);
                    }
                }
                // AcceptChanges sets every row to Unchanged after the column edits, so change
                // tracking starts from the loaded state.
                dr1.Table.AcceptChanges();
            }
            // Null when no query ran or the query produced no table, so callers must check before
            // use.
            return dr1.Table;
        }
        /// <summary>
        /// Makes the single-column key from GetKeyFieldsDef the clustered primary key of a SQL
        /// Server table. Returns an empty string on success, and otherwise either a German message
        /// or the database error text. Composite keys, unknown tables and other providers are
        /// reported, not applied.
        /// </summary>
        public static string SetPrimaryKey(string tableName, string connectString)
        {
            // Both inputs are checked for length before any lookup. An empty value returns a
            // message; a null value throws when its Length is read.
            if (connectString.Length == 0)
            {
                return "ConnectString nicht definiert.";
            }
            if (tableName.Length == 0)
            {
                return "Table Name nicht definiert.";
            }
            // Starting message for a table without a key definition. It is replaced step by step
            // as checks pass, so the last check that fails determines the text returned.
            string strRC = "Für die Tabelle " + tableName + " ist kein Schlüssel definiert.";
            // No table type is passed, so Stamm resolves to its two-column key and is refused
            // below.
            var keyDef = DataLayerSchema.GetKeyFieldsDef(tableName);
            if (keyDef != null)
            {
                strRC = "Die Tabelle " + tableName + " enthält keinen eindeutigen Schlüssel.";
                // Only one-column keys qualify. Example: Portal_UserRoles has RoleID and UserID,
                // so the message about a missing unique key is returned and the database is not
                // touched.
                if (keyDef.Length == 1)
                {
                    string colName = keyDef[0].Name;
                    if (colName.Length != 0)
                    {
                        string colType = keyDef[0].Type;
                        // VarChar needs its width in the ALTER COLUMN; for Raum this gives
                        // "VarChar (20)". SmallInt keys such as ModuleID are written without a
                        // width.
                        if (colType.ToLower() == "varchar")
                        {
                            colType += " (" + keyDef[0].Length + ")";
                        }
                        var dbProvider = DataLayer.GetProviderType(connectString);
                        if (dbProvider == DataLayer.ProviderType.SqlServer)
                        {
                            // Step one makes the key column NOT NULL, because SQL Server refuses a
                            // primary key on a nullable column. For Raum this runs "ALTER TABLE
                            // Raum ALTER COLUMN ID VarChar (20) NOT NULL". If the column already
                            // holds NULLs, this step fails and its error text is returned.
                            string strSql = "ALTER TABLE " + tableName;
                            strSql += " ALTER COLUMN " + colName + " " + colType + " NOT NULL";
                            var rcRC = DataLayerSqlClient.ExecuteSqlCommand(strSql, connectString);
                            if (rcRC.ErrorMessage.Length != 0)
                            {
                                return rcRC.ErrorMessage;
                            }
                            // Step two adds a constraint named PK_, then the table, then the
                            // column; for Raum that is "PK_Raum_ID". The two statements run
                            // separately, so if this step fails, the NOT NULL change from step one
                            // stays in place.
                            strSql = "ALTER TABLE " + tableName;
                            strSql += " ADD CONSTRAINT PK_" + tableName + "_" + colName + " PRIMARY KEY CLUSTERED (" + colName + ")";
                            rcRC = DataLayerSqlClient.ExecuteSqlCommand(strSql, connectString);
                            if (rcRC.ErrorMessage.Length != 0)
                            {
                                return rcRC.ErrorMessage;
                            }
                            // Both statements succeeded; the empty string signals success to the
                            // caller.
                            strRC = string.Empty;
                        }
                        else
                        {
                            // Any provider other than SQL Server gets this message, and no
                            // statement is executed.
                            strRC = "Provider nicht implementiert.";
                        }
                    }
                }
            }
            return strRC;
        }
        #region System-Spezifisch
        /// <summary>
        /// Full column list for CREATE TABLE: the table's own fragment followed by the shared
        /// AREAID, BENUTZER, MDATUM and LC columns. The result is empty when DbTableColumnList
        /// knows no columns for the name, so the suffix is never returned on its own.
        /// </summary>
        public static string DbTableGetColumnList(string strTableName, DataLayer.ProviderType dbProvider)
        {
            string strRC = DbTableColumnList(strTableName, dbProvider);
            if(strRC.Length==0)
            {
                return string.Empty;
            }
            // Every table fragment ends with a comma, which this suffix relies on. Example for
            // GebKataster: "ID VarChar(40), GEBID VarChar(40), PARZNR VarChar(20), AREAID
            // VarChar(20), BENUTZER VarChar(150), MDATUM VarChar(10), LC VarChar(1)".
            strRC = strRC + " AREAID VarChar(20), BENUTZER VarChar(150),";
            // The list ends with LC and no trailing comma, so nothing follows the last column
            // definition.
            strRC = strRC + " MDATUM VarChar(10), LC VarChar(1)";
            return strRC;
        }
        /// <summary>
        /// Column fragment for Portal_Accounts. It is empty for any other name, so
        /// DbTableColumnList can append it unconditionally.
        /// </summary>
        private static string DbTablePortalColumnList(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Portal_Accounts")
            {
                #region Tabelle Portal_Accounts
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50)";
                strRC = strRC + ", GESPERRT VarChar(1)";
                // Non-text columns go through MapDataType so that the SQL type fits the provider;
                // text columns are written as literal VarChar(n) for every provider.
                strRC = strRC + ", FLAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt);
                strRC = strRC + ", CONNECTDB " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                #endregion
            }
            return strRC;
        }
        /// <summary>
        /// Builds the table-specific column fragment for CREATE TABLE. A few tables are handled
        /// inline; every other name is passed to all module helpers, each of which returns an empty
        /// string unless it handles that name. An unknown name therefore yields an empty string.
        /// Names are compared exactly, including case.
        /// </summary>
        public static string DbTableColumnList(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Journal")
            {
                // Journal starts with ItemID VarChar(40). Like every fragment, it keeps the
                // trailing comma after its last column so that DbTableGetColumnList can append its
                // suffix.
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " JournalGruppe VarChar(20),";
                strRC = strRC + " ParentID VarChar(40), ParentZNR VarChar(2),";
                strRC = strRC + " ElementClass VarChar(20), ElementID VarChar(40),";
                strRC = strRC + " ElementAction VarChar(20),";
                strRC = strRC + " DATUM VarChar(10), ZEIT VarChar(5), DATSORT VarChar(10),";
                strRC = strRC + " JAHR VarChar(4), QUELLE VarChar(15), Title VarChar(255),";
                // Description uses the provider's memo type, while the short texts stay VarChar.
                // UpdateDb adds ZEIT, QUELLE, ValueStringOld/New and ValueNumericOld/New to
                // existing Journal tables with the same types and widths declared here.
                strRC = strRC + " Description " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " ValueStringOld VarChar(50), ValueStringNew VarChar(50),";
                strRC = strRC + " ValueNumericOld " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " ValueNumericNew " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
            }
            else if (strTableName == "v_indexierung")
            {
                // v_indexierung has no ID column. MODELL, BASIS and JAHR get numeric types through
                // MapDataType.
                strRC = strRC + "MODELL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BASIS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                // x runs from 1 to 12, giving twelve index columns. PadLeft makes each suffix two
                // digits, so the names run from INDEX_01 to INDEX_12 and sort in numeric order as
                // text.
                for (int x = 1; x < 13; x++)
                {
                    strRC = strRC + " INDEX_" + x.ToString().PadLeft(2, '0') + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                }
                // INDEX_MITTEL follows the twelve numbered columns.
                strRC = strRC + " INDEX_MITTEL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
            }
            else if (strTableName == "FibuBudget")
            {
                // FibuBudget: ID VarChar(40) matches the standard key width of 40 that the list
                // gives this table. BETRAG and MWST use Double, and MENGE uses Single.
                strRC = strRC + "ID VarChar(40), TYP VarChar(2),";
                strRC = strRC + " OBJEKT_KATEGORIE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " OBJEKT_ID VarChar(40),";
                strRC = strRC + " BAUTEIL_ID VarChar(40),";
                strRC = strRC + " OBJEKTTEIL_ID VarChar(40),";
                strRC = strRC + " KONTO VarChar(20), HKTO VarChar(20),";
                strRC = strRC + " KTR VarChar(20), KOST VarChar(20),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " MWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " VERBUCHT VarChar(1),";
                strRC = strRC + " BELEG VarChar(20), BUCHDT VarChar(10),";
                strRC = strRC + " DATSORT VarChar(10), JAHR VarChar(4),";
                strRC = strRC + " TAXID VarChar(20), BUCHTXT VarChar(255),";
            }
            else if (strTableName == "RessortZugriff")
            {
                // Same widths as the RessortZugriff key definition: ID 20 and RESSOURCE 40.
                strRC = strRC + "ID VarChar(20), RESSOURCE VarChar(40),";
                strRC = strRC + " ElementType VarChar(20),";
            }
            else if (strTableName == "Textbausteine")
            {
                // Textbausteine stores DOCTEXT with the provider's memo type. GULTIGVON and
                // GULTIGBIS are ten-character texts, like the other GULTIG columns in these lists.
                strRC = strRC + "ID VarChar(40), ElementType VarChar(20),";
                strRC = strRC + " GRUPPE VarChar(20), BEZ VarChar(150), BEZ_INTERN VarChar(150),";
                strRC = strRC + " TEXTMARKE VarChar(20), VERTRAGART_ID VarChar(20),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " EBENE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DOCTEXT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "TextbausteineMatrix")
            {
                // The last item ends in ", " with a trailing space; the shared suffix starts with
                // a space as well, so the columns still join.
                strRC = strRC + "ID VarChar(40), BAUSTEIN_ID VarChar(40),";
                strRC = strRC + " PARENT_ID VarChar(40), ";
            }
            else if (strTableName == "AdrMerkmale")
            {
                // UpdateDb also adds MERKMAL_GULTIGBIS, at this same width of 10, to existing
                // AdrMerkmale tables.
                strRC = strRC + "ID VarChar(40), ADRESSE_ID VarChar(40),";
                strRC = strRC + " GRUPPE VarChar(20),";
                strRC = strRC + " MERKMAL_ID VarChar(20),";
                strRC = strRC + " MERKMAL_GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "Artikel")
            {
                // Artikel stores BILD_CONTENT and BILD_CONTENTSIZE. These names are not in
                // GetColumnsContent, so GetDataTable keeps them in its results. KATEGORIE, GRUPPE
                // and LIEFERANT_ID have the widths UpdateDb uses when adding them (20, 20, 40).
                strRC = strRC + "ID VarChar(40), ARTNO VarChar(20), BEZ VarChar(150),";
                strRC = strRC + " KATEGORIE VarChar(20), GRUPPE VarChar(20),";
                strRC = strRC + " SORTIMENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PREIS_EK " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " PREIS_VK " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " EINHEIT VarChar(20), MARKE VarChar(50),";
                strRC = strRC + " FABRIKNO VarChar(50), JAHRGANG VarChar(20),";
                strRC = strRC + " LIEFERANT_ID VarChar(40), NOTIZ VarChar(255),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " BILD_CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " BILD_CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "ArtikelEinkauf")
            {
                // ArtikelEinkauf keeps its DAT_* and LIEFERTERMIN columns as VarChar(10) texts,
                // and STATUS and KOMMISSIONSWARE as Int16.
                strRC = strRC + "ID VarChar(40), BEZ VarChar(50),";
                strRC = strRC + " STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KOMMISSIONSWARE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ADRESSE_ID VarChar(40), LIEFERANT_ID VarChar(40),";
                strRC = strRC + " LIEFERTERMIN VarChar(10), LIEFERADRESSE VarChar(255),";
                strRC = strRC + " DAT_ERFASST VarChar(10), DAT_BESTELLT VarChar(10), DAT_BESTAETIGT VarChar(10),";
                strRC = strRC + " DAT_EINGANG VarChar(10), DAT_RECHNUNG VarChar(10),";
                strRC = strRC + " NOTIZ VarChar(255),";
            }
            else if (strTableName == "ArtikelEinkaufPositionen")
            {
                // EINKAUF_ID and ARTIKEL_ID have width 40, the ID width of ArtikelEinkauf and
                // Artikel. FILE_CONTENT is a BLOB that GetDataTable does not strip.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " EINKAUF_ID VarChar(40), ARTIKEL_ID VarChar(40),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " FILE_CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " FILE_CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "ArtikelMarket")
            {
                // ArtikelMarket records CreatedByUser and Submitted_Name at width 150, their dates
                // at width 10 and their IDs at width 40.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PREIS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " ZUSTAND VarChar(20), NOTIZ VarChar(255),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
                strRC = strRC + " CreatedByUserID VarChar(40),";
                strRC = strRC + " Submitted_ID VarChar(40), Submitted_Name VarChar(150), Submitted_Date VarChar(10),";
            }
            else if (strTableName == "FR_Campaigns")
            {
                // FR_Campaigns pairs ADRESSID (40) with a Campaign_ID of width 20.
                strRC = strRC + "ID VarChar(40), ADRESSID VarChar(40),";
                strRC = strRC + " Campaign_ID VarChar(20),";
            }
            else if (strTableName == "FR_Donations")
            {
                // FR_Donations declares KONTO, HKTO, BETRAG, MWST, VERBUCHT, BUCHDT, TAXID,
                // BUCHTXT and BELEG with the same types and widths as FibuBudget, and adds
                // BELEGDT, ThankYouLetterID, DATSORT, JAHR and MONAT.
                strRC = strRC + "ID VarChar(40), ADRESSID VarChar(40),";
                strRC = strRC + " Campaign_ID VarChar(20),";
                strRC = strRC + " DonationType VarChar(20),";
                strRC = strRC + " KONTO VarChar(20), HKTO VarChar(20),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " MWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VERBUCHT VarChar(1),";
                strRC = strRC + " BELEGDT VarChar(10), BUCHDT VarChar(10),";
                strRC = strRC + " TAXID VarChar(20), BUCHTXT VarChar(255),";
                strRC = strRC + " BELEG VarChar(20),";
                strRC = strRC + " ThankYouLetterID VarChar(40),";
                strRC = strRC + " DATSORT VarChar(10), JAHR VarChar(4), MONAT VarChar(2),";
            }
            else
            {
                // Fallback chain. Each helper returns an empty string for names it does not
                // handle, so only a helper that knows the table contributes text, and an unknown
                // name leaves the result empty.
                strRC = strRC + DbTablePortalColumnList(strTableName, pt);
                strRC = strRC + DbTableColumnListPortfolio(strTableName, pt);
                strRC = strRC + DbTableColumnListVerträge(strTableName, pt);
                strRC = strRC + DbTableColumnListProjekte(strTableName, pt);
                strRC = strRC + DbTableColumnListReservationen(strTableName, pt);
                strRC = strRC + DbTableColumnListEvents(strTableName, pt);
                strRC = strRC + DbTableColumnListCMS(strTableName, pt);
                strRC = strRC + DbTableColumnListLeistungserfassung(strTableName, pt);
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for Raum, Tarif and the related Raum* tables; the result is empty for any
        /// other name.
        /// </summary>
        private static string DbTableColumnListReservationen(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Raum")
            {
                // Raum has ID VarChar(20), the width the standard-key branch gives Raum. Its
                // CONTENTTYPE, CONTENTSIZE and CONTENT columns are exactly the three that
                // GetDataTable removes from results.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " GRUPPE VarChar(20), ART VarChar(20),";
                strRC = strRC + " STANDORT VarChar(20), NUTZUNG VarChar(20),";
                strRC = strRC + " TARIF_ID VarChar(20), ORT VarChar(100),";
                strRC = strRC + " RKODE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " RKODN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VERANTW VarChar(255), VERTEILER VarChar(255),";
                strRC = strRC + " PUBLISH " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BESTUHLUNG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MAXPLATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ME VarChar(10), STDPLAN_ID VarChar(20),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " ADRESSID_HW VarChar(40), FARBE VarChar(10),";
                strRC = strRC + " VIEWORDER VarChar(4), URL VarChar(150),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "RaumInfo")
            {
                // RaumInfo refers to RAUM_ID at width 20, the Raum ID width. DOC_CONTENT is not
                // among the columns GetDataTable strips.
                strRC = strRC + "ID VarChar(40), RAUM_ID VarChar(20),";
                strRC = strRC + " TITEL VarChar(100), SUBTITEL VarChar(100),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " VIEWORDER VarChar(4),";
                strRC = strRC + " DOC_FNAME VarChar(255), DOC_TYPE VarChar(255),";
                strRC = strRC + " DOC_SIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " DOC_CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "RaumOpeningHours")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " RAUM_ID VarChar(20),";
                // WOTAG is numeric, while VON and BIS are five-character texts.
                strRC = strRC + " WOTAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
            }
            else if (strTableName == "RaumGroups" || strTableName == "RaumRelation")
            {
                // One fragment for RaumGroups and RaumRelation, consistent with their shared key
                // of TOP_ID plus RAUM_ID.
                strRC = strRC + "TOP_ID VarChar(20), RAUM_ID VarChar(20),";
            }
            else if (strTableName == "Tarif")
            {
                // Tarif ID has width 20; Tarif is one of the ten tables given a 20-wide standard
                // key. Stunde, GanzerTag, HalbTag and Wochenende are Single columns.
                strRC = strRC + "ID VarChar(20),";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " GRUPPE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Stunde " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " GanzerTag " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " HalbTag " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " Wochenende " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "RaumBelegt")
            {
                // RaumBelegt has the longest fragment in this helper. Most of its columns are
                // fixed-width texts, the numeric ones go through MapDataType, and three large text
                // columns depend on the provider below.
                strRC = strRC + "ID VarChar(40), RAUM_ID VarChar(20),";
                strRC = strRC + " RESSOURCE VarChar(20), BLOCK_ID VarChar(20),";
                strRC = strRC + " DATUM VarChar(10), DATSORT VarChar(10), DATUMBIS VarChar(10),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " ZeitBisAddMinutes " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " THEMA VarChar(20),";
                strRC = strRC + " FREIGABE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " STATUS VarChar(1),";
                strRC = strRC + " TARIF_ID VarChar(20), TARIFBASIS VarChar(1),";
                strRC = strRC + " BESTUHLUNG VarChar(20),";
                strRC = strRC + " TEILNEHMER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZEITVON1 VarChar(5), ZEITBIS1 VarChar(5),";
                strRC = strRC + " WHEREPLACE VarChar(50),";
                strRC = strRC + " RECHNR VarChar(20), ANLASSNR VarChar(20),";
                strRC = strRC + " SERIEID VarChar(40), SERIEDURCHGEHEND VarChar(1),";
                strRC = strRC + " GRUPPENID VarChar(40),";
                strRC = strRC + " EVENT_ID VarChar(40),";
                strRC = strRC + " LEHRER VarChar(20), KLASSE VarChar(255), FACH VarChar(255),";
                strRC = strRC + " SIGNALISATION VarChar(100),";
                strRC = strRC + " VIEWORDER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " IMPORT VarChar(1), IMPORT_ID VarChar(40),";
                strRC = strRC + " KUNDE VarChar(255), ";
                strRC = strRC + " NAME VarChar(255), EMAIL VarChar(150),";
                strRC = strRC + " STRASSE VarChar(50), ORT VarChar(30), PLZ VarChar(15),";
                strRC = strRC + " TEL VarChar(20), URL VarChar(150), VERSAND_CD VarChar(1),";
                strRC = strRC + " ADRESSID VarChar(40),";
                strRC = strRC + " INTERN VarChar(1), MITKEY VarChar(1),";
                strRC = strRC + " KEYID VarChar(40),";
                strRC = strRC + " KEYDEPOT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " KEYAUSGABE VarChar(10), KEYRETOUR VarChar(10),";
                strRC = strRC + " SCHALTUNG1VON VarChar(5), SCHALTUNG1BIS VarChar(5),";
                strRC = strRC + " SCHALTUNG1AVON VarChar(5), SCHALTUNG1ABIS VarChar(5),";
                strRC = strRC + " SCHALTUNG2VON VarChar(5), SCHALTUNG2BIS VarChar(5),";
                strRC = strRC + " OPENDOOR VarChar(1),";
                // On Oracle, MOREINFO, RECHINFO and LEISTINFO are VarChar(4000); every other
                // provider gets its memo type through MapDataType. The same split appears for
                // MOREINFO in Portal_Events, NOTIZ in Portal_EventContacts and VORSCHLAG in
                // ObjektMeldung.
                if (pt == DataLayer.ProviderType.Oracle)
                {
                    strRC = strRC + " MOREINFO VarChar(4000),";
                    strRC = strRC + " RECHINFO VarChar(4000),";
                    strRC = strRC + " LEISTINFO VarChar(4000),";
                }
                else 
                {
                    strRC = strRC + " MOREINFO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                    strRC = strRC + " RECHINFO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                    strRC = strRC + " LEISTINFO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                }
            }
            else if (strTableName == "RaumBelegtRelation")
            {
                // RaumBelegtRelation has no ID column, only APPOINT_ID and TARIF_ID, and it has no
                // entry in the key definitions.
                strRC = strRC + "APPOINT_ID VarChar(40), TARIF_ID VarChar(20),";
            }
            else if (strTableName == "RaumBelegtSerien")
            {
                // RaumBelegtSerien stores Weekdays and Month_DayWeek as text, and the other
                // Month_* columns and OnlyWorkingDays as Int16.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " SERIEID_ID VarChar(40),";
                strRC = strRC + " INTERVALL VarChar(1),";
                strRC = strRC + " OnlyWorkingDays " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Weekdays VarChar(25),";
                strRC = strRC + " MonthOption " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Month_nDay " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Month_nMonth " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Month_DayMonth " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Month_DayWeek VarChar(20),";
                strRC = strRC + " Month_DayFrom " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Month_DayUntil " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "RaumBelegtGruppen")
            {
                // RaumBelegtGruppen repeats APPOINT_ID, RAUM_ID, SERIEID, EVENT_ID and GRUPPENID
                // at the widths RaumBelegt uses for them.
                strRC = strRC + "ID VarChar(40), APPOINT_ID VarChar(40),";
                strRC = strRC + " RAUM_ID VarChar(20), SERIEID VarChar(40),";
                strRC = strRC + " EVENT_ID VarChar(40), GRUPPENID VarChar(40),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "RaumLeistung")
            {
                // RaumLeistung ID has width 20, matching its standard key. VIEWORDER is two
                // characters here but four in Raum and RaumInfo.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " VIEWORDER VarChar(2), GRUPPE VarChar(20),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VSATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " ME VarChar(20),";
                strRC = strRC + " VART " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ERFORDERLICH " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " OPTION1_BEZ VarChar(50), OPTION1_WERTE VarChar(255),";
                strRC = strRC + " OPTION2_BEZ VarChar(50), OPTION2_WERTE VarChar(255),";
            }
            else if (strTableName == "RaumLeistungMatrix")
            {
                // RaumLeistungMatrix pairs LEISTUNG_ID (20) with RAUM_ID (20) and is not in the
                // key definitions.
                strRC = strRC + "ID VarChar(40), LEISTUNG_ID VarChar(20),";
                strRC = strRC + " RAUM_ID VarChar(20),";
            }
            else if (strTableName == "RaumLeistungGebucht")
            {
                // RaumLeistungGebucht declares DATUM, DATUMBIS, VON, BIS and DATSORT with the same
                // widths as RaumBelegt.
                strRC = strRC + "ID VarChar(40), LEISTUNG_ID VarChar(20),";
                strRC = strRC + " APPOINT_ID VarChar(40), EVENT_ID VarChar(40),";
                strRC = strRC + " SERIEID VarChar(40), GRUPPENID VarChar(40),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " OPTION1 VarChar(50), OPTION2 VarChar(50),";
                strRC = strRC + " DATUM VarChar(10), DATUMBIS VarChar(10),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " DATSORT VarChar(10),";
            }
            else if (strTableName == "RaumLeistungPosition")
            {
                // RaumLeistungPosition declares MENGE as Int32 and BETRAG as Single.
                strRC = strRC + "ID VarChar(40), APPOINTMENT_ID VarChar(40),";
                strRC = strRC + " POS VarChar(4), KONTO_ID VarChar(20),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " BUCHDT VarChar(10), BUCHTXT VarChar(255),";
                strRC = strRC + " SERIEID VarChar(40),";
            }
            else if (strTableName == "RaumStdPlan")
            {
                // RaumStdPlan pairs each DATUM column with a DATSORT column of the same width 10.
                strRC = strRC + "ID VarChar(40), STDPLAN_ID VarChar(20),";
                strRC = strRC + " RAUM_ID VarChar(20), ART VarChar(1),";
                strRC = strRC + " WOTAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WOTAGNAME VarChar(10),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " LEHRER VarChar(20), KLASSE VarChar(255),";
                strRC = strRC + " FACH VarChar(255), NOTIZ VarChar(255),";
                strRC = strRC + " DATUM VarChar(10), DATSORT VarChar(10),";
                strRC = strRC + " DATUMVON VarChar(10), DATSORTVON VarChar(10),";
                strRC = strRC + " DATUMBIS VarChar(10), DATSORTBIS VarChar(10),";
                strRC = strRC + " SERIEID VarChar(40), EXTERNE_ID VarChar(20),";
            }
            else if (strTableName == "RaumZeit")
            {
                // RaumZeit starts with STDPLAN_ID and lists ID after the VON and BIS columns. Its
                // key is still the standard ID of width 40.
                strRC = strRC + "STDPLAN_ID VarChar(20),";
                strRC = strRC + " WOTAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " ID VarChar(40), BEZ VarChar(50),";
            }
            else if (strTableName == "RaumImport")
            {
                // RaumImport declares BEZ, STDPLAN_ID and two DATUM/DATSORT pairs.
                strRC = strRC + "ID VarChar(40), BEZ VarChar(50), STDPLAN_ID VarChar(20),";
                strRC = strRC + " DATUMVON VarChar(10), DATSORTVON VarChar(10),";
                strRC = strRC + " DATUMBIS VarChar(10), DATSORTBIS VarChar(10),";
            }
            else if (strTableName == "RaumMaterial")
            {
                // RaumMaterial ID has width 20, as in its standard key. RESERVIERBAR is one
                // character wide.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " VIEWORDER VarChar(2), GRUPPE VarChar(20),";
                strRC = strRC + " PUBLISH " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " MARKE VarChar(50), TYP VarChar(50),";
                strRC = strRC + " FABRIKNO VarChar(50), JAHRGANG VarChar(20),";
                strRC = strRC + " ZUSATZ1 VarChar(50), NOTIZ VarChar(255),";
                strRC = strRC + " RAUM_ID VarChar(20), RESERVIERBAR VarChar(1),";
                strRC = strRC + " TARIF_ID VarChar(20),";
            }
            else if (strTableName == "RaumMaterialRel")
            {
                // RaumMaterialRel consists only of its two key columns.
                strRC = strRC + "RAUM_ID VarChar(20), MATERIAL_ID VarChar(20),";
            }
            else if (strTableName == "RaumMaterialBelegt")
            {
                // RaumMaterialBelegt declares MENGE as Single, whereas MENGE in RaumMaterial is
                // Double.
                strRC = strRC + "ID VarChar(40), MATERIAL_ID VarChar(20),";
                strRC = strRC + " APPOINT_ID VarChar(40), EVENT_ID VarChar(40),";
                strRC = strRC + " DATUM VarChar(10), DATUMBIS VarChar(10),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " DATSORT VarChar(10), SERIEID VarChar(40),";
                strRC = strRC + " GRUPPENID VarChar(40),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
            }
            else if (strTableName == "RaumZugriff")
            {
                // RaumZugriff consists of the three columns of its composite key.
                strRC = strRC + "GRUPPE VarChar(20), ID VarChar(20), USER_ID VarChar(40),";
            }
            else if (strTableName == "RaumBelDeleted")
            {
                // RaumBelDeleted declares GRUPPENID, SERIEID, RAUM_ID, KUNDE, DATUM, VON, BIS and
                // DATSORT at the same widths as RaumBelegt.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " GRUPPENID VarChar(40), SERIEID VarChar(40),";
                strRC = strRC + " RAUM_ID VarChar(20), KUNDE VarChar(255),";
                strRC = strRC + " DATUM VarChar(10), VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " DATSORT VarChar(10),";
            }
            else if (strTableName == "RaumBelegtMitRes")
            {
                // RaumBelegtMitRes refers to APPOINT_ID at width 40 and has no entry in the key
                // definitions.
                strRC = strRC + "ID VarChar(40), APPOINT_ID VarChar(40),";
                strRC = strRC + " KUNDE VarChar(255),";
                strRC = strRC + " TEILNEHMER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255), STATUS VarChar(1),";
                strRC = strRC + " CreatedDate VarChar(10), DATSORT VarChar(10),";
                strRC = strRC + " PWD VarChar(20),";
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for Parzelle, Objekt*, Geb*, Wohnung, Strasse* and related tables; the result
        /// is empty for any other name.
        /// </summary>
        private static string DbTableColumnListPortfolio(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Parzelle")
            {
                // Parzelle ID has width 20, in the 20-wide standard-key group. KOORD1 and KOORD2
                // are seven-character texts, whereas Objekt stores KOORDINATE_E and KOORDINATE_N
                // as Double.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50), HAUSNR VarChar(10),";
                strRC = strRC + " STATUS VarChar(1), ORTSTEIL VarChar(30),";
                strRC = strRC + " KOORD1 VarChar(7), KOORD2 VarChar(7), ";
                strRC = strRC + " M2 VarChar(10), ZONE1 VarChar(30), ORT VarChar(50),";
                strRC = strRC + " ALTLAST VarChar(1), GRUWAZO VarChar(3),";
                strRC = strRC + " KATASTERWERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GESTPLAN VarChar(20),";
                strRC = strRC + " NEBESITZER VarChar(1), GBKREISNR VarChar(10),";
                strRC = strRC + " PARZNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " EGRID VarChar(14), ART VarChar(20),";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
                strRC = strRC + " NOTIZ VarChar(255), INFO1 VarChar(255),";
                strRC = strRC + " INFO2 VarChar(255), INFO3 VarChar(255),";
                strRC = strRC + " ZUORDNUNG VarChar(20),";
                strRC = strRC + " STANDORT VarChar(20),";
                strRC = strRC + " BAURECHTE VarChar(255),";
            }
            else if (strTableName == "Anstoss")
            {
                // Anstoss: ID and ID2 form its key at 20 each, and ANSTOSSPLAN is its only other
                // column of its own.
                strRC = strRC + "ID VarChar(20), ID2 VarChar(20),";
                strRC = strRC + " ANSTOSSPLAN VarChar(20),";
            }
            else if (strTableName == "Besitzer")
            {
                // Besitzer declares ANTEILNENNER and ANTEILZAEHLER as Int16. ID, ID2 and GULTIGBIS
                // are its key columns, at widths 20, 40 and 10.
                strRC = strRC + "ID VarChar(20), ID2 VarChar(40),";
                strRC = strRC + " ANTEILNENNER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ANTEILZAEHLER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
                strRC = strRC + " ART VarChar(20), FALLID VarChar(40),";
                strRC = strRC + " ZNR VarChar(2), BEREICH VarChar(20),";
                strRC = strRC + " SORTBIS VarChar(10),";
            }
            else if (strTableName == "ParzRechte")
            {
                // ParzRechte declares ANTEILZAEHLER, ANTEILNENNER, GULTIGVON, GULTIGBIS, FALLID,
                // ZNR, BEREICH and SORTBIS as in Besitzer, with its own ID and PARZELLE_ID at
                // width 20, the Parzelle ID width.
                strRC = strRC + "ID VarChar(40), PARZELLE_ID VarChar(20),";
                strRC = strRC + " UEBER_ID VarChar(20), UNTER_ID VarChar(20),";
                strRC = strRC + " ADRESSE_ID VarChar(40), EIGENTUMSART VarChar(20),";
                strRC = strRC + " ANTEILZAEHLER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ANTEILNENNER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
                strRC = strRC + " FALLID VarChar(40), ZNR VarChar(2), BEREICH VarChar(20),";
                strRC = strRC + " SORTBIS VarChar(10),";
            }
            else if (strTableName == "ParzNutzung")
            {
                // ParzNutzung refers to PARZELLE_ID at width 20 and adds GRUPPE and MERKMAL_ID.
                strRC = strRC + "ID VarChar(40), PARZELLE_ID VarChar(20),";
                strRC = strRC + " GRUPPE VarChar(20),";
                strRC = strRC + " MERKMAL_ID VarChar(20),";
            }
            else if (strTableName == "Objekt")
            {
                // The columns UpdateDb adds to existing Objekt tables, such as SCHUTZZONE,
                // OBJEKTNR, KOORDINATE_E/N, KENNZAHL_ID/WERT, ORT, STATUS and TEILKATEGORIE,
                // appear here with the same types and widths, so newly created and upgraded tables
                // agree.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " KATEGORIE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TEILKATEGORIE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " OBJEKTNR VarChar(20), TEILOBJEKT VarChar(20),";
                strRC = strRC + " PARZELLE_ID VarChar(20),";
                strRC = strRC + " BAUJAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " RENJAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KOORDINATE_E " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " KOORDINATE_N " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " LSNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " BWK VarChar(20),";
                strRC = strRC + " ORT VarChar(100),";
                strRC = strRC + " MERKMALE VarChar(255),";
                strRC = strRC + " HAUSWARTUNG VarChar(20),";
                strRC = strRC + " ZUORDNUNG VarChar(20),";
                strRC = strRC + " GRUPPE VarChar(20),";
                strRC = strRC + " GRUPPEDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " KENNZAHL_ID VarChar(20),";
                strRC = strRC + " KENNZAHL_WERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " NUTZUNGDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " STRATEGIE VarChar(20),";
                strRC = strRC + " STANDORT VarChar(20),";
                strRC = strRC + " KONTO VarChar(20), KOST VarChar(20),";
                strRC = strRC + " EIGENTUM VarChar(20),";
                strRC = strRC + " VERTRETUNG VarChar(20),";
                strRC = strRC + " NUTZENDE VarChar(20),";
                strRC = strRC + " VWERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VERANTW VarChar(20),";
                strRC = strRC + " SCHUTZSTATUS VarChar(20),";
                strRC = strRC + " SCHUTZZONE VarChar(20),";
                strRC = strRC + " HEIMATSCHUTZ VarChar(1), DENKMALSCHUTZ VarChar(1),";
                strRC = strRC + " NOTIZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " BEWIRTSCHAFTUNG VarChar(20),";
                strRC = strRC + " BEWIRTSCHAFTUNGDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " AUFLAGEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " BAUHERR_ID VarChar(40),";
                strRC = strRC + " ARCHITEKT_ID VarChar(40),";
            }
            else if (strTableName == "ObjektKinder")
            {
                // ObjektKinder has OBJEKT_ID and OBJEKT_KIND_ID, both at the Objekt ID width of
                // 40. UpdateDbPortfolio creates this table when it does not exist.
                strRC = strRC + "ID VarChar(40), OBJEKT_ID VarChar(40),";
                strRC = strRC + " OBJEKT_KIND_ID VarChar(40),";
            }
            else if (strTableName == "ObjektMerkmale")
            {
                strRC = strRC + "ID VarChar(40), OBJEKT_ID VarChar(40),";
                strRC = strRC + " KATEGORIE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GRUPPE VarChar(20),";
                strRC = strRC + " MERKMAL_ID VarChar(20),";
            }
            else if (strTableName == "ObjektBewertung")
            {
                // ObjektBewertung declares KATEGORIE, SWOT_MATRIX and SWOT_PUNKTE as Int16.
                // UpdateDbPortfolio creates the table when it does not exist.
                strRC = strRC + "ID VarChar(40), OBJEKT_ID VarChar(40),";
                strRC = strRC + " KATEGORIE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MERKMAL_ID VarChar(20),";
                strRC = strRC + " SWOT_MATRIX " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " SWOT_PUNKTE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MERKMAL_TXT VarChar(255),";
            }
            else if (strTableName == "ObjektMeldung")
            {
                // ObjektMeldung declares GemeldetAm with FieldType.Date;
                // ProjTermin.DatumBeauftragt is the only other date-typed column in these lists.
                // All other DATUM-like columns are VarChar texts.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " FORMULAR VarChar(1), OBJEKT_ID VarChar(40),";
                strRC = strRC + " STATUS VarChar(20), TITLE VarChar(100),";
                strRC = strRC + " ABSENDER_EMAIL VarChar(150), ABSENDER_NAME VarChar(200),";
                strRC = strRC + " ABSENDER_IPADRESSE VarChar(30),";
                strRC = strRC + " ABSENDER_TEL VarChar(20), ABSENDER_ID VarChar(40),";
                strRC = strRC + " BELEG VarChar(20), TASK_ID VarChar(40),";
                strRC = strRC + " GemeldetAm " + DataLayerSchema.MapDataType(DataLayer.FieldType.Date, pt) + ",";
                strRC = strRC + " DATUM VarChar(10), DATUMZEIT VarChar(5),";
                strRC = strRC + " DATSORT VarChar(10), JAHR VarChar(4), MONAT VarChar(2),";
                strRC = strRC + " KONTO VarChar(20), BEREICH VarChar(20),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                // On Oracle, VORSCHLAG is VarChar(4000) instead of the memo type, as in the other
                // Oracle splits in this file.
                if (pt == DataLayer.ProviderType.Oracle)
                {
                    strRC = strRC + " VORSCHLAG VarChar(4000),";
                }
                else
                {
                    strRC = strRC + " VORSCHLAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                }
                strRC = strRC + " NOTIZ VarChar(255),";
            }
            else if (strTableName == "ObjektMeldungMatrix")
            {
                // ObjektMeldungMatrix declares MERKMAL_PKT as Int16. UpdateDbPortfolio creates the
                // three ObjektMeldung tables together.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " OBJEKT_ID VarChar(40), MELDUNG_ID VarChar(40),";
                strRC = strRC + " MERKMAL_ID VarChar(20),";
                strRC = strRC + " MERKMAL_PKT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "ObjektMeldungPerson")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " MELDUNG_ID VarChar(40), ADRESS_ID VarChar(40),";
            }
            else if (strTableName == "GebKataster")
            {
                // GebKataster has three columns of its own and is created by UpdateDbPortfolio
                // when it does not exist.
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40), PARZNR VarChar(20),";
            }
            else if (strTableName == "Gebaeude")
            {
                // Gebaeude declares coordinates both as text (GKODX, GKODY, width 6) and as Double
                // (GKODE, GKODN), and GVOL and GEBF as Int64.
                strRC = strRC + "ID VarChar(40), GEBNR VarChar(20),";
                strRC = strRC + " OBJEKT_ID VarChar(40),";
                strRC = strRC + " EGID VarChar(9), PARZNR VarChar(20),";
                strRC = strRC + " GBEZ VarChar(50), GSTAT VarChar(4),";
                strRC = strRC + " GKAT VarChar(4), GKLASSE VarChar(4),";
                strRC = strRC + " GAREA " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GASTW " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GAZZI " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GANZWHG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GBAUJ VarChar(4), GBAUM VarChar(2), GRENJ VarChar(4),";
                strRC = strRC + " GABBJ VarChar(4), GBAUP VarChar(4),";
                strRC = strRC + " GRENP VarChar(4), GMUTDAT VarChar(10),";
                strRC = strRC + " GKODX VarChar(6), GKODY VarChar(6),";
                strRC = strRC + " GKODE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GKODN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GKSCE VarChar(3),";
                strRC = strRC + " QUELLE VarChar(3), GEXPORT VarChar(10),";
                strRC = strRC + " GDENR VarChar(4), GEGRID VarChar(14),";
                strRC = strRC + " GBAGID VarChar(15),";
                strRC = strRC + " GANZDOM " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " EPROID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " GHEIZ VarChar(4), GENHZ VarChar(4),";
                strRC = strRC + " GWWV " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GENWW VarChar(4),";
                strRC = strRC + " GWAERZ1 VarChar(4), GHEN1 VarChar(4),";
                strRC = strRC + " GWAERZW1 VarChar(4), GENW1 VarChar(4),";
                strRC = strRC + " GHEIZ1 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GWW1 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GWAERSCEH1 VarChar(4), GWAERDATH1 VarChar(10),";
                strRC = strRC + " GWAERSCEW1 VarChar(4), GWAERDATW1 VarChar(10),";
                strRC = strRC + " GWAERZ2 VarChar(4), GHEN2 VarChar(4),";
                strRC = strRC + " GWAERZW2 VarChar(4), GENW2 VarChar(4),";
                strRC = strRC + " GHEIZ2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GWW2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GWAERSCEH2 VarChar(4), GWAERDATH2 VarChar(10),";
                strRC = strRC + " GWAERSCEW2 VarChar(4), GWAERDATW2 VarChar(10),";
                strRC = strRC + " GVOL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " GVOLNORM VarChar(4), GVOLSCE VarChar(4),";
                strRC = strRC + " GSCHUTZZR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GEBF " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
            }
            else if (strTableName == "GebEingang")
            {
                // GebEingang has GEBID at width 40, the Gebaeude ID width, and declares DKODE and
                // DKODN as Double.
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40), EINGNR VarChar(2),";
                strRC = strRC + " EGID VarChar(9), EDID VarChar(2), DSTAT VarChar(4),";
                strRC = strRC + " GSTR VarChar(60), GEINR VarChar(12), EGAID VarChar(9),";
                strRC = strRC + " DKODE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " DKODN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GADRC VarChar(20), STRID VarChar(40),";
                strRC = strRC + " DEXPORT VarChar(10), DBADID VarChar(15),";
                strRC = strRC + " GDENR VarChar(4), DSTRANR VarChar(12),";
                strRC = strRC + " STRID_BISHER VarChar(40),";
                strRC = strRC + " DSTRID VarChar(9),";
            }
            else if (strTableName == "Wohnung")
            {
                // Wohnung has GEBID and EINGID at width 40, the ID widths of Gebaeude and
                // GebEingang.
                strRC = strRC + "ID VarChar(40), GEBNR VarChar(20),";
                strRC = strRC + " WHGNR VarChar(3), AMTLWHGNR VarChar(12),";
                strRC = strRC + " GEBID VarChar(40), EINGID VarChar(40),";
                strRC = strRC + " EGID VarChar(9), EDID VarChar(2), EWID VarChar(3),";
                strRC = strRC + " WBEZ VarChar(50), WSTWK VarChar(4), WNART VarChar(4),";
                strRC = strRC + " WSTAT VarChar(4), WEINR VarChar(4), WKCHE VarChar(4),";
                strRC = strRC + " WAZIM " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WAREA " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " WMUTDAT VarChar(10), QUELLE VarChar(3),";
                strRC = strRC + " WEXPORT VarChar(10), WABBJ VarChar(4),";
                strRC = strRC + " WBAUJ VarChar(4), GDENR VarChar(4), WBAWID VarChar(15),";
                strRC = strRC + " KOSTENMIETE VarChar(1),";
                strRC = strRC + " NETTOMIETZINS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VWERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " WSTWKNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WNARTSCE VarChar(4), WNARTDAT VarChar(10),";
            }
            else if (strTableName == "GebRaum")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " GEBID VarChar(40), EINGID VarChar(40),";
                strRC = strRC + " RBEZ VarChar(50), RSTWK VarChar(4), RNART VarChar(4),";
                strRC = strRC + " RAREA " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " RAUMNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "InventarZuteilung")
            {
                // InventarZuteilung declares ZNR, GEBID and RAUM_ID with the widths of its key
                // definition (3, 40, 40).
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " ANLAGE_ID VarChar(40), ZNR VarChar(3),";
                strRC = strRC + " GEBID VarChar(40), RAUM_ID VarChar(40),";
            }
            else if (strTableName == "ImportGVL")
            {
                // ImportGVL has no ID column. Its key is GEBNR at width 20, the first column here.
                strRC = strRC + "GEBNR VarChar(20),";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " PARZELLE_ID VarChar(20),";
                strRC = strRC + " StrasseName VarChar(50), StrasseHausNr VarChar(5),";
                strRC = strRC + " StrassePlz VarChar(5), StrasseOrt VarChar(50),";
                strRC = strRC + " GRUNDBUCHNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " KATASTERNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " SchaetzungVersWertAktuell " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " SchaetzungVolumen " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
            }
            else if (strTableName == "GebTeileKategorie")
            {
                // GebTeileKategorie puts BKPNR before ID; its key is ID at width 20.
                strRC = strRC + "BKPNR VarChar(3),";
                strRC = strRC + " ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " WINTERVALL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ARBEITEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " GWR VarChar(4),";
            }
            else if (strTableName == "GebKlasse")
            {
                // GebKlasse ID has width 20, as in its standard key. TPDETAIL is the Memo1 column
                // that UpdateDbPortfolio adds to existing GebKlasse tables.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(100),";
                strRC = strRC + " GRUPPE1 VarChar(20), GRUPPE2 VarChar(20),";
                strRC = strRC + " GRUPPE3 VarChar(20), KONTO VarChar(20),";
                strRC = strRC + " HRMKLASSE VarChar(20), KOST VarChar(20),";
                strRC = strRC + " TPDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
            }
            else if (strTableName == "GebKontakte")
            {
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40),";
                strRC = strRC + " ADRESSID VarChar(40),";
            }
            else if (strTableName == "GebZugriff")
            {
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40),";
                strRC = strRC + " UserID VarChar(40),";
            }
            else if (strTableName == "GebBauteile")
            {
                // UpdateDbPortfolio also adds ZUSTAND, SANIERUNG, ZUSTAND_JAHR, WHGID, ZNFAKTOR,
                // BKP2, BKP3 and WERT to existing GebBauteile tables, with the same types and
                // widths declared here.
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40), WHGID VarChar(40),";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " TYP VarChar(3),";
                strRC = strRC + " BKP2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BKP3 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NDAUER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NDAUER_KORR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WERTANTEIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " WERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " SANIERUNG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZUSTAND VarChar(20),";
                strRC = strRC + " ZUSTAND_JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZNFAKTOR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "GebTeile")
            {
                // GebTeile pairs LASTCHECK and NEXTCHECK each with a ...SORT column of the same
                // width, 10.
                strRC = strRC + "ID VarChar(40), GEBID VarChar(40),";
                strRC = strRC + " TYP VarChar(3),"; // Feuerungstypen, Liftarten, Treppenhaus, Gar-Typ
                strRC = strRC + " ART VarChar(20),";
                strRC = strRC + " BEZ VarChar(50), ADRESSID VarChar(40), ADRESSID2 VarChar(40),";
                strRC = strRC + " RAUM_ID VarChar(40),";
                strRC = strRC + " DATUM1 VarChar(10), DATUM2 VarChar(10), DATUM3 VarChar(10),";
                strRC = strRC + " LASTCHECK VarChar(10), LASTCHECKSORT VarChar(10),";
                strRC = strRC + " NEXTCHECK VarChar(10), NEXTCHECKSORT VarChar(10),";
                strRC = strRC + " INFO1 VarChar(50), INFO2 VarChar(50), INFO3 VarChar(50),";
                strRC = strRC + " CODE1 VarChar(20), CODE2 VarChar(20), CODE3 VarChar(20),";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " BKPNR VarChar(3), ZUSTAND VarChar(20),";
                strRC = strRC + " WVERTRAG VarChar(50), VERTRAG_ID VarChar(40),";
                strRC = strRC + " WSTART VarChar(10),";
                strRC = strRC + " WINTERVALL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WKOSTEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
            }
            else if (strTableName == "GebTeileTermin")
            {
                // GebTeileTermin refers to TEILEID and GEBID at width 40.
                strRC = strRC + "ID VarChar(40), TEILEID VarChar(40), GEBID VarChar(40),";
                strRC = strRC + " TYP VarChar(20), ART VarChar(20), VERANTW VarChar(20),";
                strRC = strRC + " STATUS VarChar(1), ERGEBNIS VarChar(1),";
                strRC = strRC + " DATUM VarChar(10), DATSORT VarChar(10),";
                strRC = strRC + " NACHKONTROLLE1 VarChar(10), NACHKONTROLLE2 VarChar(10), NACHKONTROLLE3 VarChar(10),";
                strRC = strRC + " NOTIZ VarChar(255),";
            }
            else if (strTableName == "GebPlanung")
            {
                // GebPlanung has both TEILE_ID and TEILEID. UpdateDbPortfolio adds TEILEID, WHGID
                // and RECHNUNGSKREIS to existing tables with these widths.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " VARIANTE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " GEBID VarChar(40), WHGID VarChar(40),";
                strRC = strRC + " TEILE_ID VarChar(40),";
                strRC = strRC + " TEILEID VarChar(40),";
                strRC = strRC + " KONTO VarChar(20), RECHNUNGSKREIS VarChar(2),";
                strRC = strRC + " JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " BUCHTXT VarChar(255), PLANUNGSCODE VarChar(1),";
                strRC = strRC + " MCODE VarChar(1), MPLANUNGSCODE VarChar(1),";
                strRC = strRC + " MJAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MBETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
            }
            else if (strTableName == "GebSchaden")
            {
                // GebSchaden is created by UpdateDbPortfolio when it does not exist.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " GEBID VarChar(40), TEILE_ID VarChar(40),";
                strRC = strRC + " DATUM VarChar(10), ABSENDER VarChar(150), ABSENDER_ID VarChar(40),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255), ADRESSID VarChar(40),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " OFFERTE VarChar(1), STATUS VarChar(20),";
                strRC = strRC + " BELEG VarChar(20), BUDGET_ID VarChar(40),";
                strRC = strRC + " DATSORT VarChar(10), JAHR VarChar(4),";
            }
            else if (strTableName == "Strasse")
            {
                // Strasse consists of fixed-width text columns, with OBJEKT_ID at the Objekt ID
                // width of 40.
                strRC = strRC + "ID VarChar(40), ESID VarChar(9), ESTRID VarChar(7),";
                strRC = strRC + " ESTRSX VarChar(2), GDEKT VarChar(2),";
                strRC = strRC + " GDENR VarChar(4), SPLZ VarChar(4), SPLZZ VarChar(2),";
                strRC = strRC + " STRNAME1 VarChar(60), STRNAMK1 VarChar(24),";
                strRC = strRC + " STRINDX1 VarChar(3), STRANR VarChar(12),";
                strRC = strRC + " STRSPRACHE VarChar(4), SPLZNAME VarChar(40),";
                strRC = strRC + " STRNUM VarChar(4), STRGEO VarChar(4),";
                strRC = strRC + " STRFLAG VarChar(2), STRVAL VarChar(2),";
                strRC = strRC + " STREXPORT VarChar(10),";
                strRC = strRC + " OBJEKT_ID VarChar(40),";
                strRC = strRC + " ESTRID_ALT VarChar(7), ESTRSX_ALT VarChar(2),";
                strRC = strRC + " STROFFIZIEL VarChar(1),";
            }
            else if (strTableName == "StrasseTeile")
            {
                // StrasseTeile repeats the GebBauteile columns from BEZ to GULTIGBIS, with
                // STRASSE_ID in place of GEBID and WHGID. UpdateDbPortfolio adds BKP3 and
                // WERTANTEIL to existing tables.
                strRC = strRC + "ID VarChar(40), STRASSE_ID VarChar(40),";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " TYP VarChar(3),";
                strRC = strRC + " BKP2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BKP3 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NDAUER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NDAUER_KORR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WERTANTEIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " WERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " SANIERUNG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZUSTAND VarChar(20),";
                strRC = strRC + " ZUSTAND_JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZNFAKTOR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "StrassePlanung")
            {
                // StrassePlanung has the GebPlanung columns with STRASSE_ID in place of GEBID, and
                // without WHGID, TEILEID and RECHNUNGSKREIS.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " VARIANTE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " STRASSE_ID VarChar(40), TEILE_ID VarChar(40),";
                strRC = strRC + " KONTO VarChar(20),";
                strRC = strRC + " JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " BUCHTXT VarChar(255), PLANUNGSCODE VarChar(1),";
                strRC = strRC + " MCODE VarChar(1), MPLANUNGSCODE VarChar(1),";
                strRC = strRC + " MJAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MBETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
            }
            else if (strTableName == "ObjektFiles")
            {
                // ObjektFiles declares CONTENTTYPE, CONTENTSIZE and CONTENT, which GetDataTable
                // removes from results. UpdateDbPortfolio adds ORDNER to existing tables.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " ELEMENTTYPE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ItemID VarChar(40), REFTABLE VarChar(50),";
                strRC = strRC + " ORDNER VarChar(20),";
                strRC = strRC + " FILEPATH VarChar(255), FILENAME VarChar(255),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for VertragArt, Vertrag and the other Vertrag* tables; the result is empty for
        /// any other name.
        /// </summary>
        private static string DbTableColumnListVerträge(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "VertragArt")
            {
                // VertragArt ID has width 20, in the 20-wide standard-key group. REIHENFOLGE,
                // INKASSO and KONTO are added to existing tables by UpdateDbVerträge.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " REIHENFOLGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KONTO VarChar(20), INKASSO VarChar(20),";
                strRC = strRC + " ROLLE VarChar(1), KUENDIGUNG VarChar(1),";
                strRC = strRC + " GELDFLUSS VarChar(1), SERVICE VarChar(1),";
                strRC = strRC + " OPTION1_NAME VarChar(50), OPTION2_NAME VarChar(50),";
                strRC = strRC + " OPTION3_NAME VarChar(50), OPTION4_NAME VarChar(50),";
            }
            else if (strTableName == "Vertrag")
            {
                // UpdateDbVerträge adds 26 of these columns, from KUENDIGUNGVORLAUF to
                // INDEXPUNKTE, to existing Vertrag tables, and each is added with the type and
                // width declared here.
                strRC = strRC + "ID VarChar(40), BEZ VarChar(255),";
                strRC = strRC + " VERSION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " VERTRAGSNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " REPLACEMENT_ID VarChar(40),";
                strRC = strRC + " STUFE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " REFID VarChar(40),";
                strRC = strRC + " ART VarChar(20),";
                strRC = strRC + " VERTRAGSROLLE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " RESSORT VarChar(20), VERANTW VarChar(20),";
                strRC = strRC + " INHALT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " AUSGABE VarChar(10), BEGINN VarChar(10), ABLAUF VarChar(10),";
                strRC = strRC + " STATUS VarChar(20), STATUSAM VarChar(10),";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " GRUPPE VarChar(20),";
                strRC = strRC + " REGNR VarChar(20),";
                strRC = strRC + " MERKMAL1 VarChar(1), MERKMAL2 VarChar(1), MERKMAL3 VarChar(1),";
                strRC = strRC + " ABWICKLUNG VarChar(20), INKASSO VarChar(20),";
                strRC = strRC + " KOSTEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " KOSTENEINMALIG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " KOSTENAKONTO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " EINNAHME " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " INTERVALL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " TAXID VarChar(20), INDEXSTAND VarChar(7), INDEXBASIS VarChar(4),";
                strRC = strRC + " INDEXPUNKTE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " INDEXIERUNG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KUENDIGUNGFRIST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KUENDIGUNGTERMIN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KUENDIGUNGDATEN VarChar(255), KUENDIGUNGERSTMALS VarChar(10),";
                strRC = strRC + " KUENDIGUNGAM VarChar(10),";
                strRC = strRC + " KUENDIGUNGDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " KUENDIGUNGVORLAUF " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " VERLOPTION VarChar(1),";
                strRC = strRC + " VERLDETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " VERLAM VarChar(10),";
                strRC = strRC + " VERLMONATE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ADRESSID VarChar(40),";
                strRC = strRC + " VERTRAGSPARTNER VarChar(255),";
                strRC = strRC + " OBJEKTBEZ VarChar(255),";
                strRC = strRC + " OBJEKT_ID VarChar(40),";
                strRC = strRC + " TEILOBJEKT VarChar(20),";
                strRC = strRC + " GRUNDBUCH VarChar(255),";
                strRC = strRC + " GRDSTNRN VarChar(255),";
                strRC = strRC + " FILENAME VarChar(255),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " FILEAUSGABE VarChar(10),";
                // CONTENTSIZE is Int64 in Vertrag and VertragFile, but Int32 in VertragFiles and
                // the other file tables.
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " SERVICE_START VarChar(10),";
                strRC = strRC + " SERVICE_TROUBLE VarChar(1),";
                strRC = strRC + " SERVICE_JOURNAL VarChar(1),";
                strRC = strRC + " SERVICE_DETAIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " SERVICE_ANLAGETEIL VarChar(20),";
                strRC = strRC + " VERLBIS VarChar(10), VERLBIS_SORT VarChar(10),";
                strRC = strRC + " KUENDIGUNGBIS VarChar(10), KUENDIGUNGBIS_SORT VarChar(10),";
                strRC = strRC + " ErfasstDurch VarChar(150), ErfasstAm VarChar(10),";
            }
            else if (strTableName == "VertragObjekt")
            {
                // VertragObjekt and VertragSubjekt each pair VERTRAG_ID with another ID column and
                // declare LAUFNR as Int16.
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " OBJEKT_ID VarChar(40), WHGID VarChar(40), PARZNR VarChar(20),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "VertragSubjekt")
            {
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " ADRESS_ID VarChar(40), TYP VarChar(1),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DEFADR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "VertragFile")
            {
                // DOCTEXT is the Memo1 column that UpdateDbVerträge adds to existing VertragFile
                // tables.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " VERTRAG_ID VarChar(40),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " DOCTEXT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " FILENAME VarChar(255),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "VertragFiles")
            {
                // VertragFiles is created by UpdateDbVerträge when it does not exist.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " VERTRAG_ID VarChar(40),";
                strRC = strRC + " ORDNER VarChar(20),";
                strRC = strRC + " FILEPATH VarChar(255), FILENAME VarChar(255),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "VertragOptionen")
            {
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " OptionType " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DueDate VarChar(10), DueDateSort VarChar(10),";
                strRC = strRC + " ExecutionDate VarChar(10),";
                strRC = strRC + " NotExecuted " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Duration " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Notiz VarChar(255),";
            }
            else if (strTableName == "VertragMutation")
            {
                // VertragMutation and VertragZahlungen declare identical column sets.
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PLANJAHR VarChar(4), PLANMONAT VarChar(2),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " BETRAGAKONTO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " BETRAGMWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " TAXID VarChar(20),";
                strRC = strRC + " ADRESS_ID VarChar(40), NUTZNIESSER_ID VarChar(20),";
            }
            else if (strTableName == "VertragZahlungsplan")
            {
                // VertragZahlungsplan has no ID column. INTERVALL_MIETE and INTERVALL_AKONTO are
                // 24 characters wide.
                strRC = strRC + "VERTRAG_ID VarChar(40),";
                strRC = strRC + " INTERVALL_MIETE VarChar(24), INTERVALL_AKONTO VarChar(24),";
            }
            else if (strTableName == "VertragZahlungen")
            {
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PLANJAHR VarChar(4), PLANMONAT VarChar(2),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " BETRAGAKONTO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " BETRAGMWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " TAXID VarChar(20),";
                strRC = strRC + " ADRESS_ID VarChar(40), NUTZNIESSER_ID VarChar(20),";
            }
            else if (strTableName == "VertragWorkflow")
            {
                // DateRemainder and DateRemainder2 are added to existing VertragWorkflow tables by
                // UpdateDbVerträge.
                strRC = strRC + "ID VarChar(40), VERTRAG_ID VarChar(40),";
                strRC = strRC + " WorkflowType " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " WorkflowStatus " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DateCreated VarChar(10), DateNotified VarChar(10),";
                strRC = strRC + " DateRemainder VarChar(10), DateRemainder2 VarChar(10),";
                strRC = strRC + " DateApproved VarChar(10), DateClosed VarChar(10),";
                strRC = strRC + " Recipient VarChar(20), RecipientMail VarChar(150),";
                strRC = strRC + " Recipient2 VarChar(20), RecipientMail2 VarChar(150),";
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for Projekt, ProjSatz, KPunkt and the Proj* tables; the result is empty for
        /// any other name.
        /// </summary>
        private static string DbTableColumnListProjekte(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Projekt")
            {
                // Projekt: ID (20) and ZNR (2) are its key columns. PRIORITY and BEURTEILUNG are
                // added to existing tables by UpdateDbProjekte.
                strRC = strRC + "ID VarChar(20), ZNR VarChar(2), BEREICH VarChar(20),";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
                strRC = strRC + " BEZ VarChar(50), FIBUKTO VarChar(20),";
                strRC = strRC + " VCODE VarChar(1), STATUS VarChar(1), StartNutzung VarChar(10),";
                strRC = strRC + " GRUPPE1 VarChar(40), GRUPPE2 VarChar(150), GRUPPE3 VarChar(20),";
                strRC = strRC + " GRUPPE4 VarChar(20), GRUPPE5 VarChar(20),";
                strRC = strRC + " VIEWORDER VarChar(3), NOTIZ VarChar(255),";
                strRC = strRC + " KORE VarChar(1), KONTO VarChar(20),";
                strRC = strRC + " VSATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " BUDGET " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " AMPEL1 VarChar(1), AMPEL2 VarChar(1),";
                strRC = strRC + " AMPEL3 VarChar(1), AMPEL4 VarChar(1),";
                // The only entry in the column lists that passes a size to MapDataType: a Text
                // column of size 3000, the same arguments UpdateDbProjekte uses when adding
                // BEURTEILUNG.
                strRC = strRC + " BEURTEILUNG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Text, pt, 3000) + ",";
                strRC = strRC + " CollapseTopLevel VarChar(255),";
                strRC = strRC + " PRIORITY " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "ProjSatz")
            {
                strRC = strRC + "PROJEKT VarChar(20),";
                strRC = strRC + " RESSOURCE VarChar(20),";
                strRC = strRC + " VSATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
            }
            else if (strTableName == "KPunkt")
            {
                // KPunkt declares Hauptphase, Phase, Teilphase, Prozess and Teilprozess as Int16.
                // UpdateDbProjekte adds these five columns, together with FARBCODE and LEVEL_ID,
                // to existing tables.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " BEREICH VarChar(20), MODUL VarChar(20),";
                strRC = strRC + " BEZ VarChar(50), LEVEL_ID VarChar(20),";
                strRC = strRC + " Hauptphase " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Phase " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Teilphase " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Prozess " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " Teilprozess " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " FOLGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " VERANTW VarChar(20), FARBCODE VarChar(10),";
                strRC = strRC + " KALENDER_ID VarChar(20), MSTEIN VarChar(1), ACODE VarChar(1),";
                strRC = strRC + " DLZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NOTIZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " GULTIGVON VarChar(10), GULTIGBIS VarChar(10),";
            }
            else if (strTableName == "ProjTermin")
            {
                strRC = strRC + "ID VarChar(40), PARENT_ID VarChar(40),";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " ART VarChar(20), FOLGE VarChar(2),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " BEZ VarChar(50),";
                strRC = strRC + " VERANTW VarChar(50), NOTIZ VarChar(255),";
                // DatumBeauftragt is written with the literal type DateTime instead of through
                // MapDataType, so every provider receives that word unchanged. UpdateDbProjekte
                // adds this column to existing tables with FieldType.Date.
                strRC = strRC + " DatumBeauftragt DateTime,";
                strRC = strRC + " DATIST VarChar(10), SORTIST VarChar(10),";
                strRC = strRC + " DATSTART VarChar(10), SORTSTART VarChar(10),";
                strRC = strRC + " DATENDE VarChar(10), SORTENDE VarChar(10),";
                strRC = strRC + " DATSTART_ORIGINAL VarChar(10), DATENDE_ORIGINAL VarChar(10),";
                strRC = strRC + " ABGESCHLOSSEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " OVERLAY " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " FIXIERT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " CollapseLevel " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " KPUNKT_ID VarChar(40),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " AKONTO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " BEREICH VarChar(20), AUFTRAG VarChar(20),";
                strRC = strRC + " DATSTART_NEU VarChar(10), DATENDE_NEU VarChar(10),";
                strRC = strRC + " SORTSTART_NEU VarChar(10), SORTENDE_NEU VarChar(10),";
            }
            else if (strTableName == "ProjKosten")
            {
                // ProjKosten declares BEWILLIGT and BETRAG as Int64. BEWILLIGT, PCODE and MCODE
                // are added to existing tables by UpdateDbProjekte.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " JAHR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " BEWILLIGT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int64, pt) + ",";
                strRC = strRC + " VARIANZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ABGESCHLOSSEN " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PCODE VarChar(1), MCODE VarChar(1),";
                strRC = strRC + " NOTIZ VarChar(255),";
            }
            else if (strTableName == "ProjSubjekt")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " ADRESS_ID VarChar(40), ROLLE VarChar(20),";
                strRC = strRC + " KPUNKT_ID VarChar(40),";
                strRC = strRC + " NOTIZ VarChar(255),";
            }
            else if (strTableName == "ProjObjekt")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " LAUFNR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " OBJEKT_ID VarChar(40),";
                strRC = strRC + " KOSTENANTEIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "ProjObjektBauteile")
            {
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " OBJEKT_ID VarChar(40), "; // ähnlich: GebaeudeTeile
                strRC = strRC + " TEILE_ID VarChar(40),";
                strRC = strRC + " KOSTENANTEIL " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            else if (strTableName == "ProjBuchung")
            {
                // ProjBuchung declares TYP at two characters and BETRAG and MWST as Double.
                strRC = strRC + "ID VarChar(40), TYP VarChar(2),";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " KONTO VarChar(20), HKTO VarChar(20),";
                strRC = strRC + " RECHNR VarChar(20), ADRESSID VarChar(40),";
                strRC = strRC + " KTR VarChar(20), KOST VarChar(20),";
                strRC = strRC + " BETRAG " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " MWST " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " VERBUCHT VarChar(1),";
                strRC = strRC + " BELEGDT VarChar(10), BUCHDT VarChar(10),";
                strRC = strRC + " TAXID VarChar(20), BUCHTXT VarChar(255),";
                strRC = strRC + " BELEG VarChar(20), DATSORT VarChar(10), JAHR VarChar(4),";
                strRC = strRC + " REFID VarChar(40),";
            }
            else if (strTableName == "ProjFiles")
            {
                // UpdateDbProjekte creates ProjFiles when it does not exist, and otherwise adds
                // ORDNER.
                strRC = strRC + "ID VarChar(40),";
                strRC = strRC + " PROJEKT VarChar(20), ZNR VarChar(2),";
                strRC = strRC + " ORDNER VarChar(20),";
                strRC = strRC + " FILEPATH VarChar(255), FILENAME VarChar(255),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for Portal_Events, Portal_EventMembers, Portal_EventContacts and
        /// Portal_EventImport; the result is empty for any other name.
        /// </summary>
        private static string DbTableColumnListEvents(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Portal_Events")
            {
                // Portal_Events starts with ItemID (40), its key column.
                strRC = strRC + "ItemID VarChar(40), SerieID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TITLE VarChar(150), DESCRIPTION VarChar(255),";
                strRC = strRC + " DATUM VarChar(10), DATUMBIS VarChar(10),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5), RAUM_ID VarChar(20),";
                strRC = strRC + " WHEREPLACE VarChar(50),";
                strRC = strRC + " URL VarChar(150), KUNDE VarChar(255), NAME VarChar(255),";
                strRC = strRC + " TEL VarChar(20), EMAIL VarChar(150),";
                strRC = strRC + " K_STRASSE VarChar(50), K_ORT VarChar(30), K_PLZ VarChar(15),";
                strRC = strRC + " K_INSTITUTION VarChar(255),";
                strRC = strRC + " PUBLISH " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " FREIGABE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " PWD VarChar(20), THEMA VarChar(20), LOKALNAME VarChar(50),";
                strRC = strRC + " RECHNR VarChar(20), ANLASSNR VarChar(20), PROGNAMMNR VarChar(20),";
                strRC = strRC + " TEILNEHMER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                // The two PERSONEN*_GEBUCHT columns are the only ones in these lists with a
                // DEFAULT clause, so rows inserted without a value for them start at 0.
                strRC = strRC + " PERSONEN1_GEBUCHT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + " DEFAULT 0,";
                strRC = strRC + " PERSONEN2_GEBUCHT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + " DEFAULT 0,";
                strRC = strRC + " ANSATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " ANSATZ_GRP " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " PREIS1 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " PREIS2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Single, pt) + ",";
                strRC = strRC + " PREIS_EINHEIT1 VarChar(20), PREIS_EINHEIT2 VarChar(20),";
                strRC = strRC + " STATUS VarChar(1), ADRESSID VarChar(40),";
                strRC = strRC + " VERANTW VarChar(20), PROPAGANDIST VarChar(20),";
                strRC = strRC + " ANMELDESCHLUSS VarChar(10),";
                strRC = strRC + " EXPIREDATE VarChar(10), DATSORT VarChar(10),";
                strRC = strRC + " NOTIZ VarChar(255),";
                // Oracle receives VarChar(4000) for MOREINFO; other providers get their memo type.
                if (pt == DataLayer.ProviderType.Oracle)
                {
                    strRC = strRC + " MOREINFO VarChar(4000),";
                }
                else
                {
                    strRC = strRC + " MOREINFO " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                }
                strRC = strRC + " URL_TRAILER VarChar(255),";
                strRC = strRC + " BILD_NAME VarChar(255), BILD_COPYRIGHT VarChar(255),";
                strRC = strRC + " BILD_CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " BILD_CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
                strRC = strRC + " INFO1 VarChar(255), INFO2 VarChar(255),";
                strRC = strRC + " INFO3 VarChar(255), INFO4 VarChar(255),";
                strRC = strRC + " INFO5 VarChar(255), INFO6 VarChar(255),";
                strRC = strRC + " FILENAME1 VarChar(255), FILENAME2 VarChar(255),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
                strRC = strRC + " WHEREWHEN VarChar(150), WHENTIME VarChar(5),";
                strRC = strRC + " WHENDATE VarChar(10),";
            }
            else if (strTableName == "Portal_EventMembers")
            {
                strRC = strRC + "ItemID VarChar(40), EVENT_ID VarChar(40),";
                // STATUS (Int16) and STATUS_CD (text) are declared on the same line.
                strRC = strRC + " ADRESSID VarChar(40), STATUS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ", STATUS_CD VarChar(20),";
                strRC = strRC + " TEILNEHMER1 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TEILNEHMER2 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NOTIZ VarChar(255),";
                strRC = strRC + " HINWEIS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
            }
            else if (strTableName == "Portal_EventContacts")
            {
                strRC = strRC + "ItemID VarChar(40), EVENT_ID VarChar(40),";
                strRC = strRC + " ADRESSID VarChar(40), GRUPPE VarChar(1),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
                // NOTIZ is the provider-dependent column here: VarChar(4000) on Oracle, the memo
                // type elsewhere.
                if (pt == DataLayer.ProviderType.Oracle)
                {
                    strRC = strRC + " NOTIZ VarChar(4000),";
                }
                else
                {
                    strRC = strRC + " NOTIZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                }
            }
            else if (strTableName == "Portal_EventImport")
            {
                // Portal_EventImport has no entry in the key definitions, so GetKeyFieldsDef
                // returns null for it.
                strRC = strRC + "ID VarChar(40), BEZ VarChar(50), PROGRAMMNR VarChar(20),";
            }
            return strRC;
        }
        /// <summary>
        /// Fragments for the remaining Portal_ content tables; the result is empty for any other
        /// name.
        /// </summary>
        private static string DbTableColumnListCMS(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            if (strTableName == "Portal_Announcements")
            {
                // Portal_Announcements, Portal_Documents and Portal_Images carry the three CONTENT
                // columns that GetDataTable removes from results.
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TITLE VarChar(150), MORELINK VarChar(150), PUBLISH VarChar(1),";
                strRC = strRC + " MOBILEMORELINK VarChar(150), EXPIREDATE VarChar(10),";
                strRC = strRC + " VIEWORDER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
                strRC = strRC + " DESCRIPTION " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "Portal_Links")
            {
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TITLE VarChar(150), URL VarChar(150),";
                strRC = strRC + " MOBILEURL VarChar(150), DESCRIPTION VarChar(150),";
                strRC = strRC + " VIEWORDER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TARGETNEW VarChar(5), PUBLISH VarChar(1),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
            }
            else if (strTableName == "Portal_Documents")
            {
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " FILENAMEURL VarChar(250), FILEFRIENDLYNAME VarChar(150),";
                strRC = strRC + " CATEGORY VarChar(50), PUBLISH VarChar(1),";
                strRC = strRC + " VIEWORDER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10), DATSORT VarChar(10),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "Portal_Contacts")
            {
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " NAME VarChar(50), ROLE VarChar(100),";
                strRC = strRC + " EMAIL VarChar(150), CONTACT1 VarChar(255),";
                strRC = strRC + " CONTACT2 VarChar(255), PUBLISH VarChar(1),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
            }
            else if (strTableName == "Portal_ContactsGroup")
            {
                // Portal_ContactsGroup has both ID (20) and ItemID (40) but no entry in the key
                // definitions, so no key is returned for it.
                strRC = strRC + "ID VarChar(20), BEZ VarChar(50),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ItemID VarChar(40),";
                strRC = strRC + " CreatedByUser VarChar(150), CreatedDate VarChar(10),";
            }
            else if (strTableName == "Portal_HtmlText")
            {
                // In Portal_HtmlText, ModuleID (Int16) is both the first column and the key.
                strRC = strRC + "ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " MobileSummary VarChar(255), MobileDetails VarChar(255),";
                strRC = strRC + " DesktopHtml " + DataLayerSchema.MapDataType(DataLayer.FieldType.Memo1, pt) + ",";
            }
            else if (strTableName == "Portal_Images")
            {
                strRC = strRC + "ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " URL VarChar(150), BREITE VarChar(5), HOEHE VarChar(5),";
                strRC = strRC + " CONTENTTYPE VarChar(255),";
                strRC = strRC + " CONTENTSIZE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int32, pt) + ",";
                strRC = strRC + " CONTENT " + DataLayerSchema.MapDataType(DataLayer.FieldType.BLOB, pt) + ",";
            }
            else if (strTableName == "Portal_XmlXsl")
            {
                // Portal_XmlXsl uses the column name MODUL_ID, matching its key name.
                strRC = strRC + "MODUL_ID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " XMLSRC VarChar(150), XSLSRC VarChar(150),";
                strRC = strRC + " DESCRIPTION VarChar(150),";
            }
            else if (strTableName == "Portal_Toc")
            {
                strRC = strRC + "ItemID VarChar(40),";
                strRC = strRC + " ModuleID " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " TITLE VarChar(150), URL VarChar(150),";
                strRC = strRC + " IMGSRC VarChar(150), DESCRIPTION VarChar(150),";
                strRC = strRC + " VIEWORDER " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            return strRC;
        }
        
        /// <summary>
        /// Fragment for the Stunden tables; the result is empty for any other name.
        /// </summary>
        private static string DbTableColumnListLeistungserfassung(string strTableName, DataLayer.ProviderType pt)
        {
            string strRC = string.Empty;
            // Stunden, Stunden_TEMP and Stunden_ARCHIV get identical columns. Only Stunden is in
            // TableWithStandardKey, so the other two have no key definition.
            if (strTableName == "Stunden" || strTableName == "Stunden_TEMP" || strTableName == "Stunden_ARCHIV")
            {
                strRC = strRC + "ID VarChar(40), RESSOURCE VarChar(20),";
                strRC = strRC + " KONTO VarChar(20), AUFTRAG VarChar(20),";
                strRC = strRC + " BEREICH VarChar(20), GENR VarChar(40),";
                strRC = strRC + " GEZNR VarChar(2), GEBEREICH VarChar(20),";
                strRC = strRC + " GEACCOUNT VarChar(20), PROJEKT VarChar(20),";
                strRC = strRC + " KOST VarChar(20), KTR VarChar(20),";
                strRC = strRC + " DATUM VarChar(10),";
                strRC = strRC + " MENGE " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " ME VarChar(10),";
                strRC = strRC + " MENGE1 " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " ME1 VarChar(10),";
                strRC = strRC + " ANSATZ " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " BUCHTXT VarChar(255),";
                strRC = strRC + " VON VarChar(5), BIS VarChar(5),";
                strRC = strRC + " NOTIZ VarChar(50), VERRECH VarChar(1),";
                strRC = strRC + " VERBUCHT VarChar(1),";
                strRC = strRC + " ABSCHLUSS " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " DATSORT VarChar(10), JAHR VarChar(4),";
                strRC = strRC + " MONAT VarChar(2), TAG VarChar(2),";
                strRC = strRC + " AUFTRAGBEZ VarChar(100), OLENTRYID VarChar(255),";
                strRC = strRC + " QMSMELDUNGID VarChar(40),";
                strRC = strRC + " MEHRZEIT " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
                strRC = strRC + " ZFAKTOR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " GFAKTOR " + DataLayerSchema.MapDataType(DataLayer.FieldType.Double, pt) + ",";
                strRC = strRC + " LOHNBUCH " + DataLayerSchema.MapDataType(DataLayer.FieldType.Int16, pt) + ",";
            }
            return strRC;
        }
        #endregion
        #region System-Spezifisch UPGRADE
        /// <summary>
        /// Upgrades an existing database module by module and returns the first error text, or an
        /// empty string when every step succeeds. Each step either creates a missing table from
        /// DbTableGetColumnList or adds columns to an existing one with DataLayer.DbFieldAdd. The
        /// Portfolio and Vertrag groups run only when Gebaeude or Vertrag exists, respectively. The
        /// Projekte group always runs and checks each of its tables itself.
        /// </summary>
        public static string UpdateDb(string connectString, DataLayer.ProviderType dbProvider)
        {
            string strRC = string.Empty;
            // Gebaeude is the table tested for the Portfolio group. Without it, UpdateDbPortfolio
            // is skipped entirely, including the tables it would otherwise create.
            var tableName = "Gebaeude";
            // DbTableExists receives the LC column name as its last argument; every existence
            // check in this file passes it the same way.
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayerSchema.UpdateDbPortfolio(connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "Vertrag";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayerSchema.UpdateDbVerträge(connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // Projekte runs unconditionally, and a non-empty result stops the upgrade before
            // Journal is handled.
            strRC = DataLayerSchema.UpdateDbProjekte(connectString, dbProvider);
            if (strRC.Length != 0)
            {
                return strRC;
            }
            // Journal is the one table in UpdateDb that is created when absent as well as extended
            // when present.
            tableName = "Journal";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                // The columns added to an existing Journal have the types and widths of its
                // fragment; ZEIT, for example, is Text of size 5, declared there as VarChar(5).
                strRC = DataLayer.DbFieldAdd(tableName, "ZEIT", DataLayer.FieldType.Text, 5, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ValueStringOld", DataLayer.FieldType.Text, 50, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ValueStringNew", DataLayer.FieldType.Text, 50, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ValueNumericOld", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ValueNumericNew", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "QUELLE", DataLayer.FieldType.Text, 15, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // ParentZNR and Title are resized rather than added, to widths 2 and 255, the
                // widths the Journal fragment declares.
                strRC = DataLayer.DbTextFieldResize(tableName, "ParentZNR", 2, connectString, dbProvider, true);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbTextFieldResize(tableName, "Title", 255, connectString, dbProvider, true);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            else
            {
                // A missing Journal is created from the full column list, which already contains
                // every column the other branch adds.
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // AdrMerkmale, FibuBuchung, Artikel and Objekt are only ever extended here, never
            // created, so an absent table is skipped.
            tableName = "AdrMerkmale";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayer.DbFieldAdd(tableName, "MERKMAL_GULTIGBIS", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "FibuBuchung";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                // FibuBuchung has no fragment in DbTableColumnList, so these three DbFieldAdd
                // calls are the only column definitions this file gives it.
                strRC = DataLayer.DbFieldAdd(tableName, "MENGE", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "GEBID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "BUDGET_ID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "Artikel";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayer.DbFieldAdd(tableName, "KATEGORIE", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "GRUPPE", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "LIEFERANT_ID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "Objekt";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayer.DbFieldAdd(tableName, "SCHUTZZONE", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "OBJEKTNR", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KOORDINATE_E", DataLayer.FieldType.Double, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KOORDINATE_N", DataLayer.FieldType.Double, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KENNZAHL_ID", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KENNZAHL_WERT", DataLayer.FieldType.Int32, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERTRETUNG", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "NUTZENDE", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ORT", DataLayer.FieldType.Text, 100, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "STATUS", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "TEILKATEGORIE", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // Reached only when every step has returned an empty string.
            return string.Empty;
        }
        
        /// <summary>
        /// Portfolio group: extend Gebaeude, then create or extend the Objekt*, Geb* and
        /// StrasseTeile tables in a fixed order, stopping at the first error. UpdateDb calls this
        /// only after finding Gebaeude, so the first step has no existence check.
        /// </summary>
        private static string UpdateDbPortfolio(string connectString, DataLayer.ProviderType dbProvider)
        {
            string tableName = "Gebaeude";
            string strRC = DataLayer.DbFieldAdd(tableName, "GPLAUS", DataLayer.FieldType.Text, 3, connectString, dbProvider);
            if (strRC.Length != 0)
            {
                return strRC;
            }
            tableName = "ObjektKinder";
            // Created only when it does not exist; an existing ObjektKinder is left unchanged.
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // The three ObjektMeldung tables are created in array order when they do not exist. A
            // failure on one table stops the loop before the next.
            string[] arrMeldung = { "ObjektMeldung", "ObjektMeldungMatrix", "ObjektMeldungPerson" };
            for (int x = 0; x < arrMeldung.Length; x++)
            {
                if (!DataLayer.DbTableExists(arrMeldung[x], connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
                {
                    string strColumnList = DataLayerSchema.DbTableGetColumnList(arrMeldung[x], dbProvider);
                    strRC = DataLayer.DbTableCreate(arrMeldung[x], strColumnList, connectString, dbProvider);
                    if (strRC.Length != 0)
                    {
                        return strRC;
                    }
                }
            }
            tableName = "ObjektFiles";
            // ObjektFiles is only extended here, never created.
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                // Ordner ändern bzw hinzufügen
                strRC = DataLayer.DbFieldAdd(tableName, "ORDNER", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // The same create-if-absent loop, for GebKontakte, GebSchaden and GebZugriff.
            string[] arrGeb = { "GebKontakte", "GebSchaden", "GebZugriff" };
            for (int x = 0; x < arrGeb.Length; x++)
            {
                if (!DataLayer.DbTableExists(arrGeb[x], connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
                {
                    string strColumnList = DataLayerSchema.DbTableGetColumnList(arrGeb[x], dbProvider);
                    strRC = DataLayer.DbTableCreate(arrGeb[x], strColumnList, connectString, dbProvider);
                    if (strRC.Length != 0)
                    {
                        return strRC;
                    }
                }
            }
            // GebKlasse, GebBauteile and GebPlanung follow a create-or-extend pattern. A new table
            // gets the full column list, which already contains the added columns, so the else
            // branch runs only for tables that existed before.
            tableName = "GebKlasse";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            else
            {
                strRC = DataLayer.DbFieldAdd(tableName, "TPDETAIL", DataLayer.FieldType.Memo1, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "GebBauteile";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            else
            {
                strRC = DataLayer.DbFieldAdd(tableName, "ZUSTAND", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "SANIERUNG", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ZUSTAND_JAHR", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "WHGID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ZNFAKTOR", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "BKP2", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "BKP3", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "WERT", DataLayer.FieldType.Int64, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "GebPlanung";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            else
            {
                strRC = DataLayer.DbFieldAdd(tableName, "WHGID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "TEILEID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "RECHNUNGSKREIS", DataLayer.FieldType.Text, 2, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "GebKataster";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "ObjektBewertung";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // StrasseTeile is extended only when it exists.
            tableName = "StrasseTeile";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                strRC = DataLayer.DbFieldAdd(tableName, "BKP3", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "WERTANTEIL", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Vertrag group: add columns to Vertrag, VertragArt, VertragSubjekt, VertragFile and
        /// VertragWorkflow when these tables exist, and create VertragFiles when it does not. Each
        /// block declares its own strRC, so no result carries over from one block to the next.
        /// </summary>
        private static string UpdateDbVerträge(string connectString, DataLayer.ProviderType dbProvider)
        {
            string tableName = "Vertrag";
            // Existence is checked again here, so this block is skipped if Vertrag does not exist
            // when the method runs.
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                // The 26 columns are added in a fixed order; the first non-empty result aborts the
                // rest of the group, including the other Vertrag* tables.
                string strRC = DataLayer.DbFieldAdd(tableName, "KUENDIGUNGVORLAUF", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERTRAGSPARTNER", DataLayer.FieldType.Text, 255, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "FILEAUSGABE", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "SERVICE_ANLAGETEIL", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERTRAGSNR", DataLayer.FieldType.Int32, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KUENDIGUNGDATEN", DataLayer.FieldType.Text, 255, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KUENDIGUNGERSTMALS", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERTRAGSROLLE", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "GRUNDBUCH", DataLayer.FieldType.Text, 255, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "GRDSTNRN", DataLayer.FieldType.Text, 255, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "TEILOBJEKT", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "STATUSAM", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERLBIS", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "VERLBIS_SORT", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KUENDIGUNGBIS", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KUENDIGUNGBIS_SORT", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "OBJEKTBEZ", DataLayer.FieldType.Text, 255, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "MWST", DataLayer.FieldType.Double, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "TAXID", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ErfasstDurch", DataLayer.FieldType.Text, 150, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ErfasstAm", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "INDEXIERUNG", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "INDEXSTAND", DataLayer.FieldType.Text, 7, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "INDEXBASIS", DataLayer.FieldType.Text, 4, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KOSTENAKONTO", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "INDEXPUNKTE", DataLayer.FieldType.Single, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "VertragArt";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "REIHENFOLGE", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "INKASSO", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "KONTO", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "VertragSubjekt";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "TYP", DataLayer.FieldType.Text, 1, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "DEFADR", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "VertragFile";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "DOCTEXT", DataLayer.FieldType.Memo1, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            // VertragFiles is the one table of this group that is created here; an existing
            // VertragFiles is not extended.
            tableName = "VertragFiles";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                string strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "VertragWorkflow";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "DateRemainder", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "DateRemainder2", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Projekte group: extend Projekt, KPunkt, ProjTermin and ProjKosten when they exist, and
        /// either create ProjFiles or add ORDNER to it.
        /// </summary>
        private static string UpdateDbProjekte(string connectString, DataLayer.ProviderType dbProvider)
        {
            string tableName = "Projekt";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "PRIORITY", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // BEURTEILUNG is added as Text of size 3000, the same arguments the Projekt
                // fragment passes to MapDataType.
                strRC = DataLayer.DbFieldAdd(tableName, "BEURTEILUNG", DataLayer.FieldType.Text, 3000, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "KPunkt";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                // neue Components
                string strRC = DataLayer.DbFieldAdd(tableName, "FARBCODE", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "LEVEL_ID", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "Hauptphase", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "Phase", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "Teilphase", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "Prozess", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "Teilprozess", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "ProjTermin";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "LAUFNR", DataLayer.FieldType.Int32, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // neue Components
                strRC = DataLayer.DbFieldAdd(tableName, "PARENT_ID", DataLayer.FieldType.Text, 40, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "ABGESCHLOSSEN", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "OVERLAY", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "FIXIERT", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "CollapseLevel", DataLayer.FieldType.Int16, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // Report-Changes (2)
                strRC = DataLayer.DbFieldAdd(tableName, "DATSTART_NEU", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "DATENDE_NEU", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "SORTSTART_NEU", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "SORTENDE_NEU", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // Report-Changes (2)
                strRC = DataLayer.DbFieldAdd(tableName, "DATSTART_ORIGINAL", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "DATENDE_ORIGINAL", DataLayer.FieldType.Text, 10, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                // DatumBeauftragt is added with FieldType.Date, whereas the ProjTermin fragment
                // writes the literal type DateTime for new tables.
                strRC = DataLayer.DbFieldAdd(tableName, "DatumBeauftragt", DataLayer.FieldType.Date, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            tableName = "ProjKosten";
            if (DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strRC = DataLayer.DbFieldAdd(tableName, "BEWILLIGT", DataLayer.FieldType.Int64, 0, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "PCODE", DataLayer.FieldType.Text, 1, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
                strRC = DataLayer.DbFieldAdd(tableName, "MCODE", DataLayer.FieldType.Text, 1, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }

            // ProjFiles follows create-or-extend: a new table gets ORDNER through the full column
            // list, and an existing one gets it added.
            tableName = "ProjFiles";
            if (!DataLayer.DbTableExists(tableName, connectString, dbProvider, DataLayerSchema.ColumnGesperrt.LC.ToString()))
            {
                string strColumnList = DataLayerSchema.DbTableGetColumnList(tableName, dbProvider);
                string strRC = DataLayer.DbTableCreate(tableName, strColumnList, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            else
            {
                // Ordner ändern bzw hinzufügen
                string strRC = DataLayer.DbFieldAdd(tableName, "ORDNER", DataLayer.FieldType.Text, 20, connectString, dbProvider);
                if (strRC.Length != 0)
                {
                    return strRC;
                }
            }
            return string.Empty;
        }
        
        #endregion

        /// <summary>
        /// Empty public constructor. Every other member is static, so an instance carries no state.
        /// </summary>
        public DataLayerSchema()
        {
        }

        public struct DbSchemaColumns
        {
            public const int ColName = 3;
            public const int ColType = 9;
            public const int ColSize = 13;
        }

        /// <summary>
        /// Strings equal to Type.FullName of bool, DateTime, double, int, long, short, float,
        /// string and decimal, so they can be compared with the FullName of a column's DataType.
        /// </summary>
        public struct DbColType
        {
            public const string sBoolean = "System.Boolean";
            public const string sDateTime = "System.DateTime";
            public const string sDouble = "System.Double";
            public const string sInteger = "System.Int32";
            public const string sLong = "System.Int64";
            public const string sShort = "System.Int16";
            public const string sSingle = "System.Single";
            public const string sString = "System.String";
            public const string sDecimal = "System.Decimal";
        }

        /// <summary>
        /// Tables whose key is a single ID VarChar column. GetKeyFieldsDef searches this list only
        /// after its explicit branches. The width is 40 unless the table is in the 20-wide group or
        /// is Portal_Areas (150). Adding a name here gives that table a key without touching the
        /// method. Entries are lowercased at comparison, so their casing here does not matter.
        /// </summary>
        private static string[] TableWithStandardKey = new string[] {
            "Portal_Accounts", "Portal_Users", "Portal_Guests", "Portal_Areas",
            "Journal", 
            "Adresse", "AdrMerkmale", "AdresseDok",
            "QmsPendenz", "Jumbo",
            "FibuBudget",
            "Textbausteine", "TextbausteineMatrix", 
            "RaumZeit", "RaumStdPlan", "RaumOpeningHours",
            "Raum", "RaumInfo", "Tarif",
            "RaumBelegt", "RaumBelegtSerien", "RaumBelDeleted", "RaumBelegtGruppen",
            "RaumMaterial", "RaumMaterialBelegt",
            "RaumLeistung", "RaumLeistungGebucht", "RaumLeistungPosition",
            "RaumImport",
            "Parzelle", "ParzRechte", "ParzNutzung",
            "Objekt", "ObjektKinder", "ObjektMerkmale", "ObjektBewertung", "ObjektTeile", "ObjektPlanung", "ObjektFiles",
            "ObjektMeldung", "ObjektMeldungMatrix", "ObjektMeldungPerson",
            "GebKlasse",
            "Gebaeude", "GebKataster", "GebEingang", "Wohnung", "GebRaum", "GebSchaden", "GebBauteile", "GebPlanung",
            "GebKontakte", "GebZugriff",
            "GebTeile", "GebTeileTermin",
            "Strasse", "StrasseTeile", "StrassePlanung",
            "Artikel", "ArtikelEinkauf", "ArtikelEinkaufPositionen", "ArtikelMarket", "FR_Donations", "FR_Campaigns",
            "KPunkt", "ProjTermin", "ProjKosten", "ProjBuchung", "ProjSubjekt", "ProjObjekt", "ProjObjektBauteile", "ProjFiles",
            "Stunden", "ZeitKarte", "StdZuschlag",
            "KeyPlan", "KeyPlanGebRel", "KeyNr",
            "Org_Organe", "Org_Rollen",
            "Portal_Handbuch", "MailVersand",
            "VertragArt", "Vertrag", "VertragFile", "VertragFiles", "VertragOptionen", "VertragObjekt", "VertragSubjekt", "VertragMutation", "VertragZahlungsplan", "VertragZahlungen", "VertragWorkflow" };
    }
}
