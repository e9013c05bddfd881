// gecko.runtime example: one row of table Raum through DataLayer on the SQL Server given on the command line.
using System;
using System.Data;
using gecko.runtime;

/// <summary>
/// Lists every row of table Raum with the six named columns, printing the row count first and then
/// each row's values joined by " | ".
/// </summary>
class Program
{
    const DataLayer.ProviderType Sql = DataLayer.ProviderType.SqlServer;

    static void Show(string what, string cs)
    {
        var dt = DataLayer.GetData("SELECT ID, BEZ, MAXPLATZ, MDATUM, BENUTZER, LC FROM Raum", null, cs, Sql);
        Console.WriteLine(what + ": " + dt.Rows.Count + " Zeile(n)");
        foreach (DataRow r in dt.Rows)
            Console.WriteLine("  " + string.Join(" | ", r.ItemArray));
    }

    static int Main(string[] args)
    {
        // Exactly one argument, the connect string, is expected; anything else prints the usage
        // text and ends with exit code 2.
        if (args.Length != 1)
        {
            Console.WriteLine("usage: gecko.runtime.Example.exe \"Provider=SQLOLEDB;Data Source=127.0.0.1,<port>;Initial Catalog=<db>;User ID=<u>;Password=<p>\"");
            return 2;
        }
        var cs = args[0];
        // The check reads the provider type from the connect string itself, while every later call
        // passes the fixed SqlServer type; a non-empty result ends the run with exit code 1.
        var err = DataLayer.CheckConnectString(cs, DataLayer.GetProviderType(cs));
        Console.WriteLine("CheckConnectString: " + (err.Length == 0 ? "ok" : err));
        if (err.Length != 0) return 1;

        // The table is created from the column list DataLayerSchema gives for Raum only when it is
        // missing, so repeated runs reuse it.
        if (!DataLayer.DbTableExists("Raum", cs, Sql))
            Console.WriteLine("DbTableCreate Raum: " + Ok(DataLayer.DbTableCreate("Raum", DataLayerSchema.DbTableGetColumnList("Raum", Sql), cs, Sql)));

        var key = new[] { "ID" };
        // Insert, update and delete run in this order on key R1, each followed by Show, so the
        // output shows the row appear, change and disappear.
        var r1 = DataLayer.AddRow("Raum", new[] { "ID", "BEZ", "MAXPLATZ" }, new[] { "R1", "Gemeindesaal", "120" }, "beispiel", cs, Sql);
        Console.WriteLine("AddRow R1 | Gemeindesaal | 120: " + Ok(r1.ErrorMessage) + " " + r1.MessageOK);
        Show("gelesen", cs);

        // The row is found by key column ID with value R1, and only BEZ and MAXPLATZ are given new
        // values.
        var r2 = DataLayer.UpdateRow("Raum", key, new[] { "R1" }, new[] { "BEZ", "MAXPLATZ" }, new[] { "Gemeindesaal (gross)", "150" }, "beispiel", cs, Sql);
        Console.WriteLine("UpdateRow R1 | Gemeindesaal (gross) | 150: " + Ok(r2.ErrorMessage) + " " + r2.MessageOK);
        Show("gelesen", cs);

        var r3 = DataLayer.DeleteRow("Raum", key, new[] { "R1" }, cs, Sql);
        Console.WriteLine("DeleteRow R1: " + Ok(r3.ErrorMessage) + " " + r3.MessageOK);
        Show("gelesen", cs);

        Console.WriteLine("Datum:  " + Format.ToDateString("05.12.2024", Format.FormatProvider.DatumLang)
            + " / " + Format.Datum("5.12.2024") + " / " + Format.DateSort("5.12.2024"));
        Console.WriteLine("Betrag: 12.37 -> " + Format.RundeBetrag(12.37).ToString("#,##0.00"));
        return 0;
    }

    /// <summary>
    /// An empty error text counts as success.
    /// </summary>
    static string Ok(string error) => error.Length == 0 ? "ok" : error;
}
