/*
 * Shared format patterns for dates, times and amounts, plus fixed time values; the stored
 * whole-day bounds 00:01 and 23:59 are the pair that Extract.AnzahlStunden counts as 24 hours.
 */
namespace gecko.runtime
{
  public class StringFormat
  {
    public const string Datum = "dd.MM.yyyy";
    public const string DatumLang = "d. MMMM yyyy";
    public const string SortDatum = "yyyy.MM.dd"; // damit umgedrehte Datumanassungen richtig sortiert werden
    public const string DatumSQL = "yyyy-MM-dd";
    public const string Zeit = "HH:mm";
    public const string ZeitSQL = "HH:mm:ss";
    public const string Jahr = "yyyy";
    public const string ZeitLeer = "00:00";
    public const string ZeitGanztagFirst = "00:01";  // ist DB-Standard für Ganztag
    public const string ZeitGanztagLast = "23:59";
    /// <summary>
    /// Display forms of the stored whole-day bounds.
    /// </summary>
    public const string ZeitGanztagFirstFriendly = "00:00";
    public const string ZeitGanztagLastFriendly = "24:00";
    public const string Zahl = "#,##0.00";
    public const string Betrag = "#,##0.00";
    public const string BetragTSD = "#,##0";
  }
}
