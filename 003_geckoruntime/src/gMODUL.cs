/*
 * Module codes as string constants, plus a lookup that turns a code into a German display name.
 * Name checks the code against some of these constants one at a time and returns the label of the
 * match. Anything else falls through to a default label.
 */
namespace gecko.runtime {
    public class gMODUL {

        public const string Rapport = "RAPP";
        public const string Finanzbuchhaltung = "FIBU";
        public const string Schlüssel = "KEYMGT";
        public const string Vorsorge = "VORS";
        public const string Reservationen = "RES";
        public const string Veranstaltungen = "EVENT";
        public const string Vertragsmanagement = "VERM";
        public const string Projektkontrolle = "PROJ";
        public const string Portfolio = "OBJ";
        public const string Baukontrolle = "BAKO";
        public const string Registerkontrolle = "PEKO";
        public const string Friedhofsverwaltung = "PEKO_FR";
        public const string Sozialhilfe = "PEKO_SH";
        public const string Pflegefinanzierung = "PEKO_PF";
        public const string Anlagenbuchhaltung = "ANBU";
        public const string Qualität = "QMS";
        public const string Geschäfte = "BCM";
        public const string Kontakte = "CRM";
        public const string Policenverwaltung = "GPIS";

        /// <summary>
        /// The comparison uses string ==, which is exact and case-sensitive, so "rapp" or "PEKO "
        /// match nothing, and null matches nothing either. Because matching is exact, "PEKO_FR"
        /// does not hit the "PEKO" branch even though it shares that prefix.
        /// </summary>
        public static string Name(string modulID) {
            if (modulID == gMODUL.Rapport) {
                return "Zeit, Spesen und Leistungen";
            }

            if (modulID == gMODUL.Baukontrolle) {
                return "Bauadministration";
            }

            if (modulID == gMODUL.Registerkontrolle) {
                return "Fallführung";
            }

            if (modulID == gMODUL.Sozialhilfe) {
                return "Sozialhilfe";
            }

            if (modulID == gMODUL.Friedhofsverwaltung) {
                return "Friedhofsverwaltung";
            }

            if (modulID == gMODUL.Pflegefinanzierung) {
                return "Pflegefinanzierung";
            }

            if (modulID == gMODUL.Anlagenbuchhaltung) {
                return "Anlagenbewirtschaftung";
            }

            if (modulID == gMODUL.Reservationen) {
                return "Reservationen";
            }

            if (modulID == gMODUL.Projektkontrolle) {
                return "Projektmanagement";
            }

            if (modulID == gMODUL.Qualität) {
                return "Qualität und Controlling";
            }

            if (modulID == gMODUL.Finanzbuchhaltung) {
                return "Finanzbuchhaltung";
            }

            // This default is returned for null, for unknown codes and for constants with no
            // branch above, for example Vorsorge ("VORS") or Kontakte ("CRM").
            return "Einstellungen";
        }

    }
}
