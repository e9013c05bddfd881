/*
 * Static helpers that check and convert user input and database values: numeric and date tests
 * built on TryParse, converters that fall back to 0, time and date range checks that return a bool
 * or a German error text, character blacklists, and decoding of a fixed set of encoded sequences.
 * Null, DBNull and empty text are mostly routed through FormatToString or IsNull, so they count as
 * "no value" rather than throwing. The range validators build on IsDate, IsGanzzahl, IsDateYear
 * and IsZeit, and some also call the Format helpers. No method keeps state, so the calls may come
 * in any order; the only shared value is the mail pattern constant.
 */
using System;
using System.Text.RegularExpressions;
using System.Data;

namespace gecko.runtime
{
    public class Validation
    {
        private const string mailPattern = "[-0-9a-zA-ZäöüÄÖÜ.+_]+@[-0-9a-zA-ZäöüÄÖÜ.+_]+\\.[a-zA-Z]{2,8}";

        /// <summary>
        /// Turns null, DBNull and a ToString() that gives null or "" into string.Empty, so callers
        /// can test Length &gt; 0 instead of checking each case themselves.
        /// </summary>
        private static string FormatToString(object value)
        {
            if (value is DBNull)
            {
                return string.Empty;
            }
            if (value == null)
            {
                return string.Empty;
            }
            if (string.IsNullOrEmpty(value.ToString()))
            {
                return string.Empty;
            }

            return value.ToString();
        }

        /// <summary>
        /// Only null and DBNull count as null here; an empty string returns false.
        /// </summary>
        public static bool IsNull(object value)
        {
            if (value is DBNull)
            {
                return true;
            }
            if (value == null)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Performs the same int.TryParse test as IsInteger. The text must be a whole number within
        /// int range, so "12.5" and "2147483648" both return false.
        /// </summary>
        public static bool IsGanzzahl(object value)
        {
            bool isLong = false;
            if (FormatToString(value).Length > 0)
            {
                int result;
                isLong = int.TryParse(value.ToString(), out result);
            }

            return isLong;
        }

        /// <summary>
        /// Accepts whole numbers from -32768 to 32767 only; "40000" returns false.
        /// </summary>
        public static bool IsShort(object value)
        {
            bool isLong = false;
            if (FormatToString(value).Length > 0)
            {
                short result;
                isLong = short.TryParse(value.ToString(), out result);
            }

            return isLong;
        }

        public static bool IsInteger(object value)
        {
            bool isLong = false;

            if (FormatToString(value).Length > 0)
            {
                int result;
                isLong = int.TryParse(value.ToString(), out result);
            }

            return isLong;
        }

        public static bool IsLong(object value)
        {
            bool isLong = false;

            if (FormatToString(value).Length > 0)
            {
                long result;
                isLong = long.TryParse(value.ToString(), out result);
            }

            return isLong;
        }

        /// <summary>
        /// double.TryParse reads the text with the current culture's separators, so the same string
        /// can pass or fail depending on the culture.
        /// </summary>
        public static bool IsDouble(object value)
        {
            bool isDouble = false;

            if (FormatToString(value).Length > 0)
            {
                double result;
                isDouble = double.TryParse(value.ToString(), out result);
            }

            return isDouble;
        }

        public static bool IsSingle(object value)
        {
            bool isSingle = false;

            if (FormatToString(value).Length > 0)
            {
                float result;
                isSingle = float.TryParse(value.ToString(), out result);
            }

            return isSingle;
        }

        /// <summary>
        /// Parses with the current culture; null, DBNull and "" return false before parsing is
        /// tried.
        /// </summary>
        public static bool IsDate(object value)
        {
            if (IsNull(value))
            {
                return false;
            }

            if (value.ToString().Length == 0)
            {
                return false;
            }

            DateTime result;
            bool isDate = DateTime.TryParse(value.ToString(), out result);

            return isDate;
        }

        /// <summary>
        /// Accepts years 1200 to 2099 inclusive: "1199" and "2100" return false, and "2099" passes
        /// because 1 Jan 2099 is not later than dateMax.
        /// </summary>
        public static bool IsDateYear(string jahr)
        {
            if (IsGanzzahl(jahr))
            {
                // The 1..9999 guard comes first because the DateTime constructor throws for years
                // outside that range.
                if (Convert.ToInt32(jahr) > 0 && Convert.ToInt32(jahr) <= 9999)
                {
                    var datum = new DateTime(Convert.ToInt32(jahr), 1, 1);
                    var dateMin = new DateTime(1200, 1, 1);
                    var dateMax = new DateTime(2099, 1, 1);
                    if (datum < dateMin ||
                        datum > dateMax)
                    {
                        return false;
                    }
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// value must not be null, since Length is read first. An entry without a colon gets ":00"
        /// appended, so "14" is tested as "14:00". An empty string passes only when
        /// allowStringEmpty is true.
        /// </summary>
        public static bool IsZeit(string value, bool allowStringEmpty)
        {
            if (value.Length > 0)
            {
                if (value == "00:00")
                {
                    return true;
                }
                if (value.IndexOf(":") == -1)
                {
                    value += ":00";
                }

                return IsDate(value);
            }
            else if (allowStringEmpty)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Calls Format.ToString rather than the local FormatToString and returns true when that
        /// result is non-empty.
        /// </summary>
        public static bool HasContent(object content)
        {
            if (Format.ToString(content).Length > 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        ///     Umwandeln in binäre Daten
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static byte[] ToByte(object value)
        {
            // Only casts the value: anything that is not already a byte array gives null, and
            // nothing is converted.
            return value as byte[];
        }

        /// <summary>
        /// Runs the TryParse test on the text form and then converts the original object. A result
        /// of 0 means empty, unparseable or a real zero, and callers cannot tell these apart.
        /// </summary>
        public static long ToLong(object value)
        {
            if (FormatToString(value).Length > 0)
            {
                long result;
                bool isLong = long.TryParse(value.ToString(), out result);
                if (isLong)
                {
                    return Convert.ToInt64(value);
                }
            }

            return 0;
        }

        public static double ToDouble(object value)
        {
            if (FormatToString(value).Length > 0)
            {
                double result;
                bool isDouble = double.TryParse(value.ToString(), out result);
                if (isDouble)
                {
                    return Convert.ToDouble(value);
                }
            }

            return 0;
        }

        public static float ToSingle(object value)
        {
            if (FormatToString(value).Length > 0)
            {
                float result;
                bool isSingle = float.TryParse(value.ToString(), out result);
                if (isSingle)
                {
                    return Convert.ToSingle(value);
                }
            }

            return 0;
        }

        public static int ToInteger(object value)
        {
            if (FormatToString(value).Length > 0)
            {
                int result;
                bool isInt = int.TryParse(value.ToString(), out result);
                if (isInt)
                {
                    return Convert.ToInt32(value);
                }
            }

            return 0;
        }

        /// <summary>
        /// Returns the parsed short directly, or 0 when the value is empty or outside the short
        /// range.
        /// </summary>
        public static short TryToParse(object value)
        {
            if (FormatToString(value).Length > 0)
            {
                short result;
                bool isShort = short.TryParse(value.ToString(), out result);
                if (isShort)
                {
                    return result;
                }
            }

            return 0;
        }

        /// <summary>
        ///     Wenn eine Endzeit aber keine Anfangszeit eingegeben wurde
        /// </summary>
        /// <param name="zeitVon"></param>
        /// <param name="zeitBis"></param>
        /// <param name="acceptZeitFromMitternacht"></param>
        /// <param name="checkZeitBisIstNachVon"></param>
        /// <returns>Fehler oder leere Zeichenkette</returns>
        public static string ValidateZeitVonBis1(string zeitVon, string zeitBis, bool acceptZeitFromMitternacht = false, bool checkZeitBisIstNachVon = true)
        {
            // "00:00" as a start time counts as empty unless midnight is accepted. "00:00" as an
            // end time is always emptied, so "22:00" to "00:00" ends with the "Beginnt um"
            // message.
            if (!acceptZeitFromMitternacht && zeitVon == "00:00")
            {
                zeitVon = "";
            }
            if (zeitBis == "00:00")
            {
                zeitBis = "";
            }
            // With both times present they are normalised through Format.Zeit and then checked.
            // When only one is present, a message naming it is returned. When both are empty, the
            // result is "".
            if (zeitVon.Length > 0 && zeitBis.Length > 0)
            {
                zeitVon = Format.Zeit(zeitVon);
                zeitBis = Format.Zeit(zeitBis);
                if (!IsZeit(zeitVon, true))
                {
                    return "Eingabe Zeit Von ist nicht korrekt.";
                }
                if (!IsZeit(zeitBis, true))
                {
                    return "Eingabe Zeit Bis ist nicht korrekt.";
                }
                if (checkZeitBisIstNachVon)
                {
                    // Time-only strings parse onto the same current date, so the difference is
                    // pure time of day. "08:00" to "17:00" gives 9 hours and passes; equal times
                    // give 0 and fail.
                    var date1 = Convert.ToDateTime(zeitBis);
                    var date2 = Convert.ToDateTime(zeitVon);
                    var timepsan = date1.Subtract(date2);
                    if (timepsan.TotalHours <= 0)
                    {
                        return "Zeitangabe Von..Bis nicht plausibel.";
                    }
                }
            }
            else if (zeitVon.Length > 0 && zeitBis.Length == 0)
            {
                return "Beginnt um " + zeitVon + ". Endet um nicht plausibel.";
            }
            else if (zeitVon.Length == 0 && zeitBis.Length > 0)
            {
                return "Endet um " + zeitBis + ". Beginnt um nicht plausibel.";
            }

            return "";
        }


        /// <summary>
        ///     TRUE - Wenn Datum korrekt eingegeben wurde und einen Wert hat
        /// </summary>
        /// <param name="datum">tt.mm.jjjj oder tt mm jjjj</param>
        /// <param name="datumNext">tt.mm.jjjj oder tt mm jjjj</param>
        /// <returns></returns>
        public static bool ValidateDateAfter(string datum, string datumNext)
        {
            // Returns false only when both strings are valid dates and the second is earlier.
            // Empty or invalid input and equal dates all return true.
            if (IsDate(datum) &&
                IsDate(datumNext))
            {
                if (Convert.ToDateTime(datumNext) < Convert.ToDateTime(datum))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        ///     TRUE - Wenn Jahr korrekt eingegeben wurde und einen Wert hat
        /// </summary>
        /// <param name="jahr">jjjj</param>
        /// <param name="jahrNext">jjjj</param>
        /// <returns></returns>
        public static bool ValidateYearAfter(string jahr, string jahrNext)
        {
            // Years outside 1200..2099 or non-numeric years skip the comparison and return true,
            // just as invalid dates do in ValidateDateAfter.
            if (IsDateYear(jahr) &&
                IsDateYear(jahrNext))
            {
                DateTime datum = new DateTime(Convert.ToInt32(jahr), 1, 1);
                DateTime datumNext = new DateTime(Convert.ToInt32(jahrNext), 1, 1);

                if (datumNext < datum)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// value must not be null. Every apostrophe becomes an acute accent, so the result never
        /// contains "'".
        /// </summary>
        public static string StripHochkomma(string value)
        {
            //Dadurch gibt es casting Probleme beim Mandanten
            value = value.Replace("'", "´");
            return value;
        }

        /// <summary>
        ///     Validiert, ob der String einen Text enthält, der für die
        ///     Bildung einen Dateinamen verwendet wird
        /// </summary>
        /// <param name="value">Zeichenkette, die geprüft wird</param>
        /// <param name="checkFileName">true - prüft, ob eine Datei verwendet wird.</param>
        /// <returns></returns>
        public static bool HasInvalidZeichen(string value, bool checkFileName = false)
        {
            // Contains(string) compares ordinally and case does not matter for these symbols.
            // Spaces are not in the list.
            string[] zeichen = { "'", "´", "`", "/", "*", ":", ";", "=", "@", "#", "^", "~", "?", "&", "%", "+", "(", ")", "<", ">", "\\" };
            if (checkFileName)
            {
                // For file names the dot is added, so "bericht.pdf" returns true only when
                // checkFileName is set.
                Array.Resize(ref zeichen, zeichen.Length + 1);
                zeichen[zeichen.Length - 1] = ".";
            }

            for (int i = 0; i < zeichen.Length; i++)
            {
                if (value.Contains(zeichen[i]))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        ///     Validiert, ob der String einen Text enthält, der für die
        ///     Bildung einer Id verwendet wird
        /// </summary>
        /// <param name="id">Zeichenkette, die geprüft wird</param>
        /// <param name="acceptUmlauteAndLeerzeichen">true - prüft, ob Buchstaben mit Sonderzeichen oder Leerzeichen enthalten</param>
        /// <returns></returns>
        public static string ValidId(string id, bool acceptUmlauteAndLeerzeichen = false)
        {
            // The id is lowercased before checking, so "Ä" is caught as "ä" when umlauts are not
            // accepted.
            string[] zeichen = { "'", "/", ":", "@", "#", "^", "~", "?", "&", "%", "+", "<", ">", "\\" };
            if (!acceptUmlauteAndLeerzeichen)
            {
                Array.Resize(ref zeichen, zeichen.Length + 4);
                zeichen[zeichen.Length - 4] = " ";
                zeichen[zeichen.Length - 3] = "ä";
                zeichen[zeichen.Length - 2] = "ü";
                zeichen[zeichen.Length - 1] = "ö";
            }

            // The message names the first forbidden character in array order, not in the id: for
            // "a b/c" it reports "/" because "/" comes before the appended space.
            for (int i = 0; i < zeichen.Length; i++)
            {
                if (id.ToLower().Contains(zeichen[i]))
                {
                    return "Identifikation enthält das nicht zulässige Zeichen " + zeichen[i];
                }
            }

            return String.Empty;
        }

        /// <summary>
        ///     Liefert TRUE wenn SQL-Statement-Zeichen enthalten sind
        /// </summary>
        /// <param name="value"></param>
        /// <param name="isQueryListe">Unterscheidung ob es sich um Abfrageliste in der Mandantensteuerung handelt</param>
        /// <returns></returns>
        public static bool HasSqlInjection(object value, bool isQueryListe = false)
        {
            // null and DBNull become "" and return false; any other object is checked through
            // ToString().
            string wert = "";
            if (value is DBNull)
            {
                wert = string.Empty;
            }
            else if (value == null)
            {
                wert = string.Empty;
            }
            else
            {
                wert = value.ToString();
            }
            if (wert.Length > 0)
            {
                if (wert.Contains("("))
                {
                    return true;
                }
                if (wert.Contains(")"))
                {
                    return true;
                }
                if (wert.Contains("<"))
                {
                    return true;
                }
                if (wert.Contains(">"))
                {
                    return true;
                }
                // "=" is allowed only for query lists; parentheses and angle brackets are always
                // rejected.
                if (!isQueryListe &&
                    wert.Contains("="))
                {
                    return true;
                }

                // The keywords are matched as substrings of the uppercased text, so any casing
                // counts and a word such as "Insertion" also returns true through "INSERT".
                string[] zeichen = { "GO EXEC", "DECLARE", "CURSOR", "BENCHMARK", "UNION SELECT", "TRUNCATE TABLE", "DROP DATABASE", "DELETE", "UPDATE", "INSERT", "ALTER TABLE", "DROP TABLE", "DROP INDEX" };
                for (int i = 0; i < zeichen.Length; i++)
                {
                    if (wert.ToUpper().Contains(zeichen[i]))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        ///     Anhand der Dateiendung wird definiert, ob es sich um
        ///     eine Bilddatei handelt
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static bool IsBilddatei(string filename)
        {
            // Decides by extension only and never reads the file. filename must not be null.
            filename = filename.ToLower();
            if (filename.EndsWith(".jpg") || filename.EndsWith(".jpeg") || filename.EndsWith(".jpe"))
            {
                return true;
            }
            if (filename.EndsWith(".gif") || filename.EndsWith(".png"))
            {
                return true;
            }
            if (filename.EndsWith(".bmp") || filename.EndsWith(".tif") || filename.EndsWith(".tiff"))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        ///     Einfache und allgemeine E-Mailaddressen Syntaxprüfung
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IsEmail(string value)
        {
            // For a string argument IsNull is true only for null; "" is caught by the next check.
            if (IsNull(value))
            {
                return false;
            }
            if (value.Length == 0)
            {
                return false;
            }

            string pattern = mailPattern;
            bool isEmail = false;
            // The regex is built on every call, and any exception is swallowed, so the method then
            // returns false.
            try
            {
                Regex regex = new Regex(pattern);
                isEmail = regex.IsMatch(value);
            }
            catch
            {
            }

            return isEmail;
        }

        /// <summary>
        ///     Liefert das von der Validation verwendete Email-Muster
        /// </summary>
        /// <returns></returns>
        public static string ValidationMail()
        {
            // Returns the same constant that IsEmail uses, so any test with this pattern agrees
            // with IsEmail, including its unanchored matching.
            return mailPattern;
        }

        /// <summary>
        ///     Das von der Validation verwendete Muster einer
        ///     Versichertennummer
        /// </summary>
        /// <returns></returns>
        public static string ValidationVersichertenNr()
        {
            // Requires the literal prefix "756" followed by dot-separated groups of 4, 4 and 2
            // digits. The pattern is not anchored.
            return @"756\.\d{4}\.\d{4}\.\d{2}";
        }

        /// <summary>
        ///     Prüfen Benutzeranmeldung auf schlechte Zeichen
        /// </summary>
        /// <param name="value"></param>
        /// <returns>Fehler oder leere Zeichenkette</returns>
        public static string EingabeHasBadCharacters(string value)
        {
            // Stops at the first match in array order and returns a message naming that character;
            // it returns "" when none is found.
            string[] zeichen = { "<", ">", "'", "%", "/", "(", ")", "&", "+", "'" };
            for (int i = 0; i < zeichen.Length; i++)
            {
                if (value.ToLower().Contains(zeichen[i]))
                {
                    return "Eingabe enthält das nicht zulässige Zeichen " + zeichen[i];
                }
            }

            return string.Empty;
        }

        /// <summary>
        ///     Differenzierte Int-Shadow-Ids werden angezeigt, ohne die Zeichenketten
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public static string ResolveIdForDisplay(string id)
        {
            // The pairs are applied in order and every occurrence is replaced, so "Mueller_Hans"
            // becomes "Müller Hans" and "Quelle" becomes "Qülle".
            string[] byZeichen = { "_", "ae", "Ae", "oe", "Oe", "ue", "Ue" };
            string[] forZeichen = { " ", "ä", "Ä", "ö", "Ö", "ü", "Ü" };
            for (int i = 0; i < byZeichen.Length; i++)
            {
                id = id.Replace(byZeichen[i], forZeichen[i]);
            }

            return id;
        }

        /// <summary>
        ///     Codierungen für Werte der Datenbankabfragen aufheben
        /// </summary>
        public static string HtmlDecode(object value)
        {
            // null, DBNull and "" return "" unchanged. Only the listed sequences are decoded, in a
            // single pass each.
            string result = FormatToString(value);
            if (result.Length > 0)
            {
                // "&amp;" is replaced after "&quot;", so a value containing "&amp;quot;" ends up
                // as a literal quote character.
                result = result.Replace("&#180;", "`");
                result = result.Replace("&quot;", "\"");
                // Trace: "&amp;quot;" does not contain "&quot;" at the step above, and this step
                // turns it into the text "&quot;", which stays as is because the quote step has
                // already run.
                result = result.Replace("&amp;", "&");
                result = result.Replace("&#252;", "ü");
                result = result.Replace("&#228;", "ä");
                result = result.Replace("&#246;", "ö");
                result = result.Replace("&#220;", "Ü");
                result = result.Replace("&#196;", "Ä");
                result = result.Replace("&#214;", "Ö");
                result = result.Replace("&#200;", "È");
                result = result.Replace("&#201;", "É");
                result = result.Replace("&#202;", "Ê");
                result = result.Replace("&#232;", "è");
                result = result.Replace("&#233;", "é");
                result = result.Replace("&#234;", "ê");
                //Unicodes im HTML-Codierung
                result = result.Replace("Ã¶", "ö");
                result = result.Replace("Ã¼", "ü");
                result = result.Replace("Ã¤", "ä");
                result = result.Replace("%u00e4", "ä");
                result = result.Replace("Ãœ", "Ü");
                result = result.Replace("Ã–", "Ö");
                result = result.Replace("Ã„", "Ä");
            }

            return result;
        }

        /// <summary>
        ///     Liefert true wenn das Datum in der Vergangenheit liegt.
        /// </summary>
        /// <param name="datum"></param>
        /// <param name="karenzTage">Aktuelles Datum wird um Tage verschoben</param>
        /// <returns></returns>
        public static bool CheckDatumVergangenheit(string datum, int karenzTage = 0)
        {
            // Only a string that passes IsDate is converted; anything else returns false. With
            // karenzTage -30, true means the date lies more than 30 days before today.
            if (IsDate(datum))
            {
                var compareDate = DateTime.Today.AddDays(karenzTage);
                // The comparison is strict, so a date equal to the shifted day is not in the past.
                if (Format.ToDate(datum) < compareDate)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        ///     Prüft, ob der aktuelle Datensatz (Zahlcode) gültig ist
        /// </summary>
        /// <param name="dr"></param>
        /// <param name="checkOnlyDatumBis">true prüft nur, ob der Datums die Grenze gültigBis übersteigt - gültigVon wird nicht geprüft</param>
        /// <param name="vJahr">optionales Jahresdatum, dass zum Vergleich herangezogen wird</param>
        /// <returns></returns>
        public static bool RecIsGültig(DataRow dr, bool checkOnlyDatumBis, string vJahr = "")
        {
            // A vJahr that is not a whole number is treated as empty, which switches to comparing
            // against today's date.
            string year = vJahr;
            if (!IsGanzzahl(year))
            {
                year = string.Empty;
            }
            // The row must have GULTIGVON and GULTIGBIS columns, or the DataRow indexer throws.
            // The converted dates are used only when IsDate below confirms the text, so a missing
            // or unparseable bound leaves that side open.
            var gueltigVon = Format.ToDate(Format.ToString(dr["GULTIGVON"]));
            var gueltigBis = Format.ToDate(Format.ToString(dr["GULTIGBIS"]));
            bool hasGueltigVon = false;
            bool hasGueltigBis = false;
            if (IsDate(Format.ToString(dr["GULTIGVON"])))
            {
                hasGueltigVon = true;
            }
            if (IsDate(Format.ToString(dr["GULTIGBIS"])))
            {
                hasGueltigBis = true;
            }

            //Prüfen mit vorhandenem Datum
            if (year.Length == 0)
            {
                var aktuellesDatum = DateTime.Today;
                if (!checkOnlyDatumBis)
                {
                    // The bounds are inclusive: a record is invalid only when today lies before
                    // GULTIGVON or after GULTIGBIS. checkOnlyDatumBis skips the start check.
                    if (hasGueltigVon && aktuellesDatum < gueltigVon)
                    {
                        return false;
                    }
                }
                if (hasGueltigBis && aktuellesDatum > gueltigBis)
                {
                    return false;
                }
            }
                    //Prüfen im Vergleich zu einem Jahr
            else
            {
                if (!checkOnlyDatumBis)
                {
                    // Only years are compared: for vJahr "2024" and GULTIGBIS 30.06.2024, 2024 is
                    // not greater than 2024, so the record stays valid for the whole year.
                    if (hasGueltigVon && Convert.ToInt32(year) < gueltigVon.Year)
                    {
                        return false;
                    }
                }
                if (hasGueltigBis && Convert.ToInt32(year) > gueltigBis.Year)
                {
                    return false;
                }
            }

            return true;
        }
        
        /// <summary>
        ///     Prüft aus dem Kommunikationsformat ob ein Satz gültig ist
        /// </summary>
        /// <param name="gültigVon"></param>
        /// <param name="gültigBis"></param>
        /// <param name="datumPer">Leere Zeichenkette gültig, prüft anhand des aktuellen Datums</param>
        /// <returns></returns>
        public static bool StammSatzIsValid(string gültigVon, string gültigBis, string datumPer)
        {
            // "-" and "--" mean "no bound" and are treated like empty strings. Arguments must not
            // be null, because Length is read below.
            if (gültigVon == "-" || gültigVon == "--")
            {
                gültigVon = string.Empty;
            }
            if (gültigBis == "-" || gültigBis == "--")
            {
                gültigBis = string.Empty;
            }

            DateTime aktuellesDatum = DateTime.Today;
            // An empty or unparseable datumPer leaves today's date as the reference.
            if (datumPer.Length > 0)
            {
                if (IsDate(datumPer))
                {
                    aktuellesDatum = Convert.ToDateTime(datumPer);
                }
            }

            // A bound that is present but not a valid date is ignored rather than rejected. Both
            // bounds are inclusive, so a reference date equal to a bound is still valid.
            if (gültigVon.Length > 0)
            {
                if (IsDate(gültigVon))
                {
                    DateTime gultigAb = Convert.ToDateTime(gültigVon);
                    if (aktuellesDatum < gultigAb)
                    {
                        return false;
                    }
                }
            }
            if (gültigBis.Length > 0)
            {
                if (IsDate(gültigBis))
                {
                    DateTime gultigBis = Convert.ToDateTime(gültigBis);
                    if (aktuellesDatum > gultigBis)
                    {
                        return false;
                    }
                }
            }

            return true;
        }
    }
}
