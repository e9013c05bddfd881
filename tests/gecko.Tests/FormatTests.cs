using System.Globalization;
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
    }
}
