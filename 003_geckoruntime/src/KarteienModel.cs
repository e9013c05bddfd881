/*
 * Holds column-name constants for postal-code tables and one lookup, OrtsnameForPlz, which returns
 * the place name for a postal code from the view v_plz_neu.
 */
using System;

namespace gecko.runtime
{
    public class KarteienModel
    {
        public KarteienModel()
        { }

        public class PLZ
        {
            public struct DefTbl
            {
                public const string ID = "ID";
                public const string ZNR = "ZNR";
                public const string ORT = "ORT";
                public const string ORTSNAME_LANG = "ORTSNAME_LANG";
                public const string KANTON = "KANTON";
                public const string LAND = "LAND";
                public const string GEMEINDE_ID = "GEMEINDE_ID";
                public const string PLZ_ID_BFS = "PLZ_ID_BFS";
                public const string NAME_POLITISCH = "NAME_POLITISCH"; 
                public const string ORDNUNGSNUMMER_POST = "ORDNUNGSNUMMER_POST";
            }
            private const string cTableName = "v_plz";


            public struct DefTblShared
            {
                public const string PLZ = "PLZ";
                public const string ZUSATZZIFFER_POST = "ZUSATZZIFFER_POST";
                public const string NAME_ORT = "NAME_ORT";
                public const string KANTON = "KANTON";
                public const string GEMEINDE_ID = "GEMEINDE_ID";
                public const string B_AKTIV = "B_AKTIV";
                public const string ORDNUNGSNUMMER_POST = "ORDNUNGSNUMMER_POST";

                public const string PLZ_ID = "PLZ_ID";
                public const string NAME_POLITICHE_GEM = "NAME_POLITICHE_GEM";
            }

            /// <summary>
            /// Returns "" without querying when the connection string is empty. Otherwise it
            /// returns whatever DataLayer.GetSingleStringValue yields, with "" passed as its last
            /// argument.
            /// </summary>
            public static string OrtsnameForPlz(string plz, string connectString)
            {
                if (connectString.Length == 0)
                {
                    return "";
                }
                string sSQLt = "SELECT NAME_ORT";
                sSQLt = sSQLt + " FROM v_plz_neu";
                // A null code becomes an empty literal and single quotes are doubled, so the value
                // stays inside one SQL string.
                sSQLt = sSQLt + " WHERE PLZ='" + (plz ?? "").Replace("'", "''") + "'";
                // Only active entries with a non-zero ORDNUNGSNUMMER_POST are considered. They are
                // ordered by ZUSATZZIFFER_POST, so several places that share a code come back in a
                // fixed order.
                sSQLt = sSQLt + " AND B_AKTIV=1";
                sSQLt = sSQLt + " AND ORDNUNGSNUMMER_POST<>0";
                sSQLt = sSQLt + " ORDER BY ZUSATZZIFFER_POST";
                // The provider is fixed to SqlServer here, whatever database the connection string
                // points to.
                string ort = DataLayer.GetSingleStringValue(sSQLt, null, connectString, DataLayer.ProviderType.SqlServer, "");
                return ort;
            }

        }



    }
}
