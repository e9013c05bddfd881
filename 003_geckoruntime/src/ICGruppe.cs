using gecko.runtime;

namespace gecko.runtime
{
    /// <summary>
    /// Gruppenkatalog (Basistabelle für Gruppenkatalog)
    /// </summary> 
    public class ICGruppe
    {


        /// <summary>
        /// Group keys of the lookup catalogue. Each value selects one group of keyed entries, so
        /// two constants with the same value address the same group. Changing a value orphans the
        /// entries already stored under the old key. Callers compiled against the old const keep
        /// the old value until they are rebuilt.
        /// </summary>
        public const string Rolle = "ROLLE";


        public const string Kalender = "KALENDER";

        /// <summary>
        /// One key serves both meetings and contacts, so entries added for one appear in the other.
        /// </summary>
        public const string Verteiler = "VERTEILER"; // für Sitzung und Kontakte
        /// <summary>
        /// Same value as DokumentenOrdner, so both constants address one and the same group. Its
        /// existing comment says the value is also a table name, so it must stay "DOCGRUPPE".
        /// </summary>
        public const string Ordner_UNUSED = "DOCGRUPPE"; // ist bereits in benutzung für dok. gruppe! Bitte NICHT ändern, da Name der Tabelle ist
        /// <summary>
        /// The three DOCGRP_ keys below keep document folders for objects, subjects and contracts
        /// in separate groups, apart from the shared "DOCGRUPPE".
        /// </summary>
        public const string OrdnerObjekte = "DOCGRP_OBJEKT";
        public const string OrdnerSubjekte = "DOCGRP_SUBJEKT";
        public const string OrdnerVerträge = "DOCGRP_CONTRACT";

        public const string Themen = "THEMA";

        /// <summary>
        /// Geschlüsselte den Artikeln zugeordnete Mengeneinheiten
        /// </summary>
        public const string Mengeneinheit = "ME";

        /// <summary>
        /// Geschlüsselte den Artikeln zugeordneten Währungseinheiten
        /// </summary>
        public const string Währungseinheit = "WE";

        /// <summary>
        /// Mitarbeiter: Standortbezeichnungen
        /// </summary>
        public const string Standort = "STANDORT";

        /// <summary>
        /// Kostenartentabelle: Buchungsjahre
        /// </summary>
        public const string Buchungsjahr = "BUCHJ";

        /// <summary>
        /// Kostenartentabelle: Buchungsbereiche
        /// </summary>
        public const string Buchungsbereich = "BUCHTYP";

        /// <summary>
        /// Mehrwertsteuertabelle: Nummern
        /// </summary>
        public const string Mehrwertsteuer = "TAXID";

        /// <summary>
        /// Geschlüsselte Artikelgruppen
        /// </summary>
        public const string ArtikelGruppe = "ARTGRUPPE";

        /// <summary>
        /// Geschlüsselte Rechnungskreise
        /// </summary>
        public const string Rechnungskreis = "KTOKREIS";

        /// <summary>
        /// Geschlüsselte Konti-Stellungen (Kontenplanung)
        /// </summary>
        public const string Kontostellung = "KTOCODE";

        /// <summary>
        /// Geschlüsselte Kontenbereiche (Kontenplanung)
        /// </summary>
        public const string Kontobereich = "KTOBEREICH";

        /// <summary>
        /// Geschlüsselten Konto-Zuordnungskategorien (Kontenplanung)
        /// </summary>
        public const string Kontozuordnung = "KTOZUORD";

        /// <summary>
        /// Geschlüsselte Dokumenten-Ordnerzuordnungen 
        /// </summary>
        public const string DokumentenOrdner = "DOCGRUPPE";

        /// <summary>
        /// Geschlüsselte Adressgruppen
        /// </summary>
        public const string AdressGruppe = "ADRART";

        /// <summary>
        /// Geschlüsselte Branchencodes
        /// </summary>
        public const string Branchencode = "ABRANCHE";

        /// <summary>
        /// Geschlüsselte Adress-Konzerne
        /// </summary>
        public const string Konzern = "KONZERN";

        /// <summary>
        /// Konfession, Zivilstand and Verwandtschaftsgrad are person attributes held as keyed
        /// groups. Their values are the stored group keys.
        /// </summary>
        public const string Konfession = "KONFESSION";


        public const string Zivilstand = "ZIVILSTAND";

        public const string Verwandtschaftsgrad = "VERWANDT";

        /// <summary>
        /// Geschlüsselte Organisations-klassen
        /// </summary>
        public const string OrganKlasse = "ORGANKLASSE";

        /// <summary>
        /// Geschlüsselte Debitoren-Rabattklassen
        /// </summary>
        public const string Rabattgruppe = "RABATT";

        /// <summary>
        /// Geschlüsselte Referenzen (Land, Ort, Gemeinde)
        /// </summary>
        public const string AdressReferenz = "REFERENZ";

        /// <summary>
        ///  Geschlüsselte Status für Nationalitäten
        /// </summary>
        public const string Aufenthaltsstatus = "ASTATUS";

        /// <summary>
        /// The three contact characteristic groups differ only in the trailing digit, so a caller
        /// can build the key as "ADRMERKMALE" plus 1, 2 or 3.
        /// </summary>
        public const string KontaktMerkmalsGruppe1 = "ADRMERKMALE1";

        public const string KontaktMerkmalsGruppe2 = "ADRMERKMALE2";

        public const string KontaktMerkmalsGruppe3 = "ADRMERKMALE3";

        public const string Kampagne = "KAMPAGNE"; // Fundraising / Campaign

        /// <summary>
        /// Geschlüsselte Parzellenarten für Liegenschaften
        /// </summary>
        public const string ParzellenArt = "PARZART";

        /// <summary>
        /// Kataster-Standort-Tabelle für Liegenschaften, Projektkontrolle
        /// </summary>
        public const string ParzelleStandort = "PARZSTANDORT";

        /// <summary>
        /// Geschlüsselte Zonen
        /// </summary>
        public const string Zonen = "GRUZONE";

        /// <summary>
        /// Geschlüsselte Grundbuchkreise
        /// </summary>
        public const string GrundbuchKreise = "GRDBUCHNR";

        /// <summary>
        /// Geschlüsselte Gebäude-Eigentümertypen
        /// </summary>
        public const string GebäudeEigentum = "GEBEIGENTUM";

        /// <summary>
        /// Geschlüsselte Gebäude-Hauptgruppen
        /// </summary>
        public const string GebäudeHauptgruppe = "GEBBEREICH";

        /// <summary>
        /// Geschlüsselte Gebäude-Klassen
        /// </summary>
        public const string GebäudeKlasse = "GEBKLASSE";

        /// <summary>
        /// Geschlüsselte Gebäude-Strategie
        /// </summary>
        public const string GebäudeStrategie = "GEBSTRATEGIE";

        /// <summary>
        /// The trailing 1 appears in the member name only. The stored key is "SCHUTZSTATUS" with no
        /// digit.
        /// </summary>
        public const string Schutzstatus1 = "SCHUTZSTATUS";

        public const string Schutzzone = "SCHUTZZONE";

        /// <summary>
        /// The member name is spelled "Bewirschaftung", but the key is "GEBBEWIRTSCHAFTUNG".
        /// Callers refer to the member name, so renaming it breaks them even though the value stays
        /// the same.
        /// </summary>
        public const string GebäudeBewirschaftung = "GEBBEWIRTSCHAFTUNG";

        public const string GebäudeNutzung = "GEBNUTZUNG";

        public const string GebäudeAuflagen = "GEBAUFLAGEN";

        /// <summary>
        /// Geschlüsselte Gebäude-Eigentümervertretung
        /// </summary>
        public const string Eigentümervertretung = "EIGENTUMVERTRETUNG"; // 'EIGENTUMVERTRETUNG'

        /// <summary>
        /// Geschlüsselte Gebäude-Nutzende/ Bewohnende
        /// </summary>
        public const string Nutzende = "NUTZENDE";


        /// <summary>
        /// Geschlüsselte Heizenergiearten
        /// </summary>
        public const string Heizungenergie = "HEIZENERGIE";


        /// <summary>
        /// Geschlüsselte Merkmals-Kategorien von Gebäude
        /// </summary>
        public const string GebäudeMerkmale = "GEBMERKMALE";

        /// <summary>
        /// Gebäudemerkmalsgruppe 1
        /// </summary>
        public const string GebäudeMerkmalsGruppe1 = "GEBMERKMALE1";

        /// <summary>
        /// Gebäudemerkmalsgruppe 2
        /// </summary>
        public const string GebäudeMerkmalsGruppe2 = "GEBMERKMALE2";

        /// <summary>
        /// Gebäudemerkmalsgruppe 3
        /// </summary>
        public const string GebäudeMerkmalsGruppe3 = "GEBMERKMALE3";

        /// <summary>
        /// Geschlüsselte Immobilienart (Reservationssystem)
        /// </summary>
        public const string Raumart = "RAUMART";

        /// <summary>
        /// Geschlüsselte Immobilienbestuhlungsbeschreibungen (Reservationssystem)
        /// </summary>
        public const string Raumbestuhlung = "RAUMBESTUHLUNG";

        /// <summary>
        /// Raumgruppe - geschlüsselte Raumzuordnungskategorien (Reservationsystem)
        /// </summary>
        public const string Raumgruppe = "RAUMGRUPPE";

        /// <summary>
        /// Geschlüsselte Belegung-Optionen 1
        /// </summary>
        public const string RaumLeistungOption1 = "RAUMLEIOPT1";


        /// <summary>
        /// Immobilien-Stundenplaneinträge (Reservationssystem).
        /// </summary>
        public const string RaumStundenplan = "RESSTDPLAN";

        /// <summary>
        /// Material-Aktivitätszuordnung (Reservationssystem).
        /// </summary>
        public const string Materialgruppe = "MATGRUPPE";

        /// <summary>
        /// Art der Buchungsinformation welche per Doku oder Mail in der Reservation versandt wird.
        /// </summary>
        public const string BuchungstextMail1 = "RESSTXT";

        /// <summary>
        /// Network: Thema, Schulfach
        /// </summary>
        public const string Schulfach = "SCHULFACH";

        /// <summary>
        /// Geschlüsselte Schulkl. nach Schülern erfassen (in Adresse Typ Schüler)
        /// </summary>
        public const string Schulklasse_TOCHECK = "SCHULKLASSE";

        /// <summary>
        /// Geschlüsselte Schulkurse
        /// </summary>
        public const string Schulkurse = "SCHULKURS";

        /// <summary>
        /// Historische Struktur  für Lehrer (in Adresse Typ lehrer)
        /// </summary>
        public const string Schullehrer = "LEHRER";


        /// <summary>
        /// Jumbo / Veranstaltungen: Zeitplanerfarben
        /// </summary>
        public const string JumboFarben = "KFARBE";

        /// <summary>
        /// Event: Programmnr.
        /// </summary>
        public const string ProgrammNrEvent = "PROGRAMMNR";

        /// <summary>
        /// Event: Mitarbeiter nur mit Typ KDPROP
        /// </summary>
        public const string Propagandist = "PROPAGANDIST";


        /// <summary>
        /// Teilnehmerstatus
        /// </summary>
        public const string TeilnehmerStatus = "EVENTMEMBERSTATUS";

        /// <summary>
        /// Geschlüsselte Themen-Veranstalter
        /// </summary>
        public const string Veranstalter = "VERANSTALTER";

        /// <summary>
        /// Welchen Text diverse Verarbeitungen verwenden können
        /// </summary>
        public const string BuchungstextRapp = "BUCHTXT";

        /// <summary>
        /// Geschlüsselte Rappkonti-Kategorien
        /// </summary>
        public const string Kontogruppe = "KTOGRUPPE";

        /// <summary>
        /// Geschlüsselte Stundenpläne (Regelarbeitszeiten)
        /// </summary>
        public const string Stundenplan = "STDPLAN";

        /// <summary>
        /// Geschlüsselte Rappkonti-Zeitklassen
        /// </summary>
        public const string Zeitgruppe = "KTOKLASSE";

        /// <summary>
        /// Abwesenheitscodes für Zeitbuchungen
        /// </summary>
        public const string Abwesenheitscode = "ABWCODE";

        /// <summary>
        /// Anstellungsbedingungen pro Mitarbeiter.
        /// </summary>
        public const string Mitarbeitergruppe = "MITARBEITERKAT";

        /// <summary>
        /// Key of the document register group. It is distinct from the folder keys DOCGRUPPE and
        /// DOCGRP_.
        /// </summary>
        public const string DokumentRegister = "DOCREGISTER";

        /// <summary>
        /// Geschlüsselte Rappkonti-Kategorien
        /// </summary>
        public const string Fehlerkonto = "QMSKONTO";

        /// <summary>
        /// Fehler-Folgetabelle
        /// </summary>
        public const string FehlerFolge = "FFOLGE";

        /// <summary>
        /// Fehler-Verrechnung
        /// </summary>
        public const string FehlerVerrechnung = "FCODE";

        /// <summary>
        /// Fehler-Gruppe
        /// </summary>
        public const string FehlerGruppe = "FGRUPPE";

        /// <summary>
        /// Kundenkategorie
        /// </summary>
        public const string KundenKategorie = "KKATEGORIE";

        /// <summary>
        /// Indikator für Controlling
        /// </summary>
        public const string ControllingIndikator = "QINDIKATOR";

        /// <summary>
        /// Controllingkarte
        /// </summary>
        public const string ControllingKarte = "QKARTE";

        /// <summary>
        /// Organisationseinheit
        /// </summary>
        public const string Organisationseinheit = "ORGEINHEIT";

        /// <summary>
        /// Pendenzenbetreff
        /// </summary>
        public const string qBetreff = "QBETREFF";

        /// <summary>
        /// Pendenzenempfänger
        /// </summary>
        public const string qEmpfänger = "QEMPFANG";

        /// <summary>
        /// Kontrollblatt
        /// </summary>
        public const string qKontrollblatt = "QKTRLBLATT";

        /// <summary>
        /// Vertragstypen
        /// </summary>
        public const string Vertragstyp1 = "VERTRAGSTYP";

        /// <summary>
        /// Abteilung
        /// </summary>
        public const string Abteilung = "ABTEILUNG";

        /// <summary>
        /// Objekt
        /// </summary>
        public const string Objekt_FIBU = "OBJEKT";

        /// <summary>
        /// Teilobjekt
        /// </summary>
        public const string Teilobjekt_FIBU = "TEILOBJEKT";

        /// <summary>
        /// Projektkontrolle: Projektgruppe
        /// </summary>
        public const string Projektgruppe = "PROJGRUPPE";


        // FRIEDHOFSVERWALTUNG GRUPPEN

        /// <summary>
        /// Friedhofsverwaltung: Liste Grabarten
        /// </summary>
        public const string Grabarten = "GRABART";

        /// <summary>
        /// Friedhofsverwaltung: Friedhofsektoren
        /// </summary>
        public const string Friedhofsektoren = "FRSEKTOR";

        /// <summary>
        /// Friedhofsverwaltung: Bestattungstexte
        /// </summary>
        public const string Bestattungstexte = "BESTTXT";

        /// <summary>
        /// Friedhofsverwaltung: Bestattungsarten
        /// </summary>
        public const string Bestattungsart = "BESTATTART";

        /// <summary>
        /// Friedhofsverwaltung: Gestalttungspläne
        /// </summary>
        public const string Gestaltungsplan = "GESTPLAN";

        /// <summary>
        /// Friedhofsverwaltung: BfS welche relevant sind
        /// </summary>
        public const string BfsArbeit = "BFSARBEIT";

        /// <summary>
        /// Friedhofsverwaltung: Anstossplanung für Gräber
        /// </summary>
        public const string Anstossplan = "ANSTOSSPLAN";

        /// <summary>
        /// Key for construction tasks used by the building administration.
        /// </summary>
        public const string BauAufgaben = "BAUAUFGABE";

        /// <summary>
        /// Bauadministration / Reginfo: Portfolio-Informationen pro Objekt.
        /// </summary>
        public const int BakoInfoMax = 7;

        /// <summary>
        /// Bauadministration / Reginfo: Portfolio-Informationen pro Objekt.
        /// </summary>
        public const string BAKOINFO = "BAKOINFO";

        /// <summary>
        /// Prefix für Registerplan-Gruppen 
        /// </summary>      
        public const string RegGruppe = "REGGRP_";

        /// <summary>
        /// Gemeinde Schlüssel // Fälle / Baubewilligung
        /// </summary>
        public const string Gemeinde = "REGGDE";

        /// <summary>
        /// Registraturplan Schlüssel // Fälle / Baubewilligung
        /// </summary>
        public const string Registraturplan = "REGPLAN";

        /// <summary>
        /// dient der aktuellen Stauerberechnung, Hypothekarsteuer Steuergründe
        /// </summary>
        public const string SteuergrundHST = "HSTGRUND"; // ist relevant für Steuerberechnung

        /// <summary>
        /// dient der aktuellen Hypothekarsteuererklärung, Steuerbefreiung
        /// </summary>
        public const string SteuerbefreiungHST = "HSTBEFREIUNG"; // ist relevant für Steuerberechnung

        /// <summary>
        /// dient der aktuellen Grundstückgewinnsteuererklärung, Steuerbefreiung
        /// </summary>
        public const string SteuerbefreiungGGST = "GGSTBEFREIUNG"; // ist relevant für Steuerberechnung

        /// <summary>
        /// Pflegefinanzierung: Pflegestufen (gemäss Vertrag)
        /// </summary>
        public const string PflegestufeHeim = "PFSTUFE";

        /// <summary>
        /// Main category and group of fixed assets. The values are the stored keys "INVKATEGORIE"
        /// and "INVGRUPPE".
        /// </summary>
        public const string AnlageHauptgruppe = "INVKATEGORIE";

        /// <summary>
        /// Sub-level below AnlageHauptgruppe. Its value is "INVGRUPPE".
        /// </summary>
        public const string Anlagegruppe = "INVGRUPPE";

    }
}
