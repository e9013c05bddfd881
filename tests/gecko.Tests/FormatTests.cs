/*
 * Checks gecko.runtime helpers that need no database. Format handles times, amounts and dates.
 * Validation handles dates, numbers, validity ranges, e-mail and time ranges. FormatValue reads a
 * gecko XML config file. The module and billing-basis name tables are checked too. The constructor
 * sets de-CH so that month names and number parsing match the expected strings.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Threading;
using gecko.runtime;
using Xunit;

namespace gecko.Tests
{
    public class FormatTests
    {
        public FormatTests()
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("de-CH");
        }

        [Fact]
        public void FormatsTimesAmountsAndDates()
        {
            Assert.Equal("08:05", Format.Zeit("8:5"));
            // RundeBetrag rounds to the nearest 0.05: 12.37 is 0.02 from 12.35 and 0.03 from
            // 12.40. Assert.Equal's third argument is the number of decimals compared.
            Assert.Equal(12.35, Format.RundeBetrag(12.37), 2);
            Assert.Equal("5. Dez. 2024", Format.ToDateString("05.12.2024", Format.FormatProvider.DatumLang));
        }

        [Fact]
        public void ValidatesDatesNumbersAndTimeRanges()
        {
            Assert.True(Validation.IsDate("31.12.2024"));
            Assert.False(Validation.IsDate("31.02.2024"));
            Assert.Equal(1.5, Validation.ToDouble("1.5"));
            Assert.Equal("Zeitangabe Von..Bis nicht plausibel.", Validation.ValidateZeitVonBis1("08:00", "07:00"));
        }

        // Rounding branches, short forms, config file
        [Fact]
        public void RoundsParsesAndReadsConfig()
        {
            // Each case lands on the nearest multiple of 0.05: 12.31 to 12.30, 12.33 and 12.36 to
            // 12.35, and 12.38 to 12.40.
            Assert.Equal(12.30, Format.RundeBetrag(12.31), 2);
            Assert.Equal(12.35, Format.RundeBetrag(12.33), 2);
            Assert.Equal(12.35, Format.RundeBetrag(12.36), 2);
            Assert.Equal(12.40, Format.RundeBetrag(12.38), 2);
            Assert.Equal(12.40, Format.RundeBetrag(12.378), 3);
            Assert.Equal("08:00", Format.Zeit("8"));
            // A time with three parts is not accepted and gives 00:00.
            Assert.Equal("00:00", Format.Zeit("1:2:3"));
            Assert.Equal("03.04.2024", Format.Datum("3.4.2024"));
            // DateSort gives the sortable yyyy.MM.dd form, and "-" for text that is not a date.
            Assert.Equal("2024.04.03", Format.DateSort("3.4.2024"));
            Assert.Equal("-", Format.DateSort("kein Datum"));
            // Under de-CH, May is written in full with no abbreviation point, unlike Dez. above.
            Assert.Equal("3. Mai 2024", Format.ToDateString("03.05.2024", Format.FormatProvider.DatumLang));

            var f = Path.Combine(Path.GetTempPath(), "gecko-" + Guid.NewGuid().ToString("N") + ".xml");
            // The value in the file has spaces around it, which the reads are expected to trim.
            File.WriteAllText(f, "<gecko><SYSTEM><id>pConnect</id><value> Data Source=x </value></SYSTEM><BAKO><id>pConnectNEST</id><value>n</value></BAKO></gecko>");
            Assert.Equal("Data Source=x", FormatValue.GetPrivateINIString("SYSTEM", "pConnect", "", f));
            Assert.Equal("Data Source=x", FormatValue.CurrentConnectString(f));
            Assert.Equal("n", FormatValue.GetPrivateINIString("BAKO", "pConnectNEST", "", f));
            // A missing key, a key with an apostrophe and a missing file all give the default
            // value.
            Assert.Equal("def", FormatValue.GetPrivateINIString("SYSTEM", "fehlt", "def", f));
            Assert.Equal("def", FormatValue.GetPrivateINIString("SYSTEM", "it's", "def", f));
            Assert.Equal("def", FormatValue.GetPrivateINIString("SYSTEM", "pConnect", "def", f + ".fehlt"));
            Assert.True(Guid.TryParse(FormatValue.NewGUID(), out _));
            Assert.NotEqual(FormatValue.NewGUID(), FormatValue.NewGUID());
        }

        // Validity ranges, e-mail, time messages, bytes
        [Fact]
        public void ChecksValidityMailTimesAndBytes()
        {
            // An empty or "-" GULTIGBIS means open-ended. The now row is valid, ended stopped
            // yesterday, and later starts tomorrow.
            var t = new DataTable();
            t.Columns.Add("GULTIGVON");
            t.Columns.Add("GULTIGBIS");
            var now = t.Rows.Add("01.01.2000", "");
            var ended = t.Rows.Add("01.01.2000", DateTime.Today.AddDays(-1).ToString("dd.MM.yyyy"));
            var later = t.Rows.Add(DateTime.Today.AddDays(1).ToString("dd.MM.yyyy"), "-");
            Assert.True(Validation.RecIsGültig(now, false));
            Assert.False(Validation.RecIsGültig(ended, false));
            Assert.False(Validation.RecIsGültig(later, false));
            // true as the second argument accepts a start in the future. A year as the third
            // argument checks validity in that year, so ended counts for 2000, and now, which
            // starts in 2000, does not count for 1999.
            Assert.True(Validation.RecIsGültig(later, true));
            Assert.True(Validation.RecIsGültig(ended, false, "2000"));
            Assert.False(Validation.RecIsGültig(now, false, "1999"));

            Assert.True(Validation.IsEmail("max@x.ch"));
            Assert.False(Validation.IsEmail("max.x.ch"));
            Assert.False(Validation.IsEmail(""));
            Assert.Equal("", Validation.ValidateZeitVonBis1("08:00", "17:30"));
            // 00:00 as an end or a start is reported as implausible, quoting the other time. An
            // hour of 25 gives the input error instead.
            Assert.Equal("Beginnt um 08:00. Endet um nicht plausibel.", Validation.ValidateZeitVonBis1("08:00", "00:00"));
            Assert.Equal("Endet um 9. Beginnt um nicht plausibel.", Validation.ValidateZeitVonBis1("00:00", "9"));
            Assert.Equal("Eingabe Zeit Von ist nicht korrekt.", Validation.ValidateZeitVonBis1("25:00", "26:00"));

            var bytes = new byte[] { 1, 2, 3 };
            // ToByte returns the same array instance, and null for anything else, even a numeric
            // string.
            Assert.Same(bytes, Validation.ToByte(bytes));
            Assert.Null(Validation.ToByte("5"));
        }

        [Fact]
        public void NamesModulesAndBillingBases()
        {
            Assert.Equal("Bauadministration", gMODUL.Name("BAKO"));
            Assert.Equal("Anlagenbewirtschaftung", gMODUL.Name(gMODUL.Anlagenbuchhaltung));
            Assert.Equal("Einstellungen", gMODUL.Name("fibu"));
            // Basis.Name falls back to N/A for the code X, and List holds four bases.
            Assert.Equal("Pauschal", Enums.Verrechnung.Basis.Name("P"));
            Assert.Equal("N/A", Enums.Verrechnung.Basis.Name("X"));
            Assert.Equal(4, Enums.Verrechnung.Basis.List().Count);
        }
    }
}
