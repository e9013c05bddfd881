/*
 * Upgrade steps for the database, each a static method that takes a connection string and returns
 * an error text, empty when its table is missing. Preistabelle first adds the TARIF_ID column to
 * RaumBelegt and then fills it from RaumBelegtRelation, so the ALTER must succeed before the copy
 * runs. AufgabenInitAutoPrüfung runs a single bulk UPDATE on QmsPendenz.
 */
namespace gecko.runtime {
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Win32;

public class UpdateDB {

	#region Version 2.1.0

	/// <summary>
	/// Can run repeatedly: the column step is skipped when TARIF_ID already exists, and the copy
	/// rewrites the same values.
	/// </summary>
	public static string Preistabelle(string connectString) {
		DataLayer.ProviderType dbProvider = DataLayer.GetProviderType(connectString);
		if (!DataLayer.DbTableExists("RaumBelegt", connectString, dbProvider, "LC")) {
			return string.Empty;
		}
		string err = "";
		// Schritt 1: Neue Felder
		if (!DataLayer.DbFieldExists("RaumBelegt", "TARIF_ID", connectString, dbProvider)) {
			string query = "ALTER TABLE RaumBelegt";
			query += " ADD TARIF_ID VarChar(20)";
			DataLayer.DbOperationResult o1 = DataLayerSqlClient.ExecuteSqlCommand(query, connectString);
			// A failed ALTER ends the upgrade at once, since the UPDATE statements below need the
			// column.
			if (o1.ErrorMessage.Length != 0) {
				return o1.ErrorMessage;
			}
		}
		// Schritt 2: Daten kopieren
		{
			string query = "SELECT APPOINT_ID, TARIF_ID FROM RaumBelegtRelation";
			DataColumn[] dcls = null;
			DataTable dt = DataLayer.GetData(query, dcls, connectString, dbProvider, "", null);
			if (dt != null) {
				// Rows arrive in whatever order the query returns; if several relation rows share
				// an APPOINT_ID, the last one processed wins.
				foreach (DataRow dr in dt.Rows) {
					string appointId = Format.ToString(dr["APPOINT_ID"]);
					string tarifId = Format.ToString(dr["TARIF_ID"]);
					if (appointId.Length != 0 && tarifId.Length != 0) {
						query = "UPDATE RaumBelegt";
						// Doubling single quotes keeps a value such as O'B inside the literal. The
						// first failing UPDATE stops the loop and its message is returned, while
						// rows updated before it stay changed.
						query += " SET TARIF_ID='" + tarifId.Replace("'", "''") + "'";
						query += " WHERE ID='" + appointId.Replace("'", "''") + "'";
						DataLayer.DbOperationResult o1 = DataLayerSqlClient.ExecuteSqlCommand(query, connectString);
						if (o1.ErrorMessage.Length != 0) {
							err = o1.ErrorMessage;
							break;
						}
					}
				}
			} else {
				err = "DataTable konnte nicht erstellt werden.";
			}
		}
		return err;
	}

	/// <summary>
	/// Returns the UPDATE's error text, or empty when QmsPendenz does not exist.
	/// </summary>
	public static string AufgabenInitAutoPrüfung(string connectString) {
		DataLayer.ProviderType dbProvider = DataLayer.GetProviderType(connectString);
		if (!DataLayer.DbTableExists("QmsPendenz", connectString, dbProvider, "LC")) {
			return string.Empty;
		}
		// Setze MAHNUNG=FRIST, wenn MAHNUNG='-' UND FRIST weiter als 3 Tage in Zukunft ist
		DateTime now = DateTime.Today;
		// The cutoff is compared as text, so it orders correctly only when FRISTSORT uses the same
		// zero-padded year.month.day layout. The test is strict, so a deadline exactly three days
		// ahead is left alone.
		string dtA = now.AddDays(3).ToString("yyyy.MM.dd");
		string query = "UPDATE QmsPendenz";
		query += " SET MAHNUNG=FRIST";
		query += " WHERE MAHNUNG='-'";
		query = query + " AND FRISTSORT>'" + dtA + "'";
		// Rows whose STATUS is NULL also fail this comparison in SQL and stay unchanged.
		query += " AND STATUS<>'J'";
		DataLayer.DbOperationResult o1 = DataLayerSqlClient.ExecuteSqlCommand(query, connectString);
		return o1.ErrorMessage;
	}
	#endregion
}
}
