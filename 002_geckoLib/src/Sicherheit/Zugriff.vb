' Holds the string constants the rest of Zugriff works with: action column names, Zugriff table
' column names, module group codes and function IDs. The Action values double as column names, so
' HasZugriff can put them straight into SQL, and they equal the matching DefTbl column constants.
' Gruppe codes select the branch in FunktionsTabelleWindowsClient1, and ID values are what the
' FUNKTION column stores and what ActionIsRelevant and GetZugriffsBezeichnung match on. Each
' structure has a Dummy field because a Visual Basic structure must declare at least one instance
' member; the constants are reached through the type name.
Namespace Sicherheit
Partial Public Class Zugriff

    ''' <summary>
    ''' Action values are the permission column names. HasZugriff upper-cases the chosen value and
    ''' uses it as both the selected column and the filter, so a string outside this set would name
    ''' a column the Zugriff table does not have. GetFunktionenWindowsClient builds columns for four
    ''' of these and leaves out XEXEC.
    ''' </summary>
    Public Structure Action
        Public Dummy As String
        Public Const View = "XVIEW"
        Public Const Add = "XADD"
        Public Const Edit = "XEDIT"
        Public Const Delete = "XDEL"
        Public Const Execute = "XEXEC"
    End Structure

    ''' <summary>
    ''' Column names the nested Item class passes to the data layer; UserID together with FUNKTION
    ''' is the key those methods use, and UserID holds either a user ID or a group or role ID. The
    ''' Dummy field here is Private, which does not affect access to the constants.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const UserID = "UserID"
        Public Const FUNKTION = "FUNKTION"
        Public Const XVIEW = "XVIEW"
        Public Const XADD = "XADD"
        Public Const XEDIT = "XEDIT"
        Public Const XDEL = "XDEL"
        Public Const XEXEC = "XEXEC"
    End Structure

    ''' <summary>
    ''' Group codes are compared exactly against the gruppeID passed to
    ''' FunktionsTabelleWindowsClient1 and GetDependingRegistergruppen. Only codes with a Case
    ''' branch there produce a list; others, such as BasisZusatz, FallZusatz or the _REMOVED
    ''' entries, fall into Case Else and yield Nothing. Fall, Fall_Basis and Fall_Gruppen share one
    ''' branch, while the three Fall sub-groups each have their own.
    ''' </summary>
    Public Structure Gruppe
        Public Dummy As String
        Public Const Basis = "BASIS"
        Public Const BasisZusatz = "BASISMORE"
        Public Const Bau = "BAKO"
        Public Const BauZusatz = "BAKOMORE"
        Public Const Rapport = "RAPP"
        Public Const RapportZusatz_REMOVED = "RAPPMORE"
        Public Const RapportListen_REMOVED = "RAPPLIST"
        Public Const Fall = "PEKO"
        Public Const Fall_Basis = "PEKO_BASIS"
        Public Const Fall_Gruppen = "PEKO_GRUPPEN"
        Public Const FallFriedhof = "PEKO_FR"
        Public Const FallSozialhilfe = "PEKO_SH"
        Public Const FallPflegefinanzierung = "PEKO_PF"
        Public Const FallZusatz = "PEKOMORE"
        Public Const Schlüssel = "SCHL"
        Public Const Anlagen = "ANBU"
        Public Const AnlagenZusatz = "ANBUMORE"
        Public Const Fibu = "FIBU"
        Public Const FibuZusatz = "FIBUMORE"
        Public Const Qms = "QMS"
        Public Const QmsZusatz = "QMSMORE"
        Public Const AddOns = "ADDONS"
    End Structure

    ''' <summary>
    ''' Function IDs as stored in the FUNKTION column. Constant names and stored strings often
    ''' differ, so matching against rows must use the value: Finanzkonto holds KontoFIBU and
    ''' Einstellungen holds gInternCode. Register entries built at runtime start with the same
    ''' pRegister text as PekoRegister, followed by a register group code.
    ''' </summary>
    Public Structure ID
        Public Dummy As String
        Public Const Administration = "xAdmin"
        Public Const xPathEdit = "xPathEdit"
        Public Const RappFremdRapporte = "rEditFremdeRapp"
        Public Const RappBuchungGesperrt = "xEditGesperrt"
        Public Const AppointAddInPeriodeGesperrt = "appEditGesperrt"
        Public Const AppointShowInfoIntern = "appShowInfo"
        Public Const Anwender = "Anwender"
        Public Const Einstellungen = "gInternCode"
        Public Const Postleitzahlen = "Postleitzahl"
        Public Const Gemeinden1 = "Gemeinden"
        Public Const Kantone = "Kantone"
        Public Const Landcodes = "Länder"
        Public Const Zugriff = "Zugriff"
        Public Const Area = "Area"
        Public Const Mandant = "Mandant"
        Public Const Mitarbeiter = "Mitarbeiter"
        Public Const Adresse = "Adresse"
        Public Const Kostenstelle = "Kostenstelle"
        Public Const Kostenträger = "Kostenträger"
        Public Const Finanzkonto = "KontoFIBU"
        Public Const Auflage = "Auflage"
        Public Const Prozess = "Prozess"
        Public Const Projekt = "Projekt"
        Public Const Geschäft1 = "Geschäft"
        Public Const Journal1 = "Journal"
        Public Const Dokumente = "Dokumente"
        Public Const Artikel = "Artikel"
        Public Const Bestellung = "Bestellung"
        Public Const Grundstück = "bRelation"
        Public Const Liegenschaft = "gBuilding"
        Public Const Strasse = "Strasse"
        Public Const Mietanfragen = "Mietanfragen"
        Public Const Arealüberwachung = "Surveillance"
        Public Const Feedbacks = "Feedbacks"
        Public Const ObjektBudget = "gBudget"
        Public Const ObjektPlanung = "gPlanung"
        Public Const ObjektSchaden1 = "gSchaden"
        Public Const ObjektWartung = "gWartung"
        Public Const ObjektReports = "gReports"
        Public Const ObjektAnalyse = "gAnalyse"
        Public Const Sozialleistungsträger = "ShSLT"
        Public Const Branchen = "Branchen"
        Public Const Berufe = "Berufe"
        Public Const Organisator = "Organisator"
        Public Const Führungshandbuch = "Handbuch"
        Public Const Vertragsarten = "VertragArt"
        Public Const Verträge1 = "Vertrag"
        Public Const Vertragsdokumente = "VertragDok"
        Public Const Schlüsselausgabe1 = "KeyOrganizer"
        Public Const Schlüsselschrank = "KeyCabinet"
        Public Const Schlüsselplan = "KeyPlan"
        Public Const Schlüssel = "Key"
        '''''''''''''''' RAPP
        Public Const RappReports = "rReports"
        Public Const RappInternCode = "rInternCode"
        Public Const RappBereich = "rBereich"
        Public Const RappKonto = "rKonto"
        Public Const RappSpesen = "Spesen"
        Public Const RappDienstleistung = "Dienstleistung"
        Public Const RappAuftrag = "rProdukt"
        Public Const RappSollStd = "rSollStd"
        Public Const RappEdit = "rRapport"
        Public Const RappGruppenBuchung = "rRappGrpBuch"
        Public Const RappZeitKarte = "rStempelung"
        Public Const RappAutoStempelActivated = "rStempelMan"
        ''' <summary>
        ''' RappPeriodisch stores RappEdit while RappEdit stores rRapport, so rows for periodic work
        ''' carry FUNKTION RappEdit.
        ''' </summary>
        Public Const RappPeriodisch = "RappEdit"
        Public Const RappBuchen = "rBuchen"
        Public Const RappRechnungen = "rRechnungen"
        Public Const RappViewZeiten = "rViewZeiten"
        Public Const RappListenKore = "rLstKore"
        Public Const RappListenProjekt = "rLstProjekt"
        Public Const RappListenStundenkontrolle = "rLstStunden"
        Public Const BakoReports = "bReports"
        Public Const BakoInternCode = "bInternCode"
        Public Const BakoBereich = "bBereich"
        Public Const BakoTarif = "bTarif"
        Public Const BakoProdukt = "bProdukt"
        Public Const BakoKPunkt = "bKPunkt"
        Public Const BakoGesuche = "bDossierEdit"
        Public Const BakoBfsEdit = "BfsEdit"
        Public Const BakoBfsDatenerhebung = "Bfs"
        Public Const BakoPendenzen = "bFallig"
        Public Const BakoPeriodisch = "bPeriodisch"
        Public Const BakoGebListe_DELETED = "bGebListe"
        Public Const BakoDokumente = "bDokumente"
        Public Const BakoTraktanden = "bTraktanden"
        Public Const Grab = "Grab"
        Public Const PekoReports = "pReports"
        Public Const PekoRegister = "pRegister"
        Public Const PekoInternCode = "pInternCode"
        Public Const PekoBereich = "pBereich"
        Public Const PekoKPunkt = "pKPunkt"
        Public Const PekoTarif = "pTarif"
        Public Const PekoHeaderPen = "pHeaderPen"
        Public Const PekoPendenzen = "pPendenzView"
        Public Const PekoPosteingang = "pPosteingang"
        Public Const PekoPeriodisch = "pPeriodisch"
        Public Const PekoPeriodischSozialhilfe = "pPeriodischSH"
        Public Const PekoPeriodischFriedhof = "pPeriodischFR"
        Public Const PekoDossiersSH = "pDossiersSH"
        Public Const PekoPlausExCentral = "pPlausEx"
        Public Const PekoZahlungenSH_Buchen = "pBuchenSH"
        Public Const PekoDokumente = "pDokumente"
        Public Const PekoBuchungen = "pBuchungen"
        Public Const PekoFreigabeArchivierteAkten = "pFreeArchiv"
        Public Const PekoPublishData = "pPublishData"
        Public Const PekoImportQms = "pImportQMS"
        Public Const PekoTraktanden = "pTraktanden"
        Public Const QmsReports = "qReports"
        Public Const QmsMeldungen = "qMeldungen"
        Public Const QmsInternCode = "qInternCode"
        Public Const QmsPendenzen = "qPendenzView"
        Public Const QmsImportMeldungen = "qImportQMS"
        Public Const QmsImportProjekte = "qImportPROJ"
        Public Const QmsImportSitzungen = "qImportSITZ"
        Public Const QmsCockpit = "qCockpitView"
        Public Const AnbuReports = "aReports"
        Public Const AnbuAnlagen = "aInventar"
        Public Const AnbuKlassen = "aKlasse"
        Public Const AnbuAbschreibungen1 = "aAbschreibungen"
        Public Const AnbuRestatement = "aRestatement"
        Public Const AnbuInternCode = "aInternCode"
        Public Const AnbuBuchungen = "aBuchungen"
        Public Const AnbuHistory = "aHistory"
        Public Const AnbuDokumente = "aDokumente"
        Public Const AnbuBudget = "aBudget"
        Public Const AnbuPendenzen = "aPendenzView"
        Public Const ProjKontrolle = "jProjects"
        Public Const ProjReports = "jReports"
        Public Const ProjInternCode = "jInternCode"
        Public Const ProjBereich = "jBereich"
        Public Const ProjKPunkt = "jKPunkt"
        Public Const ProjTarif = "jTarif"
        Public Const ProjPendenzen = "jView"
        Public Const ProjTraktanden = "jTraktanden"
        Public Const ProjEditStartNutzung = "jEditStartNutzung"
        Public Const ProjEditPriorisierung = "jEditPriorisierung"
        Public Const ProjEditBeurteilung = "jEditBeurteilung"
        Public Const ResTarif = "wTarif"
        Public Const FibuReports = "fReports"
        Public Const FibuBuchungen = "fBuchungen"
        Public Const FibuInternCode = "fInternCode"
        Public Const GpisBereich = "gBereich"
        ''''''' LIBRARY-FUNKTIONEN
        Public Const Projektschritte = "milestones"
        Public Const Subjekte = "subjekte"
        Public Const Rechnungen = "rechnung"
        Public Const Qmeldungen = "qmeldungen"
        Public Const KalenderTage = "caldays"
        Public Const Raumbelegungen = "appointments"
        Public Const RaumbelegungenImport = "appointimport"
        Public Const Agenda = "agenda"
        Public Const Veranstaltungen = "events"
        Public Const Unterrichtstabelle = "raumstdplan"
        Public Const Belegungseinheiten = "raum"
        Public Const Raumzubehör = "material"
        Public Const Sitzungen = "sitzungen"
        Public Const Akten = "akten"
        Public Const Reports = "reports"
    End Structure

End Class
End Namespace
