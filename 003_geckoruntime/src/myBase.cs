/*
 * Reads delimited text files into a DataTable, writes a DataTable out as comma-separated text, and
 * defines the opResult holder for the outcome of an operation. ReadFromTextFileToDataTable picks
 * the separator and encoding, then GetTable parses the lines; any exception during the read yields
 * null rather than a partly filled table.
 */
using System;
using System.Text;

using System.Data;
using System.IO;
using System.Security.Cryptography;

using System.Net.Mail;
using System.Data.SqlClient;


namespace gecko.runtime
{
  public class myBase
  {
    public static DataTable ReadFromTextFileToDataTable(string strFileName, bool FirstZeileIsHeader, string strSeparator
      , bool useUTF,string strTexterkennung="")
    {
      // An empty strSeparator picks one by file extension: tab for .txt, semicolon for .csv, comma
      // for .asc and .csb, and semicolon for anything else.
      string sTrenn = ";";
      if (strSeparator.Length == 0)
      {
        if (strFileName.ToLower().EndsWith(".txt"))
          sTrenn = '\t'.ToString();
        else if (strFileName.ToLower().EndsWith(".csv"))
          sTrenn = ";";
        else if (strFileName.ToLower().EndsWith(".asc") || strFileName.ToLower().EndsWith(".csb"))
          sTrenn = ",";
      }
      else
        sTrenn = strSeparator;
      DataTable dt;
      try
      {
        // Without useUTF a BOM-less file is decoded as legacy ANSI (Windows-1252); a file with a
        // byte-order mark is still read by that mark.
        if (useUTF)
          using (StreamReader sr = new StreamReader(strFileName, System.Text.Encoding.UTF8))
            dt = GetTable(sr, FirstZeileIsHeader, strSeparator, sTrenn, strTexterkennung);
        else
          using (StreamReader sr = new StreamReader(strFileName, System.Text.Encoding.GetEncoding(1252)))
            dt = GetTable(sr, FirstZeileIsHeader, strSeparator, sTrenn, strTexterkennung);
      }
      catch (Exception)
      {
        dt = null;
      }
      return dt;
    }

    private static DataTable GetTable(StreamReader sr, bool FirstZeileIsHeader, string strSeparator, string sTrenn, string strTexterkennung)
    {
      DataTable dt = new DataTable();
      bool bFirstLine = true;
      string line;
      while ((line = sr.ReadLine()) != null)
      {
        if (strTexterkennung.Length != 0)
        {
          string sOutLine = "";
          // es gibt Felder, die mit einem Trenntext gekapselt sein können - innerhalb dieser kann 
          // dann ein Trennzeichen stehen, das nicht weiter beachtet wird

          sOutLine = "";
          // When a quote character is given, each separator inside a quoted span is replaced by
          // "#", so with quote " the line a;"b;c";d becomes a;"b#c";d and splits into three
          // fields; the quote characters stay in the field text.
          StringReader sro = new StringReader(line);
          bool bInQuote = false;
          int iChar;
          do
          {
            iChar = sro.Read();
            if (iChar == -1)
              break;
            char c = (char)iChar;
            string ss = Convert.ToString(c);
            // Only a one-character strTexterkennung can match, because each character is compared
            // as a one-character string.
            if (ss == strTexterkennung) // Anführung
            {
              if (bInQuote)
                bInQuote = false;
              else
                bInQuote = true;
            }
            else if (ss == sTrenn)
            {
              if (bInQuote)
                ss = ss.Replace(sTrenn, "#");

            }
            sOutLine += ss;
          } while (iChar != -1);

          if (sOutLine.Length > 0)
            line = sOutLine;

          sro.Close();
        }

        // Splitting needs a one-character separator; a longer one makes Convert.ToChar throw,
        // which the caller turns into a null table.
        string[] strFeld = line.Split(Convert.ToChar(sTrenn));
        if (FirstZeileIsHeader)
        {
          if (bFirstLine)
          {
            bFirstLine = false;
            // Header names are trimmed; a repeated name makes Columns.Add throw, and the whole
            // read returns null.
            for (int i = 0; i < strFeld.Length; i++)
              dt.Columns.Add(strFeld[i].Trim());
          }
          else
          {
            DataRow dr;
            dr = dt.NewRow();
            // A line with more fields than columns throws on the index, giving null overall; fewer
            // fields leave the remaining cells DBNull.
            for (int i = 0; i < strFeld.Length; i++)
              if (strFeld[i] != null)
                dr[i] = strFeld[i].Trim();
            // The row is filled before this check but added only after it, so a blank line, or one
            // whose first two fields are empty, is not kept and ends the read; any later lines are
            // ignored.
            if (strFeld.Length == 1)
            {   // leere Zeile am Ende einer Datei
              if (strFeld[0].Length == 0)
                break;
            }
            else if ((strFeld[0].Length == 0) && (strFeld[1].Length == 0))
              break;  // leere Zeile am Ende einer Datei
            dt.Rows.Add(dr);
          }
        }
        else
        {
          if (bFirstLine)
          {
            bFirstLine = false;
            // Without a header the first line fixes the column count with the names SPALTE0,
            // SPALTE1 and so on, and is also kept as a data row.
            for (int i = 0; i < strFeld.Length; i++)
              dt.Columns.Add("SPALTE" + i.ToString());
          }
          DataRow dr;
          dr = dt.NewRow();

          for (int i = 0; i < strFeld.Length; i++)
            if (strFeld[i] != null)
              dr[i] = strFeld[i].Trim();
          if (strFeld.Length == 1)
          { // leere Zeile am Ende einer Datei
            if (strFeld[0].Length == 0)
              break;
          }
          else if ((strFeld[0].Length == 0) && (strFeld[1].Length == 0))
            break;  // leere Zeile am Ende einer Datei
          dt.Rows.Add(dr);
        }
      }
      return dt;
    }

    /// <summary>
    /// Plain result holder; a new instance starts with OK false and empty strings.
    /// </summary>
    public class opResult
    {
      private string itemID = "";
      private bool _ok = false;
      private string errorMessage = "";
      private string resultMessage = "";

      public string ItemID { get => itemID; set => itemID = value; }
      public bool OK { get => _ok; set => _ok = value; }
      public string ResultMessage { get => resultMessage; set => resultMessage = value; }
      public string ErrorMessage { get => errorMessage; set => errorMessage = value; }
    }

    /// <summary>
    /// Writes the table comma-separated without quoting. Commas inside values are replaced by
    /// spaces in every column.
    /// Existing files are overwritten.
    /// </summary>
    public static void WriteDataTableFile(DataTable source, string toFile, bool writeHeader=true)
    {
      using (StreamWriter writer = new StreamWriter(toFile))
      {
        if (writeHeader)
        {
          string[] columnNames = new string[source.Columns.Count];
          int column = 0;
          foreach (DataColumn col in source.Columns)
          {
            columnNames[column] = col.ColumnName;
            // No comma follows the last column name, and header names are written without
            // escaping.
            if (column < columnNames.Length - 1)
              writer.Write(columnNames[column].ToString() + ",");
            else
              writer.Write(columnNames[column].ToString());
            column++;
          }
          writer.WriteLine();
        }
        foreach (DataRow row in source.Rows)
        {
          object[] array = row.ItemArray;
          for (int i = 0; i < array.Length - 1; i++)
          {
            string s = array[i].ToString().Replace(',', ' ');
            writer.Write(s + ",");
          }
          // The last field ends the line; DBNull cells are written as empty fields.
          writer.WriteLine(array[array.Length - 1].ToString().Replace(',', ' '));
        }
      }
    }

  }
}
