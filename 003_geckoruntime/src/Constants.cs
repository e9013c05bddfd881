/*
 * Shared string and character constants for the runtime: currency and unit abbreviations, default
 * IDs, the dash placeholders that stand for an empty database value, separators for query tags,
 * paths and URLs, tab and control characters, web addresses, and, in the nested gINI struct, the
 * section and key names looked up in the settings file.
 */
namespace gecko.runtime
{
  public class Constants
  {
    public const string WE = "CHF";
    public const string Stunden = "Std";
    public const string Reservation = "Rsv";
    public const string DefaultAccountID = "Default";
    public const string DefaultAreaID = "SYSTEM";
    public const string Unbekannt = "Unknown";
    public const string DateSeparator = ".";
    public const string TimeSeparator = ":";

    /// <summary>
    /// Extract.QueryTag compares an extracted value with dbLeerSTRING1 and dbLeerSTRING2 and
    /// returns an empty string on a match, so these two dashes act as the stored form of no value.
    /// </summary>
    public const string dbLeerSTRING1 = "-";
    public const string dbLeerSTRING2 = "--";
    public const string dbLeerSTRING3Points = "...";
    public const string Hochkomma1 = "'";
    public const string Gänsefüsschen = "\"";

    public const string SEP_QueryTag = "¦";
    public const string SEP_DIR = "\\";
    public const string SEP_URLDIR = "/";

    public const char Tab = '\t';
    public const char CRExcel = '\n';
    public const char CRWord = '\r';
    public const char CRSmooth = (char)0x0B;


    // Website
    public const string UrlGeckoWebhostingV9 = @"https://product.example";
    public const string UrlOnLineHelpDefault = @"https://vendor.example/Help.aspx";
    public const string UrlOnLineHelpFaqWindows = @"https://vendor.example/faqWindows.aspx";
    public const string UrlUpdatePage = @"https://vendor.example/download.aspx?id=updatev8";
    public const string UrlGoogleMap = @"https://vendor.example/Map.htm";

    /// <summary>
    /// The iSYSTEM and pConnect values equal the literals that FormatValue.CurrentConnectString
    /// passes to GetPrivateINIString, so renaming either side breaks the connection-string lookup.
    /// </summary>
    public struct gINI
    {
      public const string iSYSTEM = "SYSTEM";
      public const string iEXCEL = "EXCEL";
      public const string iFIBU = "FIBU";
      public const string pPathConfig1 = "pPathConfig";
      public const string pConnect = "pConnect";
      public const string pFirma = "pFirma";
      public const string PathData = "pPathData";
      public const string PathRpt = "pPathRPT";
      public const string PathVorlagen = "pPathVorlagen";
      public const string pLizenznehmer = "Ln";   // 13.10.2018 based on INIFiles class swapped to XmlBase / "settings.xml" file 

      public const string pSMTPServer = "pSMTP";

      public const string DmsProvider = "pDMS";
      public const string DmsAusgabeDirectory = "pDMS_OutputDir";
      public const string DmsConfigFile = "pDmsConfigFile";

      public const string ConnectExtPZ = "pConnectExtPZ";

      public const string pDbProvider = "pProvider";

      public const string pExcelProvider = "pProvider"; // im ExcelSection!
      public const string pExcelVersion = "pVersion";
      public const string pOfficeVersion = "pOfficeVersion";
    }
  }
}
