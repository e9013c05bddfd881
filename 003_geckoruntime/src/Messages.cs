/*
 * Fixed German message texts for technical and logic errors: a missing connection string, an empty
 * query, an unreadable record or file, a missing account or employee entry, a wrong file format
 * and a failed database update. The class holds only constants.
 */
namespace gecko.runtime
{
  public class Messages
  {
    // Technische Meldungen
    public const string NoConnectString = "Verbindungsparameter nicht definiert.";
    public const string cMeldungNoConnectString = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
    public const string cMeldungNoAnwenderMail = "E-Mail für das Anwenderkonto konnte nicht ermittelt werden.";

    public const string cNullTable = "Die Ausgabe-Tabelle konnte nicht aufbereitet werden.";
    public const string cQueryNoRecords = "Die Abfrage enthält keine Datensätze.";
    public const string cNullRecord = "Der Datensatz konnte nicht gelesen werden. Aktion abgebrochen.";
    public const string cNullFile = "Die Datei konnte nicht gelesen werden. Aktion abgebrochen.";

    public const string cMissingAccount = "Es konnte keine gültige Account ID ermittelt werden. Aktion abgebrochen.";

    public const string cMissingMitarbeiter = "Für Ihr Anwenderkonto ist kein Mitarbeiterkonto angelegt.";
    public const string cFileFormatPdf = "Dateiformat muss PDF sein.";
    public const string cFileFormatJpg = "Dateiformat muss JPG sein.";

    // Logik
    public const string cErrorDbUpdate = "Datensatz konnte nicht in der Datenbank aktualisiert werden.";
  }
}
