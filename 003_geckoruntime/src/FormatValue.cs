/*
 * Date arithmetic helpers, a lookup in an XML settings file and a builder for an SQL IN list of
 * recent dates. CurrentConnectString reads through GetPrivateINIString, which returns the given
 * default on any failure.
 */
using System;
using System.Xml;  // zum Laden der INI-Settings
using System.Net.Mail;

namespace gecko.runtime
{
  /// <summary>
  /// Diverse FormatFunktionen 
  /// </summary>
  public class FormatValue
  {
    public static string NewGUID()
    {
      return Guid.NewGuid().ToString();
    }

    /// <summary>
    /// liefert zum Datum den Wochenbeginn
    /// </summary>
    /// <param name="xDatum"></param>
    /// <returns></returns>
    public static DateTime StartOfWeek(DateTime xDatum)
    {
      // Monday gives an offset of 0 and Sunday, DayOfWeek 0, gives 6; the time of day is dropped.
      int iDiff = ((7 + ((int)xDatum.DayOfWeek - 1)) % 7);
      return xDatum.AddDays(-1 * iDiff).Date;
    }

    /// <summary>
    /// liefert den letzten Tag des aktuellen Monats
    /// </summary>
    /// <param name="dtDate"></param>
    /// <returns></returns>
    public static int LastDayOfMonth(DateTime dtDate)
    {
      return (GetLastDayOfMonth(dtDate).Day);
    }

    /// <summary>
    /// liefert den letzten Tag des aktuellen Monats
    /// </summary>
    /// <param name="dtDate"></param>
    /// <returns></returns>
    public static DateTime GetLastDayOfMonth(DateTime dtDate)
    {
      DateTime dtTo = dtDate;
      dtTo = dtTo.AddMonths(1);
      // The 31st plus one month is clamped to the next month's end, and going back by that day
      // number lands on the original month's last day; the time of day is kept.
      dtTo = dtTo.AddDays(-(dtTo.Day));
      return dtTo;
    }

    public static string CurrentConnectString(string strFileName)
    {
      string conStr = GetPrivateINIString("SYSTEM", "pConnect", "", strFileName);
      return conStr;
    }

    public static string GetPrivateINIString(string strCategory, string strItem, string strDefault, string strFileName)
    {
      string fileName = strFileName;
      XmlDocument doc = new XmlDocument();
      doc.XmlResolver = null;

      try
      {
        doc.Load(fileName);

        XmlNode node;
        XmlElement root = doc.DocumentElement;
        // Matches a root child named after the category whose id child has the text strItem, and
        // returns its second child node trimmed; a missing file or node, or a quote in strItem,
        // ends in the catch and returns strDefault.
        node = root.SelectSingleNode(strCategory + "[id='" + strItem + "']");
        if (node != null)
        {
          string output = node.ChildNodes[1].InnerText.ToString().Trim();
          return output;
        }

        return strDefault;
      }
      catch
      {
        return strDefault;
      }
    }


    public static string InRangeDatesRecently(int maxDaysBack = 7)
    {
      string strInRange = " IN (";
      // Lists yesterday back to maxDaysBack days ago and then today, each as dd.MM.yyyy, so 2
      // gives three dates and 0 gives only today.
      for (int i = 1; i <= maxDaysBack; i++)
        strInRange = strInRange + "'" + DateTime.Today.AddDays(i * -1).ToString("dd.MM.yyyy") + "',";
      strInRange = strInRange + "'" + DateTime.Today.ToString("dd.MM.yyyy") + "'";
      strInRange = strInRange + ")";
      return strInRange;
    }

  }
}
