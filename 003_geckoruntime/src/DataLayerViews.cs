/*
 * Creates two SQL Server views over building entrances, v_BuildingEntrance and v_Haupteingang,
 * whose SELECT text is identical apart from the view name. Each method drops its view, recreates
 * it and returns only the error text of the CREATE. ViewColumnsHaupteingang lists the column names
 * the views expose.
 */
namespace gecko.runtime
{
    public class DataLayerViews
    {

        #region ViewBuildingEntrance
        public const string v_BuildingEntrance = "v_BuildingEntrance";
        public static string CreateViewBuildingEntrance(string connectString, DataLayer.ProviderType pt)
        {
            // The result of the DROP is overwritten without being read, so a view that does not
            // exist yet does not stop the CREATE.
            string sql = "DROP VIEW v_BuildingEntrance";
            DataLayer.DbOperationResult result = DataLayer.ExecuteSqlCommand(sql, connectString, pt);
            sql = "CREATE VIEW [dbo].[v_BuildingEntrance]";
            sql = sql + " AS SELECT ";
            // STRASSE joins the street and the house number, with hyphens removed from the number.
            // For example, GSTR "Bahnweg" and GEINR "4-a" give "Bahnweg 4a".
            sql = sql + "GebEingang.GSTR + ' ' + REPLACE(GebEingang.GEINR, '-', '') AS STRASSE";
            sql = sql + ", GebEingang.GSTR";
            sql = sql + ", REPLACE(GebEingang.GEINR,'-', '') AS GEINR";
            sql = sql + ", GebEingang.GEBID";
            sql = sql + ", GebEingang.STRID";
            sql = sql + ", Strasse.SPLZNAME AS ORT";
            sql = sql + " FROM GebEingang";
            // The LEFT JOIN keeps entrances that have no matching street row; for those rows, ORT
            // is NULL.
            sql = sql + " LEFT JOIN Strasse ON GebEingang.STRID=Strasse.ID";
            // Only rows with entrance number '00' whose LC is not 'J' are included.
            sql = sql + " WHERE GebEingang.EINGNR='00'";
            sql = sql + " AND GebEingang.LC<>'J'";
            // Grouping on every selected source column collapses duplicate entrance rows into one
            // row per combination of values.
            sql = sql + " GROUP BY GebEingang.GEBID";
            sql = sql + ", GebEingang.GSTR";
            sql = sql + ", GebEingang. GEINR";
            sql = sql + ", GebEingang. STRID";
            sql = sql + ", Strasse.SPLZNAME";
            result = DataLayer.ExecuteSqlCommand(sql, connectString, pt);
            return result.ErrorMessage;

        }
        #endregion

        #region ViewGebäudeHaupteingang
        public const string v_Haupteingang = "v_Haupteingang";

        public static string CreateViewGebäudeHaupteingang(string connectString, DataLayer.ProviderType pt)
        {
            string sql = "DROP VIEW v_Haupteingang";
            DataLayer.DbOperationResult result = DataLayer.ExecuteSqlCommand(sql, connectString, pt);
            sql = "CREATE VIEW [dbo].[v_Haupteingang]";
            sql = sql + " AS SELECT ";
            sql = sql + " GebEingang.GSTR + ' ' + REPLACE(GebEingang.GEINR, '-', '') AS STRASSE";
            sql = sql + ", GebEingang.GSTR";
            sql = sql + ", REPLACE(GebEingang.GEINR,'-', '') AS GEINR";
            sql = sql + ", GebEingang.GEBID";
            sql = sql + ", GebEingang.STRID";
            sql = sql + ", Strasse.SPLZNAME AS ORT";
            sql = sql + " FROM GebEingang";
            sql = sql + " LEFT JOIN Strasse ON GebEingang.STRID=Strasse.ID";
            sql = sql + " WHERE GebEingang.EINGNR='00'";
            sql = sql + " AND GebEingang.LC<>'J'";
            sql = sql + " GROUP BY GebEingang.GEBID, GebEingang.GSTR";
            sql = sql + ", GebEingang. GEINR";
            sql = sql + ", GebEingang. STRID";
            sql = sql + ", Strasse.SPLZNAME";
            result = DataLayer.ExecuteSqlCommand(sql, connectString, pt);
            return result.ErrorMessage;
        }

        /// <summary>
        /// These constants match the column aliases that both views produce, so code reading the
        /// views can use them instead of literal names.
        /// </summary>
        public struct ViewColumnsHaupteingang
        {
            public const string STRASSE = "STRASSE";
            public const string GEBID = "GEBID";
            public const string GSTR = "GSTR";
            public const string GEINR = "GEINR";
            public const string ORT = "ORT";
            public const string STRID = "STRID";
        }
        #endregion

    }
}
