/*
 * Static helpers that pull parts out of strings: substring positions, date parts, day and hour
 * spans, hour and minute numbers, ISO week numbers, path pieces, numbers without leading zeros and
 * key values from tag strings. Dates and times are checked with Validation first, and invalid
 * input yields a neutral value such as 0, an empty string or today rather than an exception.
 */
using System;
using System.IO; // Path

namespace gecko.runtime
{
  public class Extract
  {
    /// <summary>
    /// Gibt die letzte Index - Stelle von dem gesuchten String zurück
    /// </summary>
    /// <param name="value"></param>
    /// <param name="toSearchIn"></param>
    /// <returns></returns>
    public static int LastIndexOf(string value, string toSearchIn)
    {
      int lastIndex = -1;
      int count = 0;
      // The search resumes one character after each hit, so overlapping matches are found too; for
      // "." in "a.b.c" the hits are 1 and then 3, and 3 is returned, while no hit at all leaves
      // -1.
      while ((count = toSearchIn.IndexOf(value, count)) != -1)
      {
        lastIndex = count; count++;
      }
      return lastIndex;
    }

    /// <summary>
    /// Ermittelt den Wert vom übergebenen String nach der der Stelle index
    /// </summary>
    /// <param name="value"></param>
    /// <param name="lastIndex"></param>
    /// <returns></returns>
    public static string ValueAfterLastIndex(string value, int lastIndex)
    {
      // Index 3 in "a.b.c" gives "c"; -1, the no-match result of LastIndexOf, returns the input
      // whole.
      if (lastIndex != -1)
        value = value.Substring(lastIndex + 1, value.Length - (lastIndex + 1));

      return value;
    }

    public static int Jahr(string pDatum)
    {
      int iJahr = 0;
      if (Validation.IsDate(pDatum))
        iJahr = Convert.ToDateTime(pDatum).Year;

      return iJahr;
    }

    /// <summary>
    ///	y = year, m = month, d = day
    /// </summary>
    /// <param name="datum"></param>
    /// <param name="period"></param>
    /// <returns></returns>
    public static string DatePart(string datum, string period)
    {
      if (Validation.IsDate(datum))
      {
        DateTime dt = Format.ToDate(datum);
        if (period.ToLower() == "y")
          return dt.Year.ToString();
        else if (period.ToLower() == "m")
          return dt.Month.ToString().PadLeft(2, '0');
        else if (period.ToLower() == "d")
          return dt.Day.ToString().PadLeft(2, '0');
      }
      return string.Empty;
    }

    /// <summary>
    ///  errechnet aus 2 Datumsangaben die Anzahl Tage
    /// </summary>
    /// <param name="datumVon"></param>
    /// <param name="datumBis"></param>
    /// <returns></returns>
    public static int AnzahlTage(string datumVon, string datumBis)
    {
    
      DateTime dDatumVon = DateTime.Today;
      if (Validation.IsDate(datumVon))
        dDatumVon = Convert.ToDateTime(datumVon);

      DateTime dDatumBis = DateTime.Today;
      if (Validation.IsDate(datumBis))
        dDatumBis = Convert.ToDateTime(datumBis);

      // An invalid date on either side counts as today; the result is the whole-day part of the
      // span, negative when datumBis is earlier than datumVon.
      return dDatumBis.Subtract(dDatumVon).Days;
    }

    /// <summary>
    ///  errechnet aus 2 Zeitangaben die Anzahl Stunden
    /// </summary>
    /// <param name="zeitVon"></param>
    /// <param name="zeitBis"></param>
    /// <returns></returns>
    public static double AnzahlStunden(string zeitVon, string zeitBis)
    {
      double dStunden = 0;

      // The stored whole-day pair 00:01 to 23:59 counts as a full 24 hours; other valid times are
      // both read as times of today and subtracted, so 08:00 to 12:30 gives 4.5, and an end before
      // the start gives a negative value.
      if ((zeitVon == StringFormat.ZeitGanztagFirst) && (zeitBis == StringFormat.ZeitGanztagLast))
        dStunden = 24;
      else if ((Validation.IsZeit(zeitVon, false)) && (Validation.IsZeit(zeitBis, false)))
      {
        TimeSpan zeitSpanne = Convert.ToDateTime(zeitBis).Subtract(Convert.ToDateTime(zeitVon));
        dStunden = zeitSpanne.TotalHours;
      }

      return dStunden;
    }

    public static int[] StundeMinute(string zeit)
    {
      int[] iTime = { 0, 0 };
      if (Validation.IsZeit(zeit, false))
      {
        // Format.Zeit pads both parts, so "8:5" becomes "08:05" and yields {8, 5}; invalid input
        // leaves {0, 0}.
        zeit = Format.Zeit(zeit);
        if (zeit.Length > 0)
        {
          string[] sTime = zeit.Split(':');
          if (sTime.Length == 2)
          {
            iTime[0] = Convert.ToInt32(sTime[0]);
            iTime[1] = Convert.ToInt32(sTime[1]);
          }
        }
      }
      return iTime;
    }

    public static int WeekOfYearISO8601(System.DateTime date)
    {
      var day = (int)System.Globalization.CultureInfo.CurrentCulture.Calendar.GetDayOfWeek(date);
      // Moves the date to the Thursday of its Monday-based week (Sunday counts as day 7, so a
      // Sunday goes back three days) and takes that Thursday's week number under the
      // first-four-day rule, because the Thursday always lies in the year its ISO week belongs to.
      return System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(
        date.AddDays((4 - (day == 0 ? 7 : day))), System.Globalization.CalendarWeekRule.FirstFourDayWeek, System.DayOfWeek.Monday);
    }

    public static string FileName(string pathAndName)
    {
      try
      {
        string s = Path.GetFileName(pathAndName);
        return s;
      }
      catch
      { }

      return "";
    }

    public static string FilePath(string pathAndName)
    {
      try
      {
        string s = Path.GetDirectoryName(pathAndName);
        return s;
      }
      catch
      { }

      return "";
    }

    public static string FileNameWithoutExtension(string pathAndName)
    {
      try
      {
        string s = Path.GetFileNameWithoutExtension(pathAndName);
        return s;
      }
      catch
      { }

      return "";
    }

    public static string FileExtension(string pathAndName)
    {
      try
      {
        string s = Path.GetExtension(pathAndName);
        return s;
      }
      catch
      { }

      return "";
    }

    public static string NrOfString(string source)
    {
      // 1.a-b
      // 2/1
      // 3a
      // 4abc
      if (source.Trim().Length == 0)
        return source;

      if (Validation.IsGanzzahl(source))
        return source;

      string srtLeft = "";
      string[] split = { ".", "/" };

      for (int i = 0; i < split.Length; i++)
      {
        int index = source.IndexOf(split[i]);
        if (index != -1)
        {
          // Text up to and including the first "." (or, if there is none, the first "/") is kept
          // as is and only leading zeros after it are removed, so "1.05" gives "1.5", "2/01" gives
          // "2/1" and "007a" gives "7a".
          srtLeft = source.Substring(0, index + 1);
          source = source.Substring(index + 1);

          break;
        }
      }
      string strRight = source.TrimStart('0');

      return srtLeft + strRight;
    }

    public static string QueryTag(string tagString, string keyName)
    {
      string output = "";

      if (tagString == null)
        return output;

      // keyName hat die Form <keyname> + "¦" + "="
      int pos1 = tagString.IndexOf(keyName);
      if (pos1 != -1)
      {
        // Skips the key plus the one character after it: with key "K" in "K=abc;L=d" the slice up
        // to the next ";" is "K=abc" and the result is "abc"; a value of "-" or "--" comes back
        // empty.
        int offset = keyName.Length + 1;
        int pos2 = tagString.IndexOf(";", pos1 + offset);
        if (pos2 == -1)
          output = tagString.Substring(pos1, tagString.Length - pos1);
        else
          output = tagString.Substring(pos1, pos2 - pos1);

        output = output.Substring(offset, output.Length - offset);
        output = output.Trim();
        if (output == Constants.dbLeerSTRING1 || output == Constants.dbLeerSTRING2)
          output = "";
      }

      return output;
    }

  }
}
