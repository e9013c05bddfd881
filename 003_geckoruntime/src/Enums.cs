/*
 * Groups fixed codes and their display labels as enums, constants and nested classes.
 * Verrechnung.Basis and Verrechnung.Art each offer List, which returns code/label pairs, and a
 * Code class holding the raw strings. Basis.Name maps a code back to its label, and Kontenrahmen
 * holds single-letter constants.
 */
using System.Collections.Generic;

namespace gecko.runtime
{
    public class Enums
    {
        public Enums()
        { }

        /// <summary>
        /// The values are numbered explicitly, so each name keeps its value wherever it is stored
        /// as an integer.
        /// </summary>
        public enum MandantGruppe
        {
            DATABASE = 0,
            PROXY = 1,
            ADRESSE = 2,
            PATH = 3,
            PORTAL = 4,
            RAPP = 5,
            BAKO = 6,
            PEKO = 7,
            PEKO_SH = 8,
            ANBU = 9,
            WHG = 10,
            PORTFOLIO = 11,
            CONTRACTS = 12
        }

        public enum AnwenderGruppe
        {
            Administrator = 0,
            User = 1
        }

        public class Verrechnung
        {
            public Verrechnung()
            { }

            public class Basis
            {
                /// <summary>
                /// Returns a new list on each call, in the order E, P, R, L, so callers may change
                /// it freely.
                /// </summary>
                public static List<System.Collections.Generic.KeyValuePair<string, string>> List()
                {
                    List<KeyValuePair<string, string>> L = new List<KeyValuePair<string, string>>();
                    L.Add(new KeyValuePair<string, string>("E", "Pro Einheit"));
                    L.Add(new KeyValuePair<string, string>("P", "Pauschal"));
                    L.Add(new KeyValuePair<string, string>("R", "Rechnungsbeleg")); //Kann nix verrechnet werden, dient nur zur Information
                    L.Add(new KeyValuePair<string, string>("L", "Interne Leistung (Std. x Ansatz)"));
                    return L;
                }
                /// <summary>
                /// Compares the id against the Code constants. Any other id, including null, gives
                /// "N/A".
                /// </summary>
                public static string Name(string id)
                {
                    if (id == Code.ProEinheit) { return "Pro Einheit"; }
                    else if (id == Code.Pauschal) { return "Pauschal"; }
                    else if (id == Code.Rechnung) { return "Rechnungsbeleg"; }
                    else if (id == Code.Leistung) { return "Interne Leistung (Std. x Ansatz)"; }
                    return "N/A";
                }
                public Basis()
                { }

                public class Code
                {
                    /// <summary>
                    /// Lists only E, P and R; L is defined below but is not part of this range.
                    /// </summary>
                    public const string RangeBASIS = "E,P,R";
                    public const string Pauschal = "P";
                    public const string ProEinheit = "E";
                    public const string Rechnung = "R"; //Kann nix verrechnet werden, dient nur zur Information
                    public const string Leistung = "L";
                    public Code()
                    { }
                }
            }


            public class Art
            {
                /// <summary>
                /// Returns two codes, V and I, in that order. Unlike Basis, this class has no Name
                /// lookup.
                /// </summary>
                public static List<System.Collections.Generic.KeyValuePair<string, string>> List()
                {
                    List<KeyValuePair<string, string>> L = new List<KeyValuePair<string, string>>();
                    L.Add(new KeyValuePair<string, string>("V", "Verrechnen"));
                    L.Add(new KeyValuePair<string, string>("I", "Intern (nicht verrechenbar)"));
                    return L;
                }
                public Art()
                { }

                public class Code
                {
                    public const string Verrechnen = "V";
                    public const string Intern = "I";
                    public Code()
                    { }
                }
            }

        }

        public class Kontenrahmen
        {
            public const string SOLL = "S";
            public const string HABEN = "H";
            public const string EINNAHME = "E";
            public const string AUSGABE = "A";
            public Kontenrahmen()
            { }
        }

    }
}
