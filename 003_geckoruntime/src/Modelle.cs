/*
 * Holds the runtime's shared data shapes plus two small database-backed helpers.
 * DatabaseConnectString looks up an account's CONNECTDB value in Portal_Accounts through
 * DataLayer, and falls back to the built-in portal-users connection when no connection string is
 * passed. Proxy.Get reads one proxy settings row from Mandant into a Server, and Proxy.Set turns
 * such a Server into a WebProxy, so Get's result is the natural input for Set. The remaining
 * nested classes are mutable property bags with no behavior of their own.
 */
namespace gecko.runtime {
using System.Data;
using System.Net;
using System.Collections;
using System.Data.SqlClient;
using Microsoft.Win32;
using System.Collections.Generic;

public class Modelle {


	/// <summary>
	/// Builds the portal-users connection string from two literal pieces on every read;
	/// DatabaseConnectString uses it whenever its own connectString argument is empty.
	/// </summary>
	public static string DatabaseConnectStringPortalUsers {
		get {
			string sRetVal = "Provider=SQLOLEDB.1;Data Source=db.example,1435";
			sRetVal += ";Initial Catalog=gecko_portalusers;User ID=<db-user>;password=<db-password>;Persist Security Info=False;";
			return sRetVal;
		}
	}

	/// <summary>
	/// Returns the CONNECTDB value stored for accountId. connectString picks the database to query,
	/// and an empty value (the default) means the portal-users connection. The lookup always uses
	/// the SQL Server provider, whatever the string contains.
	/// </summary>
	public static string DatabaseConnectString(string accountId, string connectString = "") {
		if (connectString.Length == 0) {
			connectString = DatabaseConnectStringPortalUsers;
		}
		DataLayer.ProviderType dbProvider = DataLayer.ProviderType.SqlServer;
		// The placeholder decides the WHERE syntax: with "@" the parameter is named after the
		// column, giving "... WHERE ID=@ID"; any other placeholder is written alone, as for
		// positional parameters.
		string par = DataLayer.GetParameterPlaceholder(connectString, dbProvider);
		ArrayList arFields = new ArrayList();
		string query = "SELECT CONNECTDB";
		query += " FROM Portal_Accounts";
		string field = "ID";
		// accountId travels as a key column value, not inside the SQL text, and GetKeyColumns
		// below turns the list into the parameter array.
		arFields.Add(DataLayer.GetDataColumn(field, accountId, false));
		if (par == "@") {
			query = query + " WHERE " + field + "=" + par + field;
		} else {
			query = query + " WHERE " + field + "=" + par;
		}
		DataColumn[] keys = DataLayer.GetKeyColumns(arFields);
		// Whatever GetSingleStringValue yields for an unknown account is passed straight through
		// to the caller.
		string ret = DataLayer.GetSingleStringValue(query, keys, connectString, dbProvider, "", null);
		return ret;
	}


	public class Proxy {

		/// <summary>
		/// Proxy settings as filled by Get. Set reads Adresse, UserName and UserKennwort through
		/// .Length, so those must not be null when UseProxy is true.
		/// </summary>
		public class Server {

			public bool UseProxy { get; set; }

			public bool BypassOnLocal { get; set; }

			public string Name { get; set; }

			public int Port { get; set; }

			public string UserName { get; set; }

			public string UserKennwort { get; set; }

			public string Domäne { get; set; }

			public string Adresse { get; set; }
		}


		/// <summary>
		/// Reads the proxy row of the SYSTEM entry in Mandant and maps its generic FLAG and FELD
		/// columns onto Server properties; returns null when no such row exists.
		/// </summary>
		public static Server Get(string connectString) {
			DataLayer.ProviderType dbProvider = DataLayer.ProviderType.SqlServer;
			string query = "SELECT * FROM Mandant";
			// The tab only separates tokens. The MODUL value is the PROXY enum member's name,
			// inserted as a quoted string literal.
			query += "\tWHERE ID='SYSTEM'";
			query += " AND MODUL='" + Enums.MandantGruppe.PROXY + "'";
			System.Data.DataRow r = DataLayer.GetDataRow(query, null, connectString, dbProvider, true, "", null);
			if (r != null) {
				Server srv = new Server();
				srv.UseProxy = false;
				// Only the exact text "1" switches a flag on; any other value, including empty,
				// leaves it false.
				if (Format.ToString(r["FLAG1"]) == "1") srv.UseProxy = true;
				srv.BypassOnLocal = false;
				if (Format.ToString(r["FLAG2"]) == "1") srv.BypassOnLocal = true;
				srv.Name = Format.ToString(r["FELD0"]);
				srv.Port = Validation.ToInteger(r["FELD1"]);
				srv.Domäne = Format.ToString(r["FELD2"]);
				srv.UserName = Format.ToString(r["FELD10"]);
				srv.UserKennwort = Format.ToString(r["FELD11"]);
				srv.Adresse = Format.ToString(r["FELD12"]);
				return srv;
			}
			return null;
		}

		/// <summary>
		/// Builds a WebProxy from srv, or returns null when UseProxy is false; no other property is
		/// read in that case.
		/// </summary>
		public static System.Net.WebProxy Set(Server srv) {
			System.Net.WebProxy wp = null;
			if (srv.UseProxy == true) {
				if (srv.Adresse.Length == 0) {
					if (srv.Port != 0) {
						wp = new System.Net.WebProxy(srv.Name, srv.Port);
					} else {
						wp = new System.Net.WebProxy(srv.Name);
					}
					wp.BypassProxyOnLocal = srv.BypassOnLocal;
				} else {
					// The string constructor parses Adresse as a URI, and the second argument sets
					// the bypass-on-local flag directly.
					wp = new System.Net.WebProxy(srv.Adresse, srv.BypassOnLocal);
				}
				// Credentials are attached when either user or password is non-empty, so a
				// password with an empty user still creates a NetworkCredential; Domäne goes along
				// even if empty.
				if (srv.UserName.Length != 0 || srv.UserKennwort.Length != 0) {
					System.Net.NetworkCredential cr = new System.Net.NetworkCredential(srv.UserName, srv.UserKennwort, srv.Domäne);
					wp.Credentials = cr;
				}
			}
			return wp;
		}
	}


	#region DB

	/// <summary>
	/// Carries an old and a new ID for TableName together with Relation and BereichID; nothing here
	/// validates them.
	/// </summary>
	public class RenameType {
		public string TableName { get; set; }
		public string Relation { get; set; }
		public string ID_Old { get; set; }
		public string ID_New { get; set; }
		public string BereichID { get; set; }
	}

	/// <summary>
	/// Same shape as RenameType, but with a single ID in place of the pair.
	/// </summary>
	public class DeleteType {
		public string TableName { get; set; }
		public string Relation { get; set; }
		public string ID { get; set; }
		public string BereichID { get; set; }
	}

	#endregion


	#region Stammdaten

	/// <summary>
	/// Members mirror column names one to one; B_AKTIV is a short, not a bool, so callers compare
	/// it against a number.
	/// </summary>
	public class LandType {
		public int LAND_ID { get; set; }
		public string ALPHA_CODE { get; set; }
		public short B_AKTIV { get; set; }
		public string BEZEICHNUNG { get; set; }
		public string ISO_CODE { get; set; }
	}

	public class PlzType {
		public int PLZ { get; set; }
		public short PLZZ { get; set; }
		public string PLZNAME { get; set; }
		public string KANTON { get; set; }
		public int PLZ_ID { get; set; }
		public int GDENR { get; set; }
		public int ORDNUNGSNUMMER_POST { get; set; }
		public string NAME_POLITICHE_GEM { get; set; }
		public short B_AKTIV { get; set; }
	}


	/// <summary>
	/// Date-like members such as GULTIGVON and GULTIGBIS are plain strings, so any ordering or
	/// validity check happens where they are consumed, not here.
	/// </summary>
	public class InternCodeType {
		public string GRUPPE { get; set; }
		public string ID { get; set; }
		public string BEZ { get; set; }
		public string GULTIGVON { get; set; }
		public string GULTIGBIS { get; set; }
		public string OPTION1 { get; set; }
		public string OPTION2 { get; set; }
		public string OPTION3 { get; set; }
		public string OPTION4 { get; set; }
		public string OPTION5 { get; set; }
		public string OPTION6 { get; set; }
	}


	public class BereichType {
		public string MODUL { get; set; }
		public string ID { get; set; }
		public string BEZ { get; set; }
		public string GULTIGVON { get; set; }
		public string GULTIGBIS { get; set; }
		public string KONTO1 { get; set; }
	}


	public class KontaktType {
		public string ID { get; set; }
		public string TYP { get; set; }
		public string FULLNAME1 { get; set; }
		public string SUCHBEGRIFF { get; set; }
		public string Adresszeile1 { get; set; }
		public string GULTIGBIS { get; set; }
		public string ANREDE { get; set; }
		public string GESCHLECHT { get; set; }
		public string TITEL { get; set; }
		public string RUFNAME { get; set; }
		public string NACHNAME { get; set; }
		public string ZIVILSTAND { get; set; }
		public string EMAIL { get; set; }
		public string GEBDATUM { get; set; }
		public string VERSICHERTENNR { get; set; }
		public string STRASSE { get; set; }
		public string PLZ { get; set; }
		public string ORT { get; set; }
		public string KANTON { get; set; }
		public string LAND { get; set; }
		public string ADRNREXT { get; set; }
		public bool DEFADR { get; set; }
	}


	public class ParzelleType {
		public string ID { get; set; }
		public int PARZNR { get; set; }
		public string GBKREISNR { get; set; }
	}

	public class GrundeigentümerType {
		public string PARZELLE_ID { get; set; }
		public string ADRESS_ID { get; set; }
		public string ART { get; set; }
		public int ANTEILZAEHLER { get; set; }
		public int ANTEILNENNER { get; set; }
		public string SubjektID { get; set; }
	}


	/// <summary>
	/// Mixes float members (VSATZ, BUDGET) with double members (the Es* values), so copying between
	/// them narrows or widens precision.
	/// </summary>
	public class StammCodeType {
		public string TYP { get; set; }
		public string ID { get; set; }
		public string BEZ { get; set; }
		public string GULTIGVON { get; set; }
		public string GULTIGBIS { get; set; }
		public string BEREICH { get; set; }
		public string GRUPPE1 { get; set; }
		public string GRUPPE2 { get; set; }
		public string FIBUKTO { get; set; }
		public string KORE { get; set; }
		public string KONTO { get; set; }
		public string VCODE { get; set; }
		public float VSATZ { get; set; }
		public string TAXID { get; set; }
		public string STATUS { get; set; }
		public string URL { get; set; }
		public string GRUPPE3 { get; set; }
		public string PERSNR { get; set; }
		public string KATEGORIE { get; set; }
		public double EsFERIEN { get; set; }
		public double EsFerienStd { get; set; }
		public double EsGLZ { get; set; }
		public double EsKOMP { get; set; }
		public double EsMAZ { get; set; }
		public string AUFTRAG { get; set; }
		public float BUDGET { get; set; }
		public string NOTIZ { get; set; }
		public string GRUPPE4 { get; set; }
		public string GRUPPE5 { get; set; }
		public string BASIS { get; set; }
		public string ME { get; set; }
	}


	public class StammJahrType {
		public string TYP { get; set; }
		public string ID { get; set; }
		public string JAHR { get; set; }
		public string STDPLAN { get; set; }
		public float PENSUM { get; set; }
		public float STDSOLL { get; set; }
		public float FERIENSTD { get; set; }
		public float FERIEN { get; set; }
		public float VSATZ { get; set; }
		public float LOHN { get; set; }
		public float MAXGLZ { get; set; }
		public float MINGLZ { get; set; }
	}

	public class StammMonatType {
		public string TYP { get; set; }
		public string ID { get; set; }
		public string JAHR { get; set; }
		public string MONAT { get; set; }
		public float PENSUM { get; set; }
		public float STDSOLL { get; set; }
	}

	public class StammAbschlussType {
		public string ID { get; set; }
		public string JAHR { get; set; }
		public string BUCHCODE { get; set; }
		public float SALDO { get; set; }
	}
	#endregion


	#region Stunden

	/// <summary>
	/// MONAT and TAG start as null; a caller must assign the lists before adding values.
	/// </summary>
	public class SollstundenTyp {
		public string ID { get; set; }
		public string JAHR { get; set; }
		public List<float> MONAT { get; set; }
		public List<float> TAG { get; set; }
		public string KALENDER { get; set; }
		public float MAXGLZ { get; set; }
		public float MINGLZ { get; set; }
		public float MAXKOM { get; set; }
		public string PZBEGIN { get; set; }
		public string PZENDE { get; set; }
		public string BZBEGIN1 { get; set; }
		public string BZENDE1 { get; set; }
		public string BZBEGIN2 { get; set; }
		public string BZENDE2 { get; set; }
		public int PZMINMITTAG { get; set; }
		public int PZMAXSTD { get; set; }
	}


	public class StundenzuschlagType {
		public string ID { get; set; }
		public string BEZ { get; set; }
		public string STDPLAN { get; set; }
		public string WOCHENTAGE { get; set; }
		public string VON { get; set; }
		public string BIS { get; set; }
		public float ZWERT { get; set; }
		public float GWERT { get; set; }
	}


	/// <summary>
	/// Quantities and rates are doubles while DATUM, VON and BIS stay strings, so any time
	/// arithmetic needs parsing by the consumer.
	/// </summary>
	public class StundenType {
		public string ID { get; set; }
		public string RESSOURCE { get; set; }
		public string KONTO { get; set; }
		public string AUFTRAG { get; set; }
		public string BEREICH { get; set; }
		public string PROJEKT { get; set; }
		public string KOST { get; set; }
		public string KTR { get; set; }
		public string DATUM { get; set; }
		public double MENGE { get; set; }
		public string ME { get; set; }
		public double ANSATZ { get; set; }
		public string BUCHTXT { get; set; }
		public string VON { get; set; }
		public string BIS { get; set; }
		public string NOTIZ { get; set; }
		public string VERRECH { get; set; }
		public string VERBUCHT { get; set; }
		public string OLENTRYID { get; set; }
		public string QMSMELDUNGID { get; set; }
		public short MEHRZEIT { get; set; }
		public double ZFAKTOR { get; set; }
		public double GFAKTOR { get; set; }
		public string GENR { get; set; }
		public string GEZNR { get; set; }
		public string GEBEREICH { get; set; }
		public string GEACCOUNT { get; set; }
		public double MENGE1 { get; set; }
		public string ME1 { get; set; }
		public string LC { get; set; }
		public string MDATUM { get; set; }
		public string BENUTZER { get; set; }
	}


	public class PräsenzzeitType {
		public string ID { get; set; }
		public string RESSOURCE { get; set; }
		public string DATUM { get; set; }
		public string LFNR { get; set; }
		public string FZ { get; set; }
		public string VON { get; set; }
		public string BIS { get; set; }
		public string BUCHTXT { get; set; }
		public string VERBUCHT { get; set; }
		public string BUCHCODE { get; set; }
		public string ZEITART { get; set; }
		public string LC { get; set; }
		public string MDATUM { get; set; }
		public string BENUTZER { get; set; }
	}


	public class SpesenType {
		public string ID { get; set; }
		public string RESSOURCE { get; set; }
		public string TYP { get; set; }
		public string POS { get; set; }
		public string KONTO { get; set; }
		public string BEZ { get; set; }
		public string AUFTRAG { get; set; }
		public string BEREICH { get; set; }
		public string BUCHDT { get; set; }
		public double MENGE { get; set; }
		public string ME { get; set; }
		public double ANSATZ { get; set; }
		public double BETRAG { get; set; }
		public string BUCHTXT { get; set; }
		public string VCODE { get; set; }
		public string BASIS { get; set; }
		public string MODUL { get; set; }
		public string VERBUCHT { get; set; }
		public string TAXID { get; set; }
		public string LC { get; set; }
		public string MDATUM { get; set; }
		public string BENUTZER { get; set; }
	}


	#endregion

	#region Prozesse

	/// <summary>
	/// CONTENTSIZE is stored separately from CONTENT, and nothing here keeps it equal to the array
	/// length.
	/// </summary>
	public class DokumentTyp {
		public string FALLID { get; set; }
		public string ZNR { get; set; }
		public string ID { get; set; }
		public string BEZ { get; set; }
		public string TYP { get; set; }
		public string CONTENTTYPE { get; set; }
		public int CONTENTSIZE { get; set; }
		public byte[] CONTENT { get; set; }
	}

	/// <summary>
	/// Kontakte and Dokumente default to null, so both lists must be created before items are
	/// added.
	/// </summary>
	public class DossierType {
		public string ID { get; set; }
		public string ZNR { get; set; }
		public string BEZ { get; set; }
		public string BEZ2 { get; set; }
		public string OBJADR { get; set; }
		public string ORTSTEIL { get; set; }
		public string PARZSTR1 { get; set; }
		public string EINGANG { get; set; }
		public string AUFLVON { get; set; }
		public string AUFLBIS { get; set; }
		public string ABSCHLUSS { get; set; }
		public List<KontaktType> Kontakte { get; set; }
		public List<DokumentTyp> Dokumente { get; set; }
	}

	#endregion

}

}
