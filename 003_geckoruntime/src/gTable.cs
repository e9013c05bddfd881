namespace gecko.runtime
{
    /// <summary>
    /// Kürzel von Tabellen.
    /// </summary>
    public class Tabellen
    {

        /// <summary>
        /// Portal_Accounts
        /// </summary>
        public const string tblPortalAccounts = "Portal_Accounts";

        /// <summary>
        /// Portal_Users
        /// </summary>
        public const string tblUsers = "Portal_Users";

        /// <summary>
        /// Portal_Roles
        /// </summary>
        public const string tblRoles = "Portal_Roles";

        /// <summary>
        /// Portal_UserRoles
        /// </summary>
        public const string tblUserRolesToDelete = "Portal_UserRoles";

        /// <summary>
        /// Portal_UserAccounts
        /// </summary>
        public const string tblUserAccounts1 = "Portal_UserAccounts";        

        /// <summary>
        /// Portal_Guests
        /// </summary>
        public const string tblPortalGuests = "Portal_Guests";

        /// <summary>
        /// Portal_GuestActions
        /// </summary>
        public const string tblPortalGuestActions = "Portal_GuestActions";

        /// <summary>
        /// Portal_Zugriff
        /// </summary>
        public const string tblPortalZugriff = "Portal_Zugriff";

        /// <summary>
        /// Tabelle 'v_land'
        /// </summary>
        public const string tblLand1 = "v_land";

        /// <summary>
        /// Tabelle 'v_plz'
        /// </summary>
        public const string tblPlz1 = "v_plz";

        /// <summary>
        /// Tabelle 'v_kanton'
        /// </summary>
        public const string tblKanton = "v_kanton";

        /// <summary>
        /// Tabelle 'v_gemeinde'
        /// </summary>
        public const string tblGemeinde = "v_gemeinde";

        /// <summary>
        /// Tabelle 'v_strassen' - Ist nur eine Strassenkatalog
        /// </summary>
        public const string tblStrassen = "v_strassen";

        /// <summary>
        /// Names of database tables. The strings must match the stored table names exactly. A
        /// renamed table needs its constant changed here and every caller rebuilt, because const
        /// values are copied into the assemblies that use them.
        /// </summary>
        public const string tblIndexierung = "v_indexierung";

        /// <summary>
        /// Tabelle 'Zugriff'
        /// </summary>
        public const string tblUserZugriff = "Zugriff";

        /// <summary>
        /// Tabelle 'ZugriffBereich'
        /// </summary>
        public const string tblUserZugriffBereich = "ZugriffBereich";

        /// <summary>
        /// Tabelle 'ZugriffDokument'
        /// </summary>
        public const string tblUserZugriffDok = "ZugriffDokument";

        /// <summary>
        /// Tabelle 'Mandant'
        /// </summary>
        public const string tblMandant = "Mandant";

        /// <summary>
        /// Tabelle 'Portal_Areas'
        /// </summary>
        public const string tblAreas = "Portal_Areas"; // für webISA Server

        /// <summary>
        /// Tabelle 'Settings'
        /// </summary>
        public const string tblSettings = "Settings";

        /// <summary>
        /// The constant is named InternCode, but the table it names is "MyInternCode".
        /// </summary>
        public const string tblInternCode = "MyInternCode";

        /// <summary>
        /// Tabelle 'Bereich'
        /// </summary>
        public const string tblBereich = "Bereich";

        /// <summary>
        /// Tabelle 'Stamm'
        /// </summary>
        public const string tblStamm = "Stamm";

        /// <summary>
        /// Tabelle 'StammJahr'
        /// </summary>
        public const string tblStammJahr = "StammJahr";

        /// <summary>
        /// Tabelle 'StammMonat'
        /// </summary>
        public const string tblStammMonat = "StammMonat";

        /// <summary>
        /// Tabelle 'StammWoche'
        /// </summary>
        public const string tblStammWoche = "StammWoche";

        /// <summary>
        /// Tabelle 'SollStdDt'
        /// </summary>
        public const string tblKalender = "SollStdDt";

        /// <summary>
        /// Tabelle 'KPunkt'
        /// </summary>
        public const string tblKpunkt = "KPunkt";

        /// <summary>
        /// Tabelle 'Verfahren'
        /// </summary>
        public const string tblVerfahren2 = "Verfahren";

        /// <summary>
        /// Tabelle 'TraktandenKopf'
        /// </summary>
        public const string tblTraktandenKopf = "TraktandenKopf";

        /// <summary>
        /// Tabelle 'TraktandenPos'
        /// </summary>
        public const string tblTraktanden = "TraktandenPos";

        /// <summary>
        /// Tabelle 'Notiz'
        /// </summary>
        public const string tblNotizenWindowsClient = "Notiz";

        /// <summary>
        /// Tabelle 'Journal'
        /// </summary>
        public const string tblJournal = "Journal";

        /// <summary>
        /// Tabelle 'RessortZugriff'
        /// </summary>
        public const string tblRessortZugriff1 = "RessortZugriff";

        /// <summary>
        /// Tabelle 'Textbausteine'
        /// </summary>
        public const string tblTextbausteine = "Textbausteine";

        /// <summary>
        /// Tabelle 'TextbausteineMatrix'
        /// </summary>
        public const string tblTextbausteineMatrix = "TextbausteineMatrix";

        /// <summary>
        /// Tabelle 'Adresse' für Adresse/Person
        /// </summary>
        public const string tblAdresse = "Adresse";

        /// <summary>
        /// Tabelle 'AdrMerkmale' für Adressen-Zusatzinformationen
        /// </summary>
        public const string tblAdrMerkmale = "AdrMerkmale";

        /// <summary>
        /// Tabelle 'AdrGruppe' für Adressen-Zusatzinformationen
        /// </summary>
        public const string tblAdrGruppe = "AdrGruppe";

        /// <summary>
        /// Tabelle 'AdrKontakt' für Adressen-Zusatzinformationen
        /// </summary>
        public const string tblAdrKontakt = "AdrKontakt";

        /// <summary>
        /// Tabelle 'AdresseDok' für Adressen-Zusatzinformationen
        /// </summary>
        public const string tblAdresseDok = "AdresseDok";

        /// <summary>
        /// Projektkontrolle: 'Projekt'
        /// </summary>
        public const string tblProjekt = "Projekt";

        /// <summary>
        /// Projektkontrolle: 'ProjTermin'
        /// </summary>
        public const string tblProjTermin = "ProjTermin";

        /// <summary>
        /// Projektkontrolle: 'ProjKosten'
        /// </summary>
        public const string tblProjKosten = "ProjKosten";

        /// <summary>
        /// Projektkontrolle: 'ProjBuchung'
        /// </summary>
        public const string tblProjBuchung = "ProjBuchung";

        /// <summary>
        /// Projektkontrolle: 'ProjSatz'
        /// </summary>
        public const string tblProjSatz = "ProjSatz";

        /// <summary>
        /// Projektkontrolle: 'ProjSubjekt'
        /// </summary>
        public const string tblProjSubjekt = "ProjSubjekt";

        /// <summary>
        /// The project tables below share the "Proj" prefix with Projekt, ProjTermin and the
        /// related tables above.
        /// </summary>
        public const string tblProjObjekt = "ProjObjekt";

        public const string tblProjObjektBauteile = "ProjObjektBauteile";

        public const string tblProjFiles = "ProjFiles";

        /// <summary>
        /// FibuBuchung and Buchung are separate tables. tblRechnung names "BuchRechnung", not
        /// "Rechnung".
        /// </summary>
        public const string tblFibuBuchung = "FibuBuchung";

        public const string tblFibuBudget = "FibuBudget";

        public const string tblFaktura = "Faktura";

        public const string tblBuchung = "Buchung";

        /// <summary>
        /// The member is named Rechnung, but the table name is "BuchRechnung".
        /// </summary>
        public const string tblRechnung = "BuchRechnung";



        /// <summary>
        /// QmsPendenz is a table of its own, distinct from Pendenz, PenKopf and HEADERPEN below.
        /// </summary>
        public const string tblQmsPendenz = "QmsPendenz";

        public const string tblQmsPenZugriff = "QmsPenZugriff";

        /// <summary>
        /// Liegenschaften: 'Parzelle' für Grundstücke
        /// </summary>
        public const string tblParzelle = "Parzelle";

        /// <summary>
        /// Neighbour table of the plot tables.
        /// </summary>
        public const string tblAnstoss = "Anstoss";

        /// <summary>
        /// Liegenschaften: 'Besitzer' für Grundstückeigentümer
        /// </summary>
        public const string tblEigentum = "Besitzer";

        /// <summary>
        /// Liegenschaften: 'Rechte' für Grundstückberechtigte
        /// </summary>
        public const string tblParzRechte1 = "ParzRechte";

        /// <summary>
        /// Liegenschaften: 'ParzNutzung' für Grundstücknutzungen
        /// </summary>
        public const string tblParzNutzung = "ParzNutzung";

        /// <summary>
        /// Plot change records. PendenzParzMut is the case-side counterpart of this table.
        /// </summary>
        public const string tblParzMutation = "ParzMutation";


        /// <summary>
        /// Liegenschaften: 'Objekt' für Grundstückobjekte
        /// </summary>
        public const string tblObjekt = "Objekt";

        /// <summary>
        /// Tabelle 'ObjektKinder'
        /// </summary>
        public const string tblObjektKinder1 = "ObjektKinder";

        /// <summary>
        /// Tabelle 'ObjektMerkmale'
        /// </summary>
        public const string tblObjektMerkmale = "ObjektMerkmale";

        /// <summary>
        /// The Objekt child tables below all share the "Objekt" prefix.
        /// </summary>
        public const string tblObjektBewertung = "ObjektBewertung";

        public const string tblObjektTeile = "ObjektTeile";

        public const string tblObjektPlanung = "ObjektPlanung";

        /// <summary>
        /// Tabelle 'ObjekFiles'
        /// </summary>
        public const string tblObjektFiles1 = "ObjektFiles";

        /// <summary>
        /// Tabelle 'ObjektMeldung'
        /// </summary>
        public const string tblObjektMeldung = "ObjektMeldung";

        /// <summary>
        /// Tabelle 'ObjektMeldungMatrix'
        /// </summary>
        public const string tblObjektMeldungMatrix = "ObjektMeldungMatrix";

        /// <summary>
        /// Tabelle 'ObjektMeldungPerson'
        /// </summary>
        public const string tblObjektMeldungPerson = "ObjektMeldungPerson";

        // GWR -------------------------------------------------------------------------
        /// <summary>
        /// Liegenschaften: 'Gebaeude' für Grundstückgebäude
        /// </summary>
        public const string tblGwrGebäude = "Gebaeude";

        /// <summary>
        /// Liegenschaften: 'GebEingang' für Grundstückgebäudeingang
        /// </summary>
        public const string tblGwrGebEingang = "GebEingang";

        /// <summary>
        /// Tabelle 'Wohnung'.
        /// </summary>
        public const string tblGwrWohnung = "Wohnung";

        /// <summary>
        /// Tabelle 'GebKataster'.
        /// </summary>
        public const string tblGebäudeParzelle = "GebKataster";

        /// <summary>
        /// Tabelle 'GebRaum'.
        /// </summary>
        public const string tblGebäudeRaum = "GebRaum";

        /// <summary>
        /// Table for GVL imports, listed among the building tables.
        /// </summary>
        public const string tblImportGVL = "ImportGVL";

        /// <summary>
        /// Tabelle 'GebKlasse'.
        /// </summary>
        public const string tblGebäudeKlasse = "GebKlasse";

        /// <summary>
        /// GebBauteile and GebSchaden sit next to the other "Geb" building tables.
        /// </summary>
        public const string tblGebäudeBauteile = "GebBauteile";

        public const string tblGebäudeSchaden = "GebSchaden";

        /// <summary>
        /// Tabelle 'GebPlanung'.
        /// </summary>
        public const string tblGebäudePlanung1 = "GebPlanung";

        /// <summary>
        /// Tabelle 'GebKontakte'.
        /// </summary>
        public const string tblGebäudeKontakte = "GebKontakte";

        /// <summary>
        /// Tabelle 'GebZugriff'.
        /// </summary>
        public const string tblGebäudeZugriffe = "GebZugriff";

        /// <summary>
        /// Tabelle 'GebTeile'.
        /// </summary>
        public const string tblGebäudeTeile = "GebTeile";

        /// <summary>
        /// Tabelle 'GebTeileTermin'.
        /// </summary>
        public const string tblGebäudeTeileTermin = "GebTeileTermin";

        /// <summary>
        /// Categories of building parts. It belongs with GebTeile and GebTeileTermin.
        /// </summary>
        public const string tblGebäudeTeileKategorie = "GebTeileKategorie";

        /// <summary>
        /// Liegenschaften Strassen: 'Strasse' für Strassenstamm - neu 'gwr_adrcat'
        /// </summary>
        public const string tblGwrStrasse = "Strasse";

        /// <summary>
        /// Tabelle 'StrasseTeile'.
        /// </summary>
        public const string tblStrasseTeile = "StrasseTeile";

        /// <summary>
        /// Tabelle 'StrassePlanung'.
        /// </summary>
        public const string tblStrassePlanung = "StrassePlanung";


        /// <summary>
        /// Tabelle 'VertragArt'.
        /// </summary>
        public const string tblVertragArt = "VertragArt";

        /// <summary>
        /// Tabelle 'Vertrag'.
        /// </summary>
        public const string tblVertrag = "Vertrag";

        /// <summary>
        /// Tabelle 'VertragFile'.
        /// </summary>
        public const string tblVertragFile = "VertragFile";  // OLD

        /// <summary>
        /// "VertragFiles", with the s, is a different table from the "VertragFile" in
        /// tblVertragFile above. Take care not to swap them.
        /// </summary>
        public const string tblVertragFiles = "VertragFiles";

        /// <summary>
        /// The contract tables below all key on the "Vertrag" prefix.
        /// </summary>
        public const string tblVertragOptionen = "VertragOptionen";

        /// <summary>
        /// Tabelle 'VertragSubjekt'.
        /// </summary>
        public const string tblVertragSubjekt = "VertragSubjekt";

        /// <summary>
        /// Contract-to-object link. VertragSubjekt above is the subject side.
        /// </summary>
        public const string tblVertragObjekt = "VertragObjekt";

        /// <summary>
        /// Changes to contracts.
        /// </summary>
        public const string tblVertragMutation = "VertragMutation";

        /// <summary>
        /// Contract payment schedule. The payments actually made go into VertragZahlungen.
        /// </summary>
        public const string tblVertragZahlungsplan = "VertragZahlungsplan";

        /// <summary>
        /// Payments actually made on a contract.
        /// </summary>
        public const string tblVertragZahlungen = "VertragZahlungen";

        /// <summary>
        /// Workflow steps of a contract.
        /// </summary>
        public const string tblVertragWorkflow = "VertragWorkflow";

        /// <summary>
        /// The "FR_" tables hold campaigns and donations. The matching lookup group is
        /// ICGruppe.Kampagne.
        /// </summary>
        public const string tblCampaigns = "FR_Campaigns";

        /// <summary>
        /// The trailing 1 appears in the member name only. The table is "FR_Donations".
        /// </summary>
        public const string tblDonations1 = "FR_Donations";

        /// <summary>
        /// Tabelle 'Artikel'
        /// </summary>
        public const string tblArtikel = "Artikel";

        /// <summary>
        /// Tabelle  'ArtikelEinkauf'
        /// </summary>
        public const string tblArtikelEinkauf = "ArtikelEinkauf";

        /// <summary>
        /// Tabelle  'ArtikelEinkaufPositionen'
        /// </summary>
        public const string tblArtikelEinkaufPositionen = "ArtikelEinkaufPositionen";

        /// <summary>
        /// Tabelle  'ArtikelMarket'
        /// </summary>
        public const string tblArtikelMarket = "ArtikelMarket";

        /// <summary>
        /// Allocation of inventory items. It is separate from the Inventar tables further below.
        /// </summary>
        public const string tblInventarZuteilung = "InventarZuteilung";

        /// <summary>
        /// Tabelle 'Stunden'
        /// </summary>
        public const string tblStunden = "Stunden";

        /// <summary>
        /// Tabelle 'ZeitKarte'
        /// </summary>
        public const string tblZeitKarte = "ZeitKarte";

        /// <summary>
        /// Tabelle 'SollStd'
        /// </summary>
        public const string tblSollStd = "SollStd";

        /// <summary>
        /// Tabelle 'StdZugriff'
        /// </summary>
        public const string tblStdZugriff = "StdZugriff";

        /// <summary>
        /// Tabelle 'StdJahresWerte'
        /// </summary>
        public const string tblRappJahresWert = "StdJahresWerte";

        /// <summary>
        /// Tabelle 'StdMonatsWerte'
        /// </summary>
        public const string tblRappMonatsWert = "StdMonatsWerte";

        /// <summary>
        /// Tabelle 'StdSatz'
        /// </summary>
        public const string tblStdSatz = "StdSatz";

        /// <summary>
        /// Tabelle 'StdZuschlag'
        /// </summary>
        public const string tblStdZuschlag = "StdZuschlag";

        /// <summary>
        /// Tabelle 'Sollzeit'
        /// </summary>
        public const string tblSollZeit = "Sollzeit";

        /// <summary>
        /// Tabelle 'PzStempel'
        /// </summary>
        public const string tblPzStempelung = "PzStempel";

        /// <summary>
        /// Tabelle 'Portal_Handbuch'
        /// </summary>
        public const string tblHandbuch = "Portal_Handbuch";

        /// <summary>
        /// Tabelle 'Portal_HtmlText'
        /// </summary>
        public const string tblHtmlText = "Portal_HtmlText";

        /// <summary>
        /// Tabelle 'Portal_XmlXsl'
        /// </summary>
        public const string tblXmlXsl = "Portal_XmlXsl";

        /// <summary>
        /// Tabelle 'Portal_Documents'
        /// </summary>
        public const string tblDokumente = "Portal_Documents";

        /// <summary>
        /// Tabelle 'Portal_Announcements'
        /// </summary>
        public const string tblAktuelles = "Portal_Announcements";

        /// <summary>
        /// Tabelle 'Portal_Contacts'
        /// </summary>
        public const string tblKontakt = "Portal_Contacts";

        /// <summary>
        /// Tabelle 'Portal_ContactsGroup'
        /// </summary>
        public const string tblKontaktGruppe = "Portal_ContactsGroup";

        /// <summary>
        /// Tabelle 'Portal_Actions'
        /// </summary>
        public const string tblAktion = "Portal_Actions";

        /// <summary>
        /// Tabelle 'Portal_Links'
        /// </summary>
        public const string tblLinks = "Portal_Links";

        /// <summary>
        /// Tabelle 'Portal_Images'
        /// </summary>
        public const string tblImages = "Portal_Images";

        /// <summary>
        /// Tabelle 'Portal_Toc'
        /// </summary>
        public const string tblToc = "Portal_Toc";


        /// <summary>
        /// Tabelle 'Portal_Events'
        /// </summary>
        public const string tblVeranstaltung = "Portal_Events";

        /// <summary>
        /// Tabelle 'Portal_EventMembers'
        /// </summary>
        public const string tblEventMembers = "Portal_EventMembers";

        /// <summary>
        /// Tabelle 'Portal_EventContacts'
        /// </summary>
        public const string tblEventContacts = "Portal_EventContacts";

        /// <summary>
        /// Tabelle 'Portal_EventImport'
        /// </summary>
        public const string tblEventImport = "Portal_EventImport";

        /// <summary>
        /// Tabelle 'Jumbo'
        /// </summary>
        public const string tblJumboPlaner = "Jumbo";

        /// <summary>
        /// Tabelle 'JumboZugriff'
        /// </summary>
        public const string tblJumboZugriff = "JumboZugriff";

        /// <summary>
        /// Tabelle 'JumboBereich'
        /// </summary>
        public const string tblJumboBereich = "JumboBereich";

        /// <summary>
        /// Tabelle 'Tarif'
        /// </summary>
        public const string tblTarifNew = "Tarif";

        /// <summary>
        /// Tabelle 'Raum'
        /// </summary>
        public const string tblRaum = "Raum";

        /// <summary>
        /// Tabelle 'RaumInfo'
        /// </summary>
        public const string tblRaumInfo = "RaumInfo";

        /// <summary>
        /// Tabelle 'RaumGroups'
        /// </summary>
        public const string tblRaumGroups = "RaumGroups";

        /// <summary>
        /// Tabelle 'RaumRelation'
        /// </summary>
        public const string tblRaumRelation = "RaumRelation";

        /// <summary>
        /// Tabelle 'RaumMaterialRelation'
        /// </summary>
        public const string tblRaumMaterialRelation = "RaumMaterialRel";

        /// <summary>
        /// Tabelle 'RaumBelegt'
        /// </summary>
        public const string tblRaumBelegt = "RaumBelegt";

        /// <summary>
        /// Tabelle 'RaumBelegtGruppen'
        /// </summary>
        public const string tblRaumBelegtGruppen1 = "RaumBelegtGruppen";

        /// <summary>
        ///Tabelle 'RaumBelegtMitreservation' 
        /// </summary>
        public const string tblRaumBelegtMitreservation = "RaumBelegtMitRes";

        /// <summary>
        /// Tabelle 'RaumBelegtSerien'
        /// </summary>
        public const string tblRaumBelegtSerien = "RaumBelegtSerien";


        /// <summary>
        /// Tabelle 'RaumMaterial'
        /// </summary>
        public const string tblRaumMaterial = "RaumMaterial";

        /// <summary>
        /// Tabelle 'Tabelle RaumMaterialBelegt'
        /// </summary>
        public const string tblRaumMaterialBelegt = "RaumMaterialBelegt";

        /// <summary>
        /// Tabelle 'RaumLeistung'
        /// </summary>
        public const string tblRaumLeistung = "RaumLeistung";

        /// <summary>
        /// Tabelle 'RaumLeistungMatrix'
        /// </summary>
        public const string tblRaumLeistungMatrix = "RaumLeistungMatrix";

        /// <summary>
        /// Tabelle 'RaumLeistungGebucht'
        /// </summary>
        public const string tblRaumLeistungGebucht = "RaumLeistungGebucht";

        /// <summary>
        /// Tabelle 'RaumLeistungPosition'
        /// </summary>
        public const string tblRaumLeistungPosition = "RaumLeistungPosition";

        /// <summary>
        /// Tabelle 'RaumOpeningHours'
        /// </summary>
        public const string tblRaumOpeningHours = "RaumOpeningHours";

        /// <summary>
        /// Tabelle 'RaumStundenplan'
        /// </summary>
        public const string tblRaumStundenplan = "RaumStdPlan";

        /// <summary>
        /// Tabelle 'RaumZeit'
        /// </summary>
        public const string tblRaumZeit = "RaumZeit";

        /// <summary>
        /// Tabelle 'RaumImport'
        /// </summary>
        public const string tblRaumImport = "RaumImport";

        /// <summary>
        /// Tabelle 'RaumZugriff'
        /// </summary>
        public const string tblRaumZugriff1 = "RaumZugriff";

        /// <summary>
        /// Tabelle 'RaumBelDeleted'
        /// </summary>
        public const string tblRaumBelegtDeleted = "RaumBelDeleted";

        /// <summary>
        /// Tabelle 'MailVersand'
        /// </summary>
        public const string tblMailVersand = "MailVersand";


        /// <summary>
        /// Tabelle 'KeyPlan'
        /// </summary>
        public const string tblKeyPlan = "KeyPlan";

        /// <summary>
        /// Tabelle 'KeyPlanGebRel'
        /// </summary>
        public const string tblKeyPlanGebRel = "KeyPlanGebRel";

        /// <summary>
        /// Tabelle 'KeyNr'
        /// </summary>
        public const string tblKeyNr = "KeyNr";

        /// <summary>
        /// Tabelle 'KeyInhaber'
        /// </summary>
        public const string tblKeyInhaber = "KeyInhaber";


        /// <summary>
        /// The "Pen" tables belong together with PenPos and the following tables further below.
        /// They are separate tables from the "Pendenz" set.
        /// </summary>
        public const string tblPenKopf = "PenKopf";

        /// <summary>
        /// Documents attached to a PenKopf entry.
        /// </summary>
        public const string tblPenDok = "PenDok";

        /// <summary>
        /// Addresses attached to a PenKopf entry.
        /// </summary>
        public const string tblPenAdr = "PenAdr";

        /// <summary>
        /// Status rows. Their values come from StatusCd.
        /// </summary>
        public const string tblPenStatus = "PenStatus";

        /// <summary>
        /// Tabelle 'BauPRO'
        /// </summary>
        public const string tblBauPro = "BauPRO";

        /// <summary>
        /// Tabelle 'BauBuilding'
        /// </summary>
        public const string tblBauBuilding = "BauBuilding";    // Bau Kontrolle Eine Lizenzen Bezeichnung

        /// <summary>
        /// Tabelle 'BauBuildEnt'
        /// </summary>
        public const string tblBauBuildingEntrance = "BauBuildEnt";

        /// <summary>
        /// Tabelle 'BauDwelling'
        /// </summary>
        public const string tblBauDwelling = "BauDwelling";



        /// <summary>
        /// Tabelle 'BauUnbinded'
        /// </summary>
        public const string tblBauUnbinded = "BauUnbinded";  // Bau Kontrolle Eine Lizenzen Bezeichnung

        /// <summary>
        /// Tabelle 'BauJournal'
        /// </summary>
        public const string tblBauJournal = "BauJournal";   // Bau Kontrolle Eine Lizenzen Bezeichnung

        /// <summary>
        /// Like the other Bau tables, BauEST keeps the licence remark on its declaration.
        /// </summary>
        public const string tblBauEST = "BauEST";   // Bau Kontrolle Eine Lizenzen Bezeichnung



        /// <summary>
        /// Tabelle 'Org_Organe'
        /// </summary>
        public const string tblOrgane = "Org_Organe";

        /// <summary>
        /// Tabelle 'Org_Rollen'
        /// </summary>
        public const string tblRollen = "Org_Rollen";

        /// <summary>
        /// Tabelle 'Org_Mitglieder'
        /// </summary>
        public const string tblMitglieder = "Org_Mitglieder";

        /// <summary>
        /// Tabelle 'Org_RolleAnsatz'
        /// </summary>
        public const string tblRolleAnsatz_INAKTIV = "Org_RolleAnsatz";

        /// <summary>
        /// Tabelle 'Sitzungen'
        /// </summary>
        public const string tblSitzungen_INAKTIV = "Sitzungen";

        /// <summary>
        /// Tabelle 'SitzTeilnehmer'
        /// </summary>
        public const string tblTeilnehmer_INAKTIV = "SitzTeilnehmer";

        /// <summary>
        /// Tabelle 'SitzZugriff'
        /// </summary>
        public const string tblSitzungZugriff_INAKTIV = "SitzZugriff";

        /// <summary>
        /// The "Vors" tables belong to the Vorsorge module. The "VorsAHV" tables group the AHV
        /// data.
        /// </summary>
        public const string tblVorsPerson = "VorsPerson";

        public const string tblVorsPersonVariante = "VorsPersonVariante";

        public const string tblVorsLohn = "VorsLohn";

        public const string tblVorsKinder = "VorsKinder";

        public const string tblVorsAnlage = "VorsAnlage";

        public const string tblVorsLeistung = "VorsLeistung";

        public const string tblVorsBudget = "VorsBudget";

        public const string tblVorsNotiz = "VorsNotiz";

        /// <summary>
        /// The member drops the "Vors" prefix, but the table is "VorsAHV".
        /// </summary>
        public const string tblAHV = "VorsAHV";

        /// <summary>
        /// Holds the AHV_IK data of VorsAHV.
        /// </summary>
        public const string tblAHV_IK = "VorsAHV_IK";

        /// <summary>
        /// Scale 44 data of VorsAHV.
        /// </summary>
        public const string tblAHV_Skala44 = "VorsAHV_Skala44";

        /// <summary>
        /// Income data of VorsAHV.
        /// </summary>
        public const string tblAHV_Einkommen = "VorsAHV_Einkommen";

        /// <summary>
        /// Tabelle 'Baurecht'
        /// </summary>
        public const string tblBaurecht = "Baurecht";

        /// <summary>
        /// Tabelle 'DokVerteiler'
        /// </summary>
        public const string tblDokVerteiler = "DokVerteiler";

        /// <summary>
        /// Tabelle 'SitzTeilnehmer'
        /// </summary>
        public const string tblTeilnehmer = "SitzTeilnehmer";

        /// <summary>
        /// Tabelle 'Prozess'
        /// </summary>
        public const string tblProzess = "Prozess";

        /// <summary>
        /// Tabelle 'Meldung'
        /// </summary>
        public const string tblMeldung = "Meldung";

        /// <summary>
        /// Tabelle 'cfCockpitZeile'
        /// </summary>
        public const string tblCockpitZeile = "cfCockpitZeile";

        /// <summary>
        /// Tabelle 'cfCockpitData'
        /// </summary>
        public const string tblCockpitData = "cfCockpitData";


        /// <summary>
        /// Tabelle 'GwrZuweisung'
        /// </summary>
        public const string tblGwrZuweisung = "GwrZuweisung";

        /// <summary>
        /// A grave and its concessions are separate tables, so one grave can hold more than one
        /// concession row.
        /// </summary>
        public const string tblGrab = "Grab";

        /// <summary>
        /// Table of grave concessions.
        /// </summary>
        public const string tblGrabkonzession = "GrabKonzession";

        /// <summary>
        /// The Inventar tables support fixed-asset accounting: items, classes, book values, history
        /// and documents.
        /// </summary>
        public const string tblInventar = "Inventar";

        /// <summary>
        /// Inventory classes. The member is shortened to Inv, but the table is "InventarKlasse".
        /// </summary>
        public const string tblInvKlasse = "InventarKlasse";

        /// <summary>
        /// Book entries of inventory items.
        /// </summary>
        public const string tblInvBuch = "InventarBuch";

        /// <summary>
        /// The member says History, but the table name is shortened to "InventarHist".
        /// </summary>
        public const string tblInvHistory = "InventarHist";

        /// <summary>
        /// Documents of inventory items.
        /// </summary>
        public const string tblInvDok = "InventarDok";


        /// <summary>
        /// Further "Pen" tables. They extend the set PenKopf starts.
        /// </summary>
        public const string tblPenPos = "PenPos";

        /// <summary>
        /// Follow-up rows to PenPos.
        /// </summary>
        public const string tblPenPosFolge = "PenPosFolge";

        /// <summary>
        /// Rights attached to a case.
        /// </summary>
        public const string tblPenRecht = "PenRecht";

        /// <summary>
        /// Conditions attached to a case.
        /// </summary>
        public const string tblPenAufl = "PenAufl";

        /// <summary>
        /// Objections attached to a case.
        /// </summary>
        public const string tblPenEins = "PenEins";

        /// <summary>
        /// Consultations attached to a case.
        /// </summary>
        public const string tblPenVern = "PenVern";

        /// <summary>
        /// Tasks. Their lookup key is ICGruppe.BauAufgaben.
        /// </summary>
        public const string tblPenAufgabe = "PenAufgabe";

        /// <summary>
        /// Plots of a case.
        /// </summary>
        public const string tblPenParz = "PenParz";

        /// <summary>
        /// Buildings on the plots of a case.
        /// </summary>
        public const string tblPenParzGeb = "PenParzGeb";

        /// <summary>
        /// This is the only name in upper case in the class. It must stay exactly "HEADERPEN"
        /// wherever the database compares table names by case.
        /// </summary>
        public const string tblHeaderPen = "HEADERPEN";

        /// <summary>
        /// The "Pendenz" tables form a separate set from the "Pen" tables above. They are not
        /// aliases.
        /// </summary>
        public const string tblPendenz = "Pendenz";

        /// <summary>
        /// Positions of a Pendenz.
        /// </summary>
        public const string tblPendenzPos = "PendenzPos";

        /// <summary>
        /// Follow-up rows to PendenzPos.
        /// </summary>
        public const string tblPendenzPosFolge = "PendenzPosFolge";

        /// <summary>
        /// Yearly values of a Pendenz.
        /// </summary>
        public const string tblPendenzJahr = "PendenzJahr";

        /// <summary>
        /// Tax data of a Pendenz. The ICGruppe HST and GGST keys hold the tax lookups.
        /// </summary>
        public const string tblPendenzSteuer = "PendenzSteuer";

        /// <summary>
        /// Addresses of a Pendenz.
        /// </summary>
        public const string tblPendenzAdr = "PendenzAdr";

        /// <summary>
        /// Links between addresses and plots of a Pendenz.
        /// </summary>
        public const string tblPendenzAdrParz = "PendenzAdrParz";

        /// <summary>
        /// Plots of a Pendenz.
        /// </summary>
        public const string tblPendenzParz = "PendenzParz";

        /// <summary>
        /// Plot changes of a Pendenz.
        /// </summary>
        public const string tblPendenzParzMut = "PendenzParzMut";

        /// <summary>
        /// Rights of a Pendenz.
        /// </summary>
        public const string tblPendenzRecht = "PendenzRecht";

        /// <summary>
        /// Status history. Its codes come from StatusCd.
        /// </summary>
        public const string tblPendenzStatus = "PendenzStatus";

        /// <summary>
        /// Consultations of a Pendenz.
        /// </summary>
        public const string tblPendenzVern = "PendenzVern";

        /// <summary>
        /// Care levels. Their lookup key is ICGruppe.PflegestufeHeim.
        /// </summary>
        public const string tblPendenzPflegeStufen = "PendenzPflegeStufen";

        /// <summary>
        /// Diary of a Pendenz.
        /// </summary>
        public const string tblPendenzTagebuch = "PendenzTagebuch";

        /// <summary>
        /// Documents of a Pendenz.
        /// </summary>
        public const string tblPendenzDok = "PendenzDok";



        /// <summary>
        /// The member says Kopf, but the table is just "Inkasso".
        /// </summary>
        public const string tblInkassoKopf = "Inkasso";

        /// <summary>
        /// Akte is the file table. AkteFlow and AkteJour hang off it.
        /// </summary>
        public const string tblAkte = "Akte";

        /// <summary>
        /// Flow steps of an Akte.
        /// </summary>
        public const string tblAkteFlow = "AkteFlow";

        /// <summary>
        /// Journal of an Akte.
        /// </summary>
        public const string tblAkteJour = "AkteJour";



        /// <summary>
        /// The "sh_" tables belong to the Sozialhilfe module.
        /// </summary>
        public const string tblShDossier = "sh_Dossier";

        /// <summary>
        /// The member is singular, but the table is the plural "sh_Personen".
        /// </summary>
        public const string tblShPerson = "sh_Personen";

        /// <summary>
        /// Income of persons in social assistance.
        /// </summary>
        public const string tblShEinkommen = "sh_Einkommen";

        /// <summary>
        /// Needs in social assistance.
        /// </summary>
        public const string tblShBedarf = "sh_Bedarf";

        /// <summary>
        /// The member is plural, but the table is the singular "sh_Massnahme".
        /// </summary>
        public const string tblShMassnahmen = "sh_Massnahme";

        /// <summary>
        /// Import data from financial accounting for social assistance.
        /// </summary>
        public const string tblShFibuImport = "sh_FibuImport";

        /// <summary>
        /// The "sh_v_" tables are reference lists. The member names repeat the table names as they
        /// are.
        /// </summary>
        public const string tblsh_v_sozialleistungstraeger = "sh_v_sozialleistungstraeger";

        /// <summary>
        /// Reference list of occupations.
        /// </summary>
        public const string tblsh_v_beruf = "sh_v_beruf";

        /// <summary>
        /// Reference list of branches.
        /// </summary>
        public const string tblsh_v_branche = "sh_v_branche";

    }

    /// <summary>
    /// Typen von TableTyp-Verarbeitungen // Beispiel Spesenart = 'G'
    /// </summary>
    public class TableTyp
    {

        // Rappsystem ------------------------------------------------
        public const string Spesen = "G";


        /// <summary>
        /// GebührenBau shares "N" with BUCHTYP.Gebühren, and Spesen above shares "G" with
        /// BUCHTYP.Spesen. These are the same letters in different classes. Whether a letter
        /// collides is checked within one class only.
        /// </summary>
        public const string GebührenBau = "N";
        /// <summary>
        /// Tarif uses "E". No other code in this class uses that letter.
        /// </summary>
        public const string Tarif = "E";

        /// <summary>
        /// Still reserved. New codes must not reuse "D", or rows already stored with it change
        /// meaning.
        /// </summary>
        public const string Dienstleistung_OLD = "D";
        /// <summary>
        /// Within TableTyp every letter must be unique, because a stored letter alone decides the
        /// type.
        /// </summary>
        public const string Arbeit = "A";
        public const string Geschäft = "B";
        public const string Auflage = "O";
        public const string Variante = "V";
        public const string Mitarbeiter = "M";
        public const string Kostenart = "K";

        /// <summary>
        /// Es besteht noch eine Referenz auf '$benefactor' mit dem gleichen Kürzel.
        /// </summary>
        public const string Auftrag = "Z";
        /// <summary>
        /// Projekt uses "F", not "P".
        /// </summary>
        public const string Projekt = "F";
        /// <summary>
        /// Produkt uses "C", but its comment says Kostenträger, and Kostenträger below has its own
        /// code "T". They are two distinct stored values.
        /// </summary>
        public const string Produkt = "C"; // Kostenträger
        public const string Kostenträger = "T";
        public const string Kostenstelle = "S";
        /// <summary>
        /// Finanzkonto uses "Y".
        /// </summary>
        public const string Finanzkonto = "Y";
        public const string Dokument = "H";
        /// <summary>
        /// KoreKonto is the only two-letter code in this class, so any column storing these codes
        /// must hold at least two characters.
        /// </summary>
        public const string KoreKonto = "KK";


    }

    /// <summary>
    /// Das sind die Werte für ICGruppe.Buchungsbereich
    /// </summary>
    public class BUCHTYP
    {

        /// <summary>
        /// Values stored under ICGruppe.Buchungsbereich. The codes are one or two letters, so the
        /// column needs room for two.
        /// </summary>
        public const string Finanzen = "F";
        /// <summary>
        /// Hours are booked as "L", not "S".
        /// </summary>
        public const string Stunden = "L";
        /// <summary>
        /// Material is "T". The same letter means Kostenträger in TableTyp, so read a code only
        /// within its own class.
        /// </summary>
        public const string Material = "T";
        public const string Spesen = "G";
        public const string Gebühren = "N";
        /// <summary>
        /// The two-letter codes below share their first letters with single-letter codes. Compare
        /// whole strings, never the first character alone.
        /// </summary>
        public const string Zahlung = "ZA";
        public const string Courtage = "C";
        public const string StornoErwartet = "SE"; // Nicht verwendet
        public const string StornoBelastet = "SA"; // Nicht verwendet
        public const string KorrCourtage = "CK"; // Nicht verwendet
        public const string KorrStornoErw = "SK"; // Nicht verwendet
        public const string Fehlzahlung = "FZ"; // Nicht verwendet

    }

    /// <summary>
    /// Contact group codes. Each code is a single character, either a letter or a digit, and must
    /// be unique within this class. The letters B, J, N, O and Q are unused.
    /// </summary>
    public class KontaktGruppe
    {
        /// <summary>
        /// Anstösser
        /// </summary>
        public const string Anstösser = "A";

        /// <summary>
        /// Sonstige
        /// </summary>
        public const string Sonstige = "C";

        /// <summary>
        /// Donator
        /// </summary>
        public const string Donator = "D";

        /// <summary>
        /// Amtsstelle
        /// </summary>
        public const string Amtsstelle = "E";

        /// <summary>
        /// Firma
        /// </summary>
        public const string Firma = "F";

        /// <summary>
        /// Gesellschaft
        /// </summary>
        public const string Gesellschaft = "G";

        /// <summary>
        /// Bauherr
        /// </summary>
        public const string Bauherr = "H";

        /// <summary>
        /// Person
        /// </summary>
        public const string Person = "I";

        /// <summary>
        /// Kunde
        /// </summary>
        public const string Kunde = "K";

        /// <summary>
        /// Kreditor
        /// </summary>
        public const string Kreditor = "L";

        /// <summary>
        /// Mandat 
        /// </summary>
        public const string Mandat = "M";

        /// <summary>
        /// Einsprechende
        /// </summary>
        public const string Einsprecher = "P";

        /// <summary>
        /// Debitor
        /// </summary>
        public const string Debitor = "R";

        /// <summary>
        /// Miteigentümer
        /// </summary>
        public const string Subjekt = "S";

        /// <summary>
        /// Stockwerkeigentümer
        /// </summary>
        public const string Stockwerkeigentum = "T";

        /// <summary>
        /// Eigentümer einer Liegenschaft
        /// </summary>
        public const string Eigentümer = "U";

        /// <summary>
        /// Verfasser
        /// </summary>
        public const string Verfasser = "V";

        /// <summary>
        /// Hauswart eines Objektes
        /// </summary>
        public const string Hauswart = "W";

        /// <summary>
        /// Unternehmer
        /// </summary>
        public const string Unternehmer = "X";

        /// <summary>
        /// Jugendlicher
        /// </summary>
        public const string Jugendliche = "Y";

        /// <summary>
        /// Import
        /// </summary>
        public const string Import = "Z";

        /// <summary>
        /// The school groups use digits, not letters.
        /// </summary>
        public const string Lehrer = "1";

        /// <summary>
        /// Digit code for pupils.
        /// </summary>
        public const string Schüler = "2";

        /// <summary>
        /// Digit code for parents.
        /// </summary>
        public const string Eltern = "3";

        /// <summary>
        /// Digit code for members.
        /// </summary>
        public const string Mitglieder = "4"; 
    }

    /// <summary>
    /// Codes for the booking and billing type of time entries. The single codes are one letter each
    /// and must be unique within this class.
    /// </summary>
    public class Verrechnung
    {
        /// <summary>
        /// The InRange values are ready-made SQL IN lists, for example "WHERE code IN " +
        /// InRangeAbsenzen gives "WHERE code IN ('F', 'U')". They repeat the letters of the single
        /// constants below, so both must be changed together.
        /// </summary>
        public const string InRangeAnwesenheit = "('V', 'P', 'I')";
        /// <summary>
        /// Absences are Fehlzeit "F" and Urlaub "U".
        /// </summary>
        public const string InRangeAbsenzen = "('F', 'U')";
        /// <summary>
        /// Corrections are GLZKorrektur "K", GLZGutschrift "G" and UeberStdSaldoKorrektur "T".
        /// </summary>
        public const string InRangeKorrekturen = "('K', 'G', 'T')";
        /// <summary>
        /// This list drops "T", so overtime balance corrections are left out when only GLZ
        /// corrections are selected.
        /// </summary>
        public const string InRangeKorrekturGLZ = "('K', 'G')";
        /// <summary>
        /// Compensation is KompensationGLZ "C" and KompensationUeberstunden "B".
        /// </summary>
        public const string InRangeKompensation = "('C', 'B')";
        /// <summary>
        /// The billable list is "V" plus UnbezahltVerrechnen "Y". Unbezahlt "X" is not in it.
        /// </summary>
        public const string InRangeVerrechenbar = "('V', 'Y')";

        /// <summary>
        /// Zeiten
        /// </summary>
        public const string Verrechnen = "V";

        /// <summary>
        /// Zeiten
        /// </summary>
        public const string Produktiv = "P";

        /// <summary>
        /// Zeiten
        /// </summary>
        public const string Intern = "I";

        /// <summary>
        /// Abwesenheit 
        /// </summary>
        public const string Fehlzeit = "F";

        /// <summary>
        /// Abwesenheit
        /// </summary>
        public const string Urlaub = "U";

        /// <summary>
        /// Tagsaldo (B)ezahlte Kompensation
        /// </summary>
        public const string KompensationGLZ = "C";

        /// <summary>
        /// KompensationÜberstunden: echte Ausgleichszeitbezahlig, (B)ezahlt
        /// </summary>
        public const string KompensationUeberstunden = "B";

        /// <summary>
        /// (K)orrektur GLZ
        /// </summary>
        public const string GLZKorrektur = "K"; // Echte korrektur in Glz

        /// <summary>
        /// (G)ut(G)eschrift
        /// </summary>
        public const string GLZGutschrift = "G";

        /// <summary>
        /// (T)agessaldo (K)orrektur in ÜbrStd
        /// </summary>
        public const string UeberStdSaldoKorrektur = "T"; // Tagessaldo (K)orrektur in ÜbrStd

        /// <summary>
        /// E(x)tern: unbezahlt zu erfassen
        /// </summary>
        public const string Unbezahlt = "X";

        /// <summary>
        /// E(x)tern
        /// </summary>
        public const string UnbezahltVerrechnen = "Y";

    }



    /// <summary>
    /// Status-Codes für Pendenzen & andere Ouststatus.
    /// </summary>
    public class StatusCd
    {
        // PENDENZEN STATUS
        /// <summary>
        /// Eingang
        /// </summary>
        public const string Eingang = "N";

        /// <summary>
        /// Entscheid
        /// </summary>
        public const string Entscheid = "E";

        /// <summary>
        /// Verlängert
        /// </summary>
        public const string Verlängert = "V";

        /// <summary>
        /// Baubeginn
        /// </summary>
        public const string Baubeginn = "B";

        /// <summary>
        /// Rohbau
        /// </summary>
        public const string Rohbau = "R";

        /// <summary>
        /// Bau (A)bgenommen
        /// </summary>
        public const string Bauende = "A";

        /// <summary>
        /// Sistiert
        /// </summary>
        public const string Sistiert = "S";

        /// <summary>
        /// Annull
        /// </summary>
        public const string Annulliert = "Z";

        /// <summary>
        /// Abgeschlossenen (inklusiv Bauabnahme)
        /// </summary>
        public const string Abgeschlossen = "F";

        /// <summary>
        /// Archiviert
        /// </summary>
        public const string Archiviert = "Y";

        /// <summary>
        /// Deaktiviert is the only two-letter status, so a status column must hold two characters.
        /// Compare the whole string, because its first letter "X" is not a status on its own.
        /// </summary>
        public const string Deaktiviert = "XX";


    }
}
