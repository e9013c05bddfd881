// 2018 02 22
/* INSTALL UILITIES
	
	installutil gecko.DbBatch.exe
	installutil /u gecko.DbBatch.exe
*/
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using System.Timers;
using System.Threading;
using System.Globalization;
using gecko.Lib;
using gecko.runtime;

namespace gecko.DbBatch
{
	/// <summary>
	/// Windows service that, once a day inside a time window, runs a sync for each configured
	/// connection file. OnStart reads the settings and starts a two-minute polling timer, and
	/// OnTimedEventMain decides on each tick whether to run. Settings come from the application
	/// config's appSettings.
	/// </summary>
	public class DbBatch : ServiceBase
	{
		private const string mEventLogSourceName = "gecko.DbBatch";
		private const string mServiceControllerName = "gecko.DbBatch";
		/// <summary>
		/// Set true while OnTimedEventMain processes connections; OnStop and OnShutdown read it to
		/// warn that the service stopped mid-run.
		/// </summary>
		private bool mbServiceIsRunning;
		private string mstrAppID = "NEST"; // ist NEST oder GEMOWIN
		// 1-x Verbindungen (primaere, sekundaere) behandeln
		private int mintMaxConnect;
		/// <summary>
		/// One slot per connection, sized by mintMaxConnect; a slot stays null when its key is
		/// empty or its file does not exist.
		/// </summary>
		private string[] mstrConfigFile;
		private System.Timers.Timer aTimerMain;
		private System.ComponentModel.IContainer components;
		private string mstrTimeDaily = "08:00";
		/// <summary>
		/// Holds the date of the last daily run so the window around mstrTimeDaily yields only one
		/// run per day; MinValue means no run yet.
		/// </summary>
		private DateTime mdtLastRunDaily = DateTime.MinValue;
		/// <summary>
		/// Stored as a negative day count, e.g. pTageMutation "30" becomes -30.
		/// </summary>
		private int mintDaysMutationBack = -365;
		/// <summary>
		/// Provider passed to the connection check in DbConnectString.
		/// </summary>
		private DataLayer.ProviderType mDbProvider = DataLayer.ProviderType.SqlServer;

		public DbBatch()
		{
			InitializeComponent();

			EventLog.Source = mEventLogSourceName;
			EventLog.Log = "Application";
			CanHandlePowerEvent = false;
			CanPauseAndContinue = false;
			CanShutdown = true;
			CanStop = true;
			AutoLog = true;

			// Creating an event source can fail, for example without sufficient rights; the
			// exception is swallowed so the service still constructs.
			try
			{
				if (!System.Diagnostics.EventLog.SourceExists(mEventLogSourceName))
				{
					System.Diagnostics.EventLog.CreateEventSource(mEventLogSourceName, "Application");
				}
			}
			catch
			{
			}
		}

		protected override void OnStart(string[] args)
		{
			try
			{
				Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("de-CH");
				Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de-CH");
				mbServiceIsRunning = false;
				// A second instance is built only to read settings; ReadMyAppSettings reads
				// ConfigurationManager.AppSettings and uses no instance state.
				DbBatch aApp = new DbBatch();
				// ToUpper makes the comparison with "NEST" and "GEMOWIN" case-insensitive; a
				// missing key gives "" rather than null.
				mstrAppID = aApp.ReadMyAppSettings("pAppID").ToUpper();
				// AnzahlMandanten
				mintMaxConnect = 1;
				string strValue = aApp.ReadMyAppSettings("pMaxConnect");
				if ((strValue.Length != 0) && (Validation.IsGanzzahl(strValue)))
				{
					mintMaxConnect = Convert.ToInt16(strValue);
					// A value of 0 falls back to one connection, so the array below is never
					// empty.
					if (mintMaxConnect == 0)
					{
						mintMaxConnect = 1;
					}
				}
				// Startzeit tgl.aktualisierung
				mstrTimeDaily = aApp.ReadMyAppSettings("pTime");
				// Tage Rueckwaerts Mutation
				mintDaysMutationBack = -60;
				strValue = aApp.ReadMyAppSettings("pTageMutation");
				if ((strValue.Length != 0) && (Validation.IsGanzzahl(strValue)))
				{
					mintDaysMutationBack = Convert.ToInt32(strValue) * -1;
				}

				// bestimme Startparameter zur tages. Aktualisierung
				mstrConfigFile = new string[mintMaxConnect];
				int j = 0;
				// j runs one ahead of i, so slot 0 reads pConfigFile_1; with pMaxConnect "3" the
				// keys pConfigFile_1 to pConfigFile_3 are read. The first empty key ends the loop,
				// leaving later slots null.
				for (int i = 0; i < mintMaxConnect; i++)
				// for each connect do
				{
					j++;
					strValue = aApp.ReadMyAppSettings("pConfigFile_" + j.ToString());
					// Abgleich wird nicht durchgefuehrt (Anzahl Verbindungen kleiner als max.Connect)
					if (strValue.Length == 0) { break; }
					
					string strFilename = strValue;
					if (File.Exists(strFilename))
					{
						mstrConfigFile[i] = strFilename;
					}
					else
					{
						EventLog.WriteEntry("Verbindung " + strFilename + ": No Permission or File not found.", EventLogEntryType.Warning);
					}
				}
				// melde Start des Dienstes im Log
				string strMessage = "Service gestartet." + Environment.NewLine;
				if (mstrAppID.Length != 0)
				{
					strMessage += "ID Fremdapplikation: " + mstrAppID + Environment.NewLine;
				}
				strMessage += "Aktualisierung täglich um " + mstrTimeDaily + Environment.NewLine;
				// melde max. Verarbeitung Mandanten im Log
				if (mstrAppID.Length != 0)
				{
					strMessage += "- Abgleich " + mintMaxConnect.ToString() + " Datenbanken aktiviert."
						+ Environment.NewLine;
				}
				else
				{
					strMessage += "- Abgleich Datenbanken nicht aktiviert." + Environment.NewLine;
				}
				EventLog.WriteEntry(strMessage);

				// setze Timer zur tgl. Aktualisierung der Datenbank
				aTimerMain = new System.Timers.Timer();
				aTimerMain.Elapsed += new ElapsedEventHandler(OnTimedEventMain);
				// With a two-minute interval, the ten-minute window checked in OnTimedEventMain is
				// hit by about five ticks.
				aTimerMain.Interval = 120000d;	// 2 Minuten
				aTimerMain.Enabled = true;
			}
			catch (Exception oException)
			{
				EventLog.WriteEntry("Service Fehler bei: {0} " + oException.Message + oException.StackTrace,
						 EventLogEntryType.Error);

				// Any startup error logs the exception and then stops this service through the
				// service controller, by its own name.
				ServiceController aService = new ServiceController(mServiceControllerName);
				try
				{
					aService.Stop();
				}
				finally
				{
					if (aService != null) aService.Dispose();
				}
			}
		}

		protected override void OnStop()
		{
			if (mbServiceIsRunning)
			{
				string strMessage = "Der Dienst wurde während der Aktualisierung beendet.";
				strMessage += " Diese Aktion kann zu einem Datenverlust führen.";
				EventLog.WriteEntry(strMessage, EventLogEntryType.Warning);
			}
			else
			{
				string strMessage = "Service gestoppt.";
				EventLog.WriteEntry(strMessage);
			}
		}

		protected override void OnShutdown()
		{
			if (mbServiceIsRunning)
			{
				string strMessage = "Shutdown: der Dienst wurde während der Aktualisierung heruntergefahren.";
				strMessage += " Diese Aktion kann zu einem Datenverlust führen.";
				EventLog.WriteEntry(strMessage, EventLogEntryType.Warning);
			}
			else
			{
				string strMessage = "Shutdown: Service stopped successfully.";
				EventLog.WriteEntry(strMessage);
			}
		}

		private string ReadMyAppSettings(string section)
		{
			string strValue = "";
			try
			{
				NameValueCollection appSettings = ConfigurationManager.AppSettings;
				// A missing key maps to "", so callers can test Length without a null check.
				strValue = appSettings[section] ?? "";
			}
			catch
			{
				strValue = "";
			}
			return strValue;

		}

		#region Aktualisierung Datenbank  =============================================================

		/// <summary>
		/// behandelt Startzeitpunkt des Abgleiches mit den Stammdaten
		/// </summary>
		/// <param name="source"></param>
		/// <param name="e"></param>
		protected void OnTimedEventMain(object source, ElapsedEventArgs e)
		{
			// Elapsed runs on a thread-pool thread, so the culture set in OnStart does not apply
			// here. It is set again so ToShortDateString and DateTime.Parse use the same de-CH
			// format.
			try
			{
				// setze Ländercode, Sprache 
				var ci = new System.Globalization.CultureInfo("de-CH");
				Thread.CurrentThread.CurrentCulture = ci;
				Thread.CurrentThread.CurrentUICulture = ci;
				#region check Uhrzeit
				// With pTime "08:00", a run happens on the first tick between 07:55 and 08:05, and
				// later ticks that day return at the mdtLastRunDaily check.
				if (mstrTimeDaily.Length != 0)
				{
					string strValue = DateTime.Today.ToShortDateString() + " " + mstrTimeDaily;
					DateTime dtActer = DateTime.Parse(strValue);
					DateTime dtTimeMax = dtActer.AddMinutes(5);
					DateTime dtTimeMin = dtActer.AddMinutes(-5);
					if (DateTime.Now < dtTimeMin)
					{
						// returne bis Start-Zeitbereich errreicht ist
						return;
					}
					if (DateTime.Now > dtTimeMax)
					{
						// returne bis Start-Zeitbereich errreicht ist
						return;
					}
					// nur ein Lauf pro Tag im Start-Zeitbereich
					if (mdtLastRunDaily == DateTime.Today)
					{
						return;
					}
					mdtLastRunDaily = DateTime.Today;

				}
				else
				{
					// With no pTime, any tick between 08:00 and 19:00 runs. There is no
					// once-per-day guard on this branch, so each such tick runs again once the
					// timer is re-enabled.
					string strValue = DateTime.Today.ToShortDateString() + " " + "19:00:00";
					DateTime dtTime1 = DateTime.Parse(strValue);
					strValue = DateTime.Today.ToShortDateString() + " " + "08:00:00";
					DateTime dtTime0 = DateTime.Parse(strValue);
					if (DateTime.Now > dtTime1)
					{
						// returne bis Start-Zeitbereich errreicht ist
						return;
					}
					if (DateTime.Now < dtTime0)
					{
						// returne bis Start-Zeitbereich errreicht ist
						return;
					}
				}
				#endregion 
				// ausreichenden Zeitbereicht erreicht (mind. 1-5 Minuten)
				aTimerMain.Enabled = false;
				mbServiceIsRunning = true;

				string strResultMessage = "";
				bool bErrorOccured = false;
				// melde im Log
				strResultMessage = "Verarbeitung von " + mintMaxConnect.ToString() + " Verbindungen gestartet.";
				EventLog.WriteEntry(strResultMessage, EventLogEntryType.Information);

				for (int i = 0; i < mintMaxConnect; i++)
				{
					int j = i + 1;
					// melde im Log
					EventLog.WriteEntry("Verarbeitung Verbindung_" + j.ToString() + " gestartet.");
					// Abfrage ConfigFile starten
					string strConfigFile = mstrConfigFile[i];
					// Slots left null in OnStart, from an empty key or a missing file, are
					// reported here instead of being processed.
					if (string.IsNullOrEmpty(strConfigFile))
					{
						strResultMessage = "ConfigFile_" + j.ToString() + " not defined.";
						EventLog.WriteEntry(strResultMessage, EventLogEntryType.Warning);
					}
					else
					{
						// Abgleich in gecko.Datenbank starten
						string strResult = "";
						// An application ID other than NEST or GEMOWIN leaves strResult empty, so
						// the connection is logged as finished without work.
						if (mstrAppID == "NEST")
						{
							// intentionally 'no interactive mode'
							gecko.Lib.Umsystem.Nest aNest = new gecko.Lib.Umsystem.Nest(true, "");
							strResult = aNest.Start(strConfigFile);
						}
						else if (mstrAppID == "GEMOWIN")
						{
							gecko.Lib.Umsystem.GemoWin aGemo = new gecko.Lib.Umsystem.GemoWin();
							strResult = aGemo.Start(strConfigFile);
						}
						// A non-empty string returned by Start is treated as an error message for
						// this connection.
						if (strResult.Length != 0)
						{
							// im Log melden
							strResultMessage = "Verarbeitung Verbindung_" + j.ToString() + ": " + strResult;
							EventLog.WriteEntry(strResultMessage, EventLogEntryType.Error);
							bErrorOccured = true;
						}
						else
						{
							strResultMessage = "Verarbeitung Verbindung_" + j.ToString() + " beendet.";
							EventLog.WriteEntry(strResultMessage);
						}
					}
				}
				// reset ServiceIsRunning
				mbServiceIsRunning = false;
				// wenn kein Mandant fehlerhaft -> Timer freigeben
				if (!bErrorOccured)
				{
					aTimerMain.Enabled = true;
				}
			}
			catch (Exception oException)
			{
				EventLog.WriteEntry("Service Fehler bei: {0} " + oException.Message + oException.StackTrace,
						 EventLogEntryType.Error);

				// An exception during a run is logged and the service stops itself, as in OnStart.
				ServiceController aService = new ServiceController(mServiceControllerName);
				try
				{
					aService.Stop();
				}
				finally
				{
					if (aService != null) aService.Dispose();
				}

			}
		}
		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ServiceName = "gecko.DbBatch";
		}
		/// <summary>
		/// Carries the connection string and the result of the connection check back from
		/// DbConnectString.
		/// </summary>
		private class IDbConnectionResult
		{
			internal string ErrorMessage { get; set; }
			internal string ConnectString { get; set; }
		}
		/// <summary>
		/// Reads the given key from the BAKO section of the INI file. Only when the value is
		/// non-empty and checkConnection is true does it store CheckConnectString's result for
		/// mDbProvider as ErrorMessage; otherwise ErrorMessage stays "".
		/// </summary>
		private IDbConnectionResult DbConnectString(string key, string configFile, bool checkConnection)
		{
			IDbConnectionResult aResult = new IDbConnectionResult();
			aResult.ErrorMessage = "";
			aResult.ConnectString = "";

			aResult.ConnectString = gecko.runtime.FormatValue.GetPrivateINIString("BAKO", key, "", configFile);
			if (aResult.ConnectString.Length != 0)
			{
				if (checkConnection)
				{
					aResult.ErrorMessage = gecko.runtime.DataLayer.CheckConnectString(aResult.ConnectString, mDbProvider);
				}
			}
			return aResult;
		}
	}
}
