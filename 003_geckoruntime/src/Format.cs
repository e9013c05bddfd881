/*
 * Converts values between strings, dates and SQL text. Single values are trimmed and the dash
 * placeholders "-" and "--" become empty strings; dates are parsed with the current culture, fall
 * back to today when unparseable, and are formatted with fixed patterns or the de-CH culture.
 * Lists and table columns are joined into separated strings or quoted SQL IN lists, and amounts
 * are rounded to 0.05 or to whole hundreds or thousands.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Globalization;

namespace gecko.runtime
{
  /// <summary>
  /// Diverse Konverter-Funktionen
  /// </summary>
  public class Format
  {
    /// <summary>
    /// Same key extraction as Extract.QueryTag, but returns an empty string when either argument is
    /// null or empty.
    /// </summary>
    private static string QueryTag(string valueToSearchIn, string valueToFind)
    {
      if ((valueToSearchIn != null) && (valueToFind != null) && (valueToSearchIn.Length > 0) && (valueToFind.Length > 0))
      {
        // valueToFind hat die Form <keyname> + "¦" + "="
        int pos1 = valueToSearchIn.IndexOf(valueToFind);
        if (pos1 != -1)
        {
          int offset = valueToFind.Length + 1;
          int pos2 = valueToSearchIn.IndexOf(";", pos1 + offset);
          string output = "";
          if (pos2 == -1)
            output = valueToSearchIn.Substring(pos1, valueToSearchIn.Length - pos1);
          else
            output = valueToSearchIn.Substring(pos1, pos2 - pos1);

          output = output.Substring(offset, output.Length - offset);
          output = output.Trim();
          if (output == "-" || output == "--")
            output = "";

          return output;
        }
      }
      return string.Empty;
    }


    public static string ToString(object value)
    {
      try
      {
        // A null value throws at value.ToString() and is caught, giving an empty string; an
        // exception from the value's own ToString ends the same way.
        string s = value.ToString();
        if (string.IsNullOrEmpty(s))
          return string.Empty;

        s = s.Trim();
        if (s == "-" || s == "--")
          return string.Empty;
      }
      catch
      {
        return string.Empty;
      }

      // Reached only when the trimmed text is neither empty nor a dash placeholder, so " 12 "
      // gives "12" while " -- " gave an empty string above.
      return value.ToString().Trim();
    }

    internal static string StringValue(string value)
    {
      value = value.Trim();
      if (string.IsNullOrEmpty(value))
        return string.Empty;
      if (value == "-" || value == "--")
        return string.Empty;

      return value;
    }


    /// <summary>
    /// Selects the pattern in ToDateString; members ending in SameYear leave out the year, and
    /// Datum has no branch of its own, so it uses the default dd.MM.yyyy.
    /// </summary>
    public enum FormatProvider
    {
      Datum,   // CH Norm
      DatumLang,  // CH ausgeschrieben
      DatumMonatLangSameYear,
      DatumMonatKurzSameYear,
      DatumMonatLang,   // CH ausgeschrieben
      DatumMitWochentag1, // xxx yyy zzz
      DatumMitWochentagShortAndMonatLang,  // xxx yyy zzz
      DatumMitWochentagLangAndMonatShort,   // xxxxxxxxxx yyy zzz
      DatumMitWochentagLangAndMonatLang,    // xxxxxxxxxx yyyyyyyy zzz
      DatumMitWochentagLangAndMonatLangSameYear,
      DatumMitWochentagSameYear,
      DatumMitWochentagUndMonatShortSameYear,
      WochentagUndTag,
      Wochentag,
      WochentagShort,
      MonatShortName,
      MonatFullName,
      MonatJahr,
      MonatFullNameJahr
    }


    /// <summary>
    /// Wandelt das Datum in ein tt.MM.yyyy um
    /// </summary>
    /// <param name="datum"></param>
    /// <returns></returns>
    public static DateTime ToDate(object datum)
    {
      // An empty or unparseable value returns today instead of failing; TryParse only tests the
      // text, and Convert.ToDateTime then converts it with the same current culture.
      if (string.IsNullOrEmpty(datum.ToString()))
        return DateTime.Today;

      DateTime d;
      bool changedDate = DateTime.TryParse(datum.ToString(), out d);
      if (changedDate)
        return Convert.ToDateTime(datum);
      else
        return DateTime.Today;
    }

    public static string ToDateTimeSqlString(object datum, bool isEndDate = false)
    {
      // Defaults to today at midnight, also when isEndDate is set; a parsed date gets
      // T00:00:00.000, or T23:59:59.000 as an end date so that a range ending on that day covers
      // the whole day.
      string s = DateTime.Today.ToString("yyyy-MM-ddT00:00:00.000");
      string input = datum.ToString();
      if (!string.IsNullOrEmpty(input))
      {
        DateTime dt;
        bool changedDate = DateTime.TryParse(datum.ToString(), out dt);
        if (changedDate)
        {
          if (isEndDate)
            s = Convert.ToDateTime(datum).ToString("yyyy-MM-dd") + "T23:59:59.000";
          else
            s = Convert.ToDateTime(datum).ToString("yyyy-MM-dd") + "T00:00:00.000";
        }
      }
      return s;
    }


    /// <summary>
    /// in deutscher Schreibweise (d. MMMM yyyy; z.B. 10. Dezember 2008)
    /// </summary>
    /// <param name="datum"></param>
    /// <returns></returns>
    public static string ToLongDateString(DateTime datum)
    {
      // The de-CH culture is set explicitly, so month names stay German whatever the current
      // culture is.
      System.Globalization.CultureInfo DateFormatOld = new System.Globalization.CultureInfo("de-CH");
      return datum.ToString("d. MMMM yyyy", DateFormatOld);
    }



    public static string ToDateString(object datum, FormatProvider fm)
    {
      DateTime dt;
      bool changedDate = DateTime.TryParse(datum.ToString(), out dt);
      DateTime d = DateTime.Today;
      if (changedDate)
        d = Convert.ToDateTime(datum);

      string format = "dd.MM.yyyy";
      if (fm == FormatProvider.DatumLang)
      {
        // The month-name length is measured in the current culture; a full name under five
        // characters is written whole, a longer one is cut to its abbreviation plus a period, so a
        // four-letter name stays and an eight-letter one becomes the MMM. form.
        if (d.ToString("MMMM").Length < 5)
        {
          format = "d. MMMM yyyy";
        }
        else
        {
          format = "d. MMM. yyyy";
        }
      }
      else if (fm == FormatProvider.DatumMonatLangSameYear)
        format = "d. MMMM";
      else if (fm == FormatProvider.DatumMonatKurzSameYear)
        format = "d. MMM.";
      else if (fm == FormatProvider.DatumMonatLang)
        format = "d. MMMM yyyy";
      else if (fm == FormatProvider.DatumMitWochentag1)
      {
        if (d.ToString("MMMM").Length < 5)
          format = "ddd d. MMMM yyyy";
        else
          format = "ddd d. MMM. yyyy";
      }
      else if (fm == FormatProvider.DatumMitWochentagShortAndMonatLang)
        format = "ddd d. MMMM yyyy";
      else if (fm == FormatProvider.DatumMitWochentagLangAndMonatShort)
      {
        if (d.ToString("MMMM").Length < 5)
          format = "dddd, d. MMMM yyyy";
        else
          format = "dddd, d. MMM. yyyy";
      }
      else if (fm == FormatProvider.DatumMitWochentagLangAndMonatLang)
        format = "dddd, d. MMMM yyyy";
      else if (fm == FormatProvider.DatumMitWochentagLangAndMonatLangSameYear)
        format = "dddd, d. MMMM";
      else if (fm == FormatProvider.DatumMitWochentagSameYear)
        format = "ddd, d. MMMM";
      else if (fm == FormatProvider.DatumMitWochentagUndMonatShortSameYear)
      {
        if (d.ToString("MMMM").Length < 5)
          format = "ddd d. MMMM";
        else
          format = "ddd d. MMM.";
      }
      else if (fm == FormatProvider.WochentagUndTag)
        format = "ddd d.";
      else if (fm == FormatProvider.Wochentag)
        format = "dddd";
      else if (fm == FormatProvider.WochentagShort)
        format = "ddd";
      else if (fm == FormatProvider.MonatShortName)
        format = "MMM";
      else if (fm == FormatProvider.MonatFullName)
        format = "MMMM";
      else if (fm == FormatProvider.MonatJahr)
      {
        if (d.ToString("MMM").Length > 3)
          format = "MMM. yyyy";
        else
          format = "MMM yyyy";
      }
      else if (fm == FormatProvider.MonatFullNameJahr)
        format = "MMMM yyyy";


      // Output always uses de-CH names, whatever culture was used for parsing and for the length
      // checks above.
      DateTimeFormatInfo DateFormatOld = new System.Globalization.CultureInfo("de-CH").DateTimeFormat;
      return d.ToString(format, DateFormatOld);
    }

    /// <summary>
    /// Wandelt das Datum in ein tt.MM.yyyy um
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    public static string Datum(string value)
    {
      // Invalid input is returned unchanged rather than replaced by today.
      if (Validation.IsDate(value))
        return ToDate(value).ToString("dd.MM.yyyy");
      else
        return value;
    }


    /// <summary>
    ///  gibt das Datum im Format YYYY.MM.DD (sinnvoll zur Datumssortierung) zurück,
    ///  mit reverseDate im Format DD.MM.YYYY
    /// </summary>
    /// <param name="datum"></param>
    /// <param name="reverseDate"></param>
    /// <returns></returns>
    public static string DateSort(string datum, bool reverseDate = false)
    {
      if (Validation.IsDate(datum))
      {
        DateTime d = ToDate(datum);
        string m = d.Month.ToString().PadLeft(2, '0');
        string day = d.Day.ToString().PadLeft(2, '0');
        // Month and day are padded to two digits in both orders, so the year-first form sorts
        // correctly as plain text; an invalid date gives "-", which Format.ToString reads as
        // empty.
        if (reverseDate)
          return day + "." + m + "." + d.Year.ToString();
        else
          return d.Year.ToString() + "." + m + "." + day;    // Umdrehen, dass immer richtig sortiert wird (Datenbank und so)
      }
      else
        return "-";
    }

    public static string Zeit(string value)
    {
      if (value.Length != 0)
      {
        // Input without a colon is read as hours only, so "8" becomes "08:00", and "8:5" becomes
        // "08:05"; an empty string or one with more than one colon gives "00:00". Parts are padded
        // but neither checked nor cut, so "123:4" becomes "123:04".
        if (value.IndexOf(":") == -1)
          return value.PadLeft(2, '0') + ":00";
        string[] szeit = value.Split(':');
        if (szeit.Length == 2)
        {
          string s0 = szeit[0].PadLeft(2, '0');
          string s1 = szeit[1].PadLeft(2, '0');
          return s0 + ":" + s1;
        }
      }
      return StringFormat.ZeitLeer;    // = "00:00"
    }


    public static string ArrayList(ArrayList al, bool formatAsInRange, string TrennZeichen = ",")
    {
      if (al == null)
        return string.Empty;

      string sTZ = TrennZeichen;
      if (sTZ.Length == 0)
        sTZ = ",";
      string result = string.Empty;

      if (formatAsInRange)
      {
        // Each item becomes a quoted SQL literal with embedded single quotes doubled, so items a
        // and b'c give ('a', 'b''c'); null items and dash placeholders become ''. An empty list
        // gives an empty string, not "()".
        for (int i = 0; i < al.Count; i++)
        {
          result = result + "'" + Format.ToString(al[i]).Replace("'", "''") + "', ";
        }
        if (result.Length > 0)
        {
          result = result.Substring(0, result.Length - 2);
          result = "(" + result + ")";
        }
      }
      else
      {
        for (int i = 0; i < al.Count; i++)
        {
          result = result + Format.ToString(al[i]) + sTZ;
        }
        if (result.Length > 0)
          result = result.Substring(0, result.Length - 1);
      }
      return result;
    }


    /// <summary>
    /// Same two output forms as ArrayList, built from one column of every row; DBNull cells become
    /// empty items, and an unknown columnName throws from the row indexer.
    /// </summary>
    public static string InRange(DataTable dt, string columnName, bool formatAsInRange, string TrennZeichen = ",")
    {
      if (dt == null)
        return string.Empty;

      string sTZ = TrennZeichen;
      if (sTZ.Length == 0)
        sTZ = ",";
      string result = string.Empty;

      if (formatAsInRange)
      {
        foreach (DataRow dr in dt.Rows)
        {
          result = result + "'" + Format.ToString(dr[columnName]).Replace("'", "''") + "', ";
        }
        if (result.Length > 0)
        {
          result = result.Substring(0, result.Length - 2);
          result = "(" + result + ")";
        }
      }
      else
      {
        foreach (DataRow dr in dt.Rows)
        {
          result = result + Format.ToString(dr[columnName]) + sTZ;
        }
        if (result.Length > 0)
          result = result.Substring(0, result.Length - 1);
      }
      return result;
    }

    public static string SqlInRange(System.Collections.Generic.List<string> list)
    {
      if (list == null)
        return string.Empty;
      string result = string.Empty;

      for (int i = 0; i < list.Count; i++)
      {
        // Null entries become the empty literal ''; unlike ArrayList and InRange, items are
        // neither trimmed nor cleared of dash placeholders.
        result = result + "'" + (list[i] ?? string.Empty).Replace("'", "''") + "', ";
      }
      if (result.Length > 0)
      {
        result = result.Substring(0, result.Length - 2);
        result = "(" + result + ")";
      }
      return result;
    }

    /// <summary>
    /// 
    /// </summary>
    /// <param name="list"></param>
    /// <param name="TrennZeichen"></param>
    /// <returns></returns>
    public static string ToSeparatedString(System.Collections.Generic.List<string> list, string TrennZeichen = ",")
    {
      if (list == null)
        return string.Empty;

      string sTZ = TrennZeichen;
      if (sTZ.Length == 0)
        sTZ = ",";
      string result = string.Empty;

      for (int i = 0; i < list.Count; i++)
      {
        result = result + list[i] + sTZ;
      }
      if (result.Length > 0)
        result = result.Substring(0, result.Length - 1);

      return result;
    }

    /// <summary>
    /// hängt einen Backslash an den Directory-String an
    /// </summary>
    /// <param name="strPathName"></param>
    /// <returns></returns>
    public static string AddDirSep(string strPathName)
    {
      // A path that already ends in "/" or "\" is returned as is; anything else, including an
      // empty string, gets a backslash appended.
      if (strPathName.EndsWith("/"))
        return strPathName;
      if (strPathName.EndsWith("\\"))
        return strPathName;

      return strPathName + "\\";
    }

    public static DataTable SetEmptyString(DataTable dt)
    {
      foreach (DataRow dr in dt.Rows)
      {
        // Deleted rows are skipped because reading their values throws; the table is changed in
        // place and the same instance is returned.
        if (dr.RowState != DataRowState.Deleted)
        {
          foreach (DataColumn col in dt.Columns)
          {
            if (col.DataType.FullName == "System.String" || col.DataType.FullName == "System.Char")
              dr[col] = Format.ToString(dr[col]);
          }
        }
      }
      return dt;
    }

    public static double RundeBetrag(double pBetrag)
    {
      double dRund = pBetrag;
      try
      {
        // Rounds to the nearest 0.05 by the last digit of the two-decimal text: 0 and 5 stay, 1
        // and 2 go down to 0, 3, 4, 6 and 7 go to 5, 8 and 9 go up to the next ten, so 12.33 and
        // 12.37 become 12.35 and 12.38 becomes 12.40.
        string sBetrag = pBetrag.ToString("#,##0.00"); // bis auf 2 NKS runden
        int i = sBetrag.IndexOf(".");
        // When the formatted text has no "." (as with a culture that uses another decimal mark)
        // the amount comes back unrounded; an exception in any later step has the same result.
        if (i == -1)
          return dRund;  // wäre ein Fehler

        if (sBetrag.Substring(i).Length > 2)
        {
          if (sBetrag.EndsWith("0") || sBetrag.EndsWith("5"))
            dRund = Convert.ToDouble(sBetrag);
          else if (sBetrag.EndsWith("1") || sBetrag.EndsWith("2"))
          {
            sBetrag = sBetrag.Substring(0, sBetrag.Length - 1);
            sBetrag += "0";
            dRund = Convert.ToDouble(sBetrag);
          }
          else if (sBetrag.EndsWith("3") || sBetrag.EndsWith("4") || sBetrag.EndsWith("6") || sBetrag.EndsWith("7"))
          {
            sBetrag = sBetrag.Substring(0, sBetrag.Length - 1);
            sBetrag += "5";
            dRund = Convert.ToDouble(sBetrag);
          }
          else if (sBetrag.EndsWith("8"))
            dRund = Math.Round(Convert.ToDouble(sBetrag) + 0.02, 2);
          else if (sBetrag.EndsWith("9"))
            dRund = Math.Round(Convert.ToDouble(sBetrag) + 0.01, 2);
        }
      }
      catch
      { }

      return dRund;
    }

    public static long RundeBetrag100(double pBetrag)
    {
      return RundeBetrag(pBetrag, 100);
    }

    public static long RundeBetrag1000(double pBetrag)
    {
      return RundeBetrag(pBetrag, 1000);
    }

    private static long RundeBetrag(double pBetrag, short einheit)
    {
      long lRund = Convert.ToInt64(pBetrag);
      try
      {
        // Convert.ToInt64 first rounds to a whole number, halves to even; then half a unit is
        // added, the result is divided by the unit and cut to its integer part, so 1249 with 100
        // gives 12.99, then 12 and 1200, while 1250 gives 13 and 1300.
        double dRund = (lRund + 0.5 * einheit) / einheit;
        int i = dRund.ToString().IndexOf(".");
        if (i != -1)
        {
          string str = dRund.ToString().Substring(0, i);
          lRund = Convert.ToInt64(str);
        }
        else
          lRund = Convert.ToInt64(Math.Truncate(dRund));

        lRund *= einheit;
      }
      catch
      { }

      return lRund;
    }

    public static string FallNr(string pFallID, string pFallZNR)
    {
      string result = pFallID;
      // The suffix is left out when pFallZNR is empty or "00"; "123" with "02" gives "123 :02".
      if (pFallZNR.Length > 0 && pFallZNR != "00")
        result += " :" + pFallZNR;

      return result;
    }

  }
}
