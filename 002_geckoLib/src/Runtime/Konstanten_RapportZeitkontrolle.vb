' Holds the codes and fixed strings shared across the program in six structures. ICGruppe holds
' lookup group codes per business area. gConst holds fixed texts, formats and separators. gINI
' holds configuration section and key names, and gMODUL holds module codes. Kantonskürzel and
' DbColType complete the namespace. Every member is Const, so values are compiled into the calling
' code. WinClient uses gINI names to read and create its configuration file.
Namespace Runtime
    ''' <summary>
    ''' Each member is one lookup group code. Constant names and texts often differ; Zeitgruppe
    ''' holds KTOKLASSE and Buchungsbereich holds BUCHTYP. Search stored data by the text.
    ''' </summary>
    Public Structure ICGruppe
        Public dummy As String
        Public Const Rolle As String = "ROLLE"     ' ICGruppe.Rolle
        Public Const Mengeneinheit As String = "ME"     ' ICGruppe.Mengeneinheit
        Public Const Buchungsjahr As String = "BUCHJ"     ' ICGruppe.Buchungsjahr
        Public Const Währungseinheit As String = "WE"     ' ICGruppe.Währungseinheit
        Public Const AdressGruppe1 As String = "ADRART"     ' ICGruppe.AdressGruppe1
        Public Const AdressReferenz As String = "REFERENZ"     ' ICGruppe.AdressReferenz
        Public Const Konzern As String = "KONZERN"     ' ICGruppe.Konzern
        Public Const Branchencode As String = "ABRANCHE"     ' ICGruppe.Branche
        Public Const Aufenthaltsstatus As String = "ASTATUS"     ' ICGruppe.Ausländerstatus
        Public Const Zivilstand As String = "ZIVILSTAND"     ' ICGruppe.Zivilstand
        Public Const Konfession As String = "KONFESSION"     ' ICGruppe.Konfession
        Public Const Verwandtschaftsgrad As String = "VERWANDT"     ' ICGruppe.Verwandschaftsgrad
        Public Const VerrechnungsArt As String = "VART"     ' ICGruppe.VerrechnungsArt
        Public Const VerrechnungsBasis As String = "VBASIS"     ' ICGruppe.Verrechnungsbasis
        Public Const Buchungsbereich As String = "BUCHTYP"     ' ICGruppe.Buchungsbereich
        Public Const Mehrwertsteuer As String = "TAXID"     ' ICGruppe.Mehrwertsteuer
        Public Const OrganKlasse As String = "ORGANKLASSE"     ' ICGruppe.OrganKlasse
        Public Const GrundbuchKreise As String = "GRDBUCHNR"     ' ICGruppe.GrundbuchKreise
        Public Const Kalender As String = "KALENDER"     ' ICGruppe.Kalender
        Public Const KalenderGruppe As String = "KALENDERGRP"     ' ICGruppe.Kalendergruppe
        Public Const Registraturplan As String = "REGPLAN"
        Public Const ParzellenArt As String = "PARZART"
        Public Const ParzelleStandort As String = "PARZSTANDORT"
        Public Const Verteiler As String = "VERTEILER"     ' ICGruppe.Verteiler
        Public Const Rechnungskreis As String = "KTOKREIS"     ' ICGruppe.Rechnungskreis
        Public Const Kontostellung As String = "KTOCODE"     ' ICGruppe.Kontostellung
        Public Const Kontobereich As String = "KTOBEREICH"     ' ICGruppe.Kontobereich
        Public Const Kontozuordnung As String = "KTOZUORD"     ' ICGruppe.Kontozuordnung
        Public Const DokumentenOrdner As String = "DOCGRUPPE"     ' ICGruppe.DokumentenOrdner
        Public Const BuchungstextRapp As String = "BUCHTXT"     ' ICGruppe.Buchungstext
        Public Const Kontogruppe As String = "KTOGRUPPE"     ' ICGruppe.Kontogruppe
        Public Const Stundenplan As String = "STDPLAN"     ' ICGruppe.Stundenplan
        Public Const Zeitgruppe As String = "KTOKLASSE"     ' ICGruppe.Zeitgruppe
        Public Const Abwesenheitscode As String = "ABWCODE"     ' ICGruppe.Abwesenheitscode
        Public Const Mitarbeitergruppe As String = "MITARBEITERKAT"     ' ICGruppe.Mitarbeitergruppe
        Public Const ControllingKarte As String = "QKARTE"     ' ICGruppe.ControllingKarte
        Public Const ControllingIndikator As String = "QINDIKATOR"     ' ICGruppe.ControllingIndikator
        Public Const Fehlerkonto As String = "QMSKONTO"     ' ICGruppe.Fehlerkonto
        Public Const FehlerFolge As String = "FFOLGE"     ' ICGruppe.FehlerFolge
        Public Const FehlerVerrechnung As String = "FCODE"     ' ICGruppe.FehlerVerrechnung
        Public Const FehlerGruppe As String = "FGRUPPE"     ' ICGruppe.FehlerGruppe
        Public Const KundenKategorie As String = "KKATEGORIE"     ' ICGruppe.KundenKategorie
        Public Const Organisationseinheit As String = "ORGEINHEIT"     ' ICGruppe.Organisationseinheit
        Public Const DokumentRegister As String = "DOCREGISTER"     ' ICGruppe.DokumentenRegister
        Public Const qEmpfänger As String = "QEMPFANG"     ' ICGruppe.qmsdccc
        Public Const qBetreff As String = "QBETREFF"     ' ICGruppe.qmsdcth
        Public Const qKontrollblatt As String = "QKTRLBLATT"     ' ICGruppe.qmsdckb
        Public Const BuchungstextMail As String = "RESSTXT"
        Public Const Raumgruppe As String = "RAUMGRUPPE"
        Public Const Raumart As String = "RAUMART"
        Public Const Raumbestuhlung As String = "RAUMBESTUHLUNG"
        Public Const Materialgruppe As String = "MATGRUPPE"     ' Material Gruppe
        Public Const RaumStundenplan As String = "RESSTDPLAN"
        Public Const Schullehrer As String = "LEHRER"
        Public Const Schulklasse As String = "SCHULKLASSE"
        Public Const Schulfach As String = "SCHULFACH"
        Public Const Schulkurse As String = "SCHULKURS"
        Public Const Veranstalter As String = "VERANSTALTER"
        Public Const Propagandist As String = "PROPAGANDIST"
        Public Const ProgrammNrEvent As String = "PROGRAMMNR"
        Public Const RaumLeistungOption1 As String = "RAUMLEIOPT1"
        Public Const TeilnehmerStatus As String = "EVENTMEMBERSTATUS"
        Public Const JumboFarben As String = "KFARBE"
        Public Const Themen As String = "THEMA"
        Public Const Gestaltungsplan As String = "GESTPLAN"
        Public Const BfsArbeit As String = "BFSARBEIT"
        Public Const Anstossplan As String = "ANSTOSSPLAN"  ' PEKO_BAM
        Public Const BauAufgaben As String = "BAUAUFGABE"  ' PEKO_BAM
        Public Const Zonen As String = "GRUZONE"
#Region "Anlagen Bauliche Massnahmen"
        ''' <summary>
        ''' The only Integer member of ICGruppe; every other member is a string code. It sits with
        ''' BAKOINFO in the same region.
        ''' </summary>
        Public Const BakoInfoMax As Integer = 7
        Public Const BAKOINFO As String = "BAKOINFO"
#End Region
#Region "Anlagen und Anlageteile"
        Public Const AnlageHauptgruppe As String = "INVKATEGORIE"
        Public Const Anlagegruppe As String = "INVGRUPPE"
        Public Const Standort As String = "STANDORT"
        Public Const Gebäudegruppe_OLD As String = "GEBGRUPPE"
        Public Const GebäudeMerkmale As String = "GEBMERKMALE"
        ''' <summary>
        ''' GebäudeMerkmale is the base text, and the three section groups append a digit to it.
        ''' GebäudeMerkmale &amp; "2", for example, equals GEBMERKMALE2.
        ''' </summary>
        Public Const GebäudeMerkmalsGruppe1 As String = "GEBMERKMALE1"    ' Section Konstruktion
        Public Const GebäudeMerkmalsGruppe2 As String = "GEBMERKMALE2"    ' Section Außenanlagen
        Public Const GebäudeMerkmalsGruppe3 As String = "GEBMERKMALE3"    ' Section Leitungen
        Public Const TeileKategorieAufzüge As String = "AUFZUGKAT"
        Public Const TeileKategorieHeizung As String = "HEIZUNGKAT"
        Public Const Heizungenergie As String = "HEIZENERGIE"    ' nur Select 
        Public Const GebäudeHauptgruppe As String = "GEBBEREICH"
        Public Const GebäudeKlasse As String = "GEBKLASSE"
#End Region
#Region "Registerkontrolle"
        ''' <summary>
        ''' The Registerkontrolle region holds tax, care, cemetery and register group codes.
        ''' </summary>
        Public Const Gemeinde As String = "REGGDE"
        Public Const SteuergrundHST As String = "HSTGRUND"

        Public Const SteuerbefreiungHST As String = "HSTBEFREIUNG"

        Public Const SteuerbefreiungGGST As String = "GGSTBEFREIUNG"
        Public Const PflegestufeHeim As String = "PFSTUFE"

        Public Const Friedhofsektoren As String = "FRSEKTOR"
        Public Const Grabarten As String = "GRABART"
        Public Const Bestattungsart As String = "BESTATTART"
        Public Const Bestattungstexte As String = "BESTTXT"

        ''' <summary>
        ''' Each fixed RegGruppe code below has the shape prefix plus suffix; RegGruppe &amp; "VM"
        ''' gives REGGRP_VM, the value of RegGruppeVormundschaft. The suffix is not always the
        ''' module suffix in the trailing note: RegGruppeBaugesuch uses BG under PEKO_BAU, and
        ''' RegGruppeEinbürgerung1 uses EB under PEKO_BG.
        ''' </summary>
        Public Const RegGruppe As String = "REGGRP_"    ' + Area.ID

        Public Const RegGruppeVormundschaft As String = "REGGRP_VM"  ' PEKO_VM
        Public Const RegGruppeGefährdungsmeldung As String = "REGGRP_VMM"  ' PEKO_VM
        Public Const RegGruppeHandänderung As String = "REGGRP_HSV"  ' PEKO_HST
        Public Const RegGruppeGGST As String = "REGGRP_GGS"  ' PEKO_GGST
        Public Const RegGruppeNVST As String = "REGGRP_NVS"  ' PEKO_NVST
        Public Const RegGruppeErbschaft As String = "REGGRP_EF"  ' PEKO_ERB
        Public Const RegGruppeEinbürgerung1 As String = "REGGRP_EB"  ' PEKO_BG
        Public Const RegGruppeEinbürgerung2 As String = "REGGRP_EB2"  ' PEKO_BG
        Public Const RegGruppeStellensuche As String = "REGGRP_AL"  ' PEKO_AL
        Public Const RegGruppeExekutive As String = "REGGRP_EX"  ' PEKO_EX
        Public Const RegGruppeRessort As String = "REGGRP_RC"  ' PEKO_RC
        Public Const RegGruppeDeporteinlage As String = "REGGRP_DE"  ' PEKO_DE
        Public Const RegGruppeBaugesuch As String = "REGGRP_BG"  ' PEKO_BAU
        Public Const RegGruppeKatasterwertverteilung As String = "REGGRP_KV"  ' PEKO_BAU
        Public Const RegGruppeGebäudeschatzung As String = "REGGRP_KR"  ' PEKO_BAU
        Public Const RegGruppeSchatzungsbegehen As String = "REGGRP_GV"  ' PEKO_BAU
        Public Const RegGruppeQualitätsmeldung As String = "REGGRP_QM"  ' PEKO_BAU     Jeweils nur EIN FALL je Bauvorhaben möglich
        Public Const RegGruppeWochenaufenthalter As String = "REGGRP_WA"  ' PEKO_WA
        Public Const RegGruppeEWK_Anträge As String = "REGGRP_EWK"  ' PEKO_VV
        Public Const RegGruppeEWK_Muationen As String = "REGGRP_EWD"  ' PEKO_VV
        Public Const RegGruppePrämienverbilligung As String = "REGGRP_PV"  ' PEKO_PV
        Public Const RegGruppeBeschaffung As String = "REGGRP_BE"  ' PEKO_BE
        Public Const RegGruppeAHV As String = "REGGRP_AHV"  ' PEKO_AHV
        Public Const RegGruppeAnerkennung As String = "REGGRP_UV"  ' PEKO_UV
        Public Const RegGruppeGrabkonzession As String = "REGGRP_FR"  ' PEKO_FR
        Public Const RegGruppeBetreibung As String = "REGGRP_IB"  ' PEKO_IB
        Public Const RegGruppeKonkurs As String = "REGGRP_IK"  ' PEKO_IK
        Public Const RegGruppeLegislative As String = "REGGRP_LE"  ' PEKO_LE
        Public Const RegGruppeTodesfall As String = "REGGRP_TO"  ' PEKO_GME
        Public Const RegGruppeAlimenten As String = "REGGRP_ALI"  ' PEKO_ALI
        Public Const RegGruppeWSH As String = "REGGRP_WSH"  ' PEKO_WSH
        Public Const RegGruppeALBV As String = "REGGRP_ALBV"  ' PEKO_ALBV
        Public Const RegGruppeMBH As String = "REGGRP_MBH"  ' PEKO_MBH
        Public Const RegGruppeKKP As String = "REGGRP_KKP"  ' PEKO_KKP
        Public Const RegGruppePflegefinanzierungHeim As String = "REGGRP_PF"
        Public Const RegGruppePflegefinanzierungSpitex As String = "REGGRP_PFS"
        Public Const RegGruppePflegefinanzierungHaus As String = "REGGRP_PFH"
        Public Const RegGruppePflegeplätze As String = "REGGRP_PP"

#End Region

    End Structure
    ''' <summary>
    ''' Fixed texts used across the client: service addresses, empty-value placeholders, time and
    ''' date patterns, separators and character codes.
    ''' </summary>
    Public Structure gConst
        Public dummy As String
        ' !!! Alle Punkte mit * im Key NICHT ÄNDERN !!!

        Public Const AdminPwdWebServices As String = "<admin-password>"  ' Produktion, nicht ändern !!!
        Public Const MailFromNoReply As String = "noreply@vendor.example"
        Public Const MailToReservationen As String = "reservationen@vendor.example"
        Public Const MailToFehler As String = "fehler@vendor.example"
        Public Const MailToSupport As String = "support@vendor.example"

        ''' <summary>
        ''' UrlOnLineHelp ends with a slash, so a page name can be appended directly. The other
        ''' addresses are complete pages.
        ''' </summary>
        Public Const GeckoHomepage As String = "https://www.vendor.example/"
        Public Const melvinixHomepage As String = "http://www.partner.example"
        Public Const UrlOnLineHelp As String = "https://www.vendor.example/HelpFiles/"
        Public Const UrlOnLineHelpDefault As String = "https://www.vendor.example/Help.aspx"
        Public Const UrlOnLineHelpFaqWindows As String = "https://www.vendor.example/faqWindows.aspx"
        Public Const UrlOnLineHelpFaqWeb As String = "https://www.vendor.example/faqWeb.aspx"
        Public Const UrlWebService As String = "https://hosting.example/services/portal.asmx"
        Public Const UrlUpdatePage As String = "https://www.vendor.example/download.aspx?id=updatev8"
        Public Const UrlGeckoWebhostingV8 As String = "https://hosting.example"
        Public Const UrlGeckoWebhostingV9 As String = "https://portal.example"
        Public Const UrlGoogleMap As String = "https://www.vendor.example/map.htm"
        Public Const DemoGemeinde As String = "demogemeinde"

        Public Const LeerSTRING As String = ""
        ''' <summary>
        ''' The placeholders of one, two and three characters are distinct strings from LeerSTRING.
        ''' An equality test against one of them does not catch the others.
        ''' </summary>
        Public Const dbLeerSTRING1 As String = "-"
        Public Const dbLeerSTRING2 As String = "--"
        Public Const dbLeerSTRING3Points As String = "..."

        ''' <summary>
        ''' ZeitLeer is 00:00, so the whole-day bounds run from 00:01 to 23:59. A whole-day start
        ''' therefore never equals the empty time.
        ''' </summary>
        Public Const ZeitLeer As String = "00:00"
        Public Const ZeitGanztagFirst As String = "00:01"
        Public Const ZeitGanztagLast As String = "23:59"
        ''' <summary>
        ''' 12-hour pattern: hh pads the hour to two digits and tt adds the culture's AM/PM
        ''' designator.
        ''' </summary>
        Public Const ZeitUS As String = "hh:mm tt"

        ''' <summary>
        ''' These are custom .NET date patterns: d is the day without a leading zero, MMMM the full
        ''' month name and ddd the abbreviated weekday, all taken from the formatting culture. The
        ''' dots are literal and match DateSeparator.
        ''' </summary>
        Public Const DateLong As String = "d. MMMM yyyy"
        Public Const DateLongWithWeekday As String = "ddd, d. MMMM yyyy"
        Public Const dateLongMonthYear As String = "MMMM yyyy"
        Public Const Jahr As String = "yyyy"
        Public Const DateSeparator As String = "."
        Public Const TimeSeparator As String = ":"

        ''' <summary>
        ''' A broken bar (¦), not the pipe character |, so splitting on it leaves pipes intact.
        ''' </summary>
        Public Const SEP_QueryTag As String = "¦"
        ''' <summary>
        ''' Same text as gINI.iSYSTEM, but the two are separate constants, so changing one does not
        ''' change the other.
        ''' </summary>
        Public Const DefaultAreaID As String = "SYSTEM"

        ' Zeichencodes
        Public Const Hochkomma As String = """"
        ''' <summary>
        ''' SEP_Chr is the single quote. Hochkomma above holds one double-quote character, because
        ''' the doubled quote inside the literal is VB escaping.
        ''' </summary>
        Public Const SEP_Chr As String = "'"  ' auch Chr(39)

        Public Const SEP_DIR As String = "\"  ' Chr(92)
        Public Const SEP_URLDIR As String = "/"
        ''' <summary>
        ''' Chr(10) is a line feed, Chr(13) a carriage return and Chr(11) a vertical tab. CrLf is
        ''' the pair CR then LF, and CR equals CRWord.
        ''' </summary>
        Public Const CRExcel As String = Chr(10)   ' Excel
        Public Const CRWord As String = Chr(13)   ' Prosa (wird aber später auch smooth konvertiert)
        Public Const CRSmooth As String = Chr(11)   ' bevorzugter sCrLf im Memo-Feld
        Public Const CrLf As String = vbCrLf
        Public Const CR As String = vbCr
        Public Const Tab As String = vbTab

        Public Const WE As String = "CHF" ' Währung
        Public Const Stunden As String = "Std" ' Zeiteinheit
        Public Const Unbekannt As String = "Unknown"

    End Structure
    ''' <summary>
    ''' Section and key names of the configuration file. WinClient passes iSYSTEM with pPathConfig1
    ''' to find an indirect configuration path. CreateKonfigurationFile writes pConnect and
    ''' pLizenznehmer rows.
    ''' </summary>
    Public Structure gINI
        Public dummy As String

        Public Const iSYSTEM As String = "SYSTEM"          ' [Abschnitt]
        Public Const iEXCEL As String = "EXCEL"
        Public Const iFIBU As String = "FIBU"

        ''' <summary>
        ''' When this key is non-empty, SetCurrentConfigFile replaces the configuration path with
        ''' its value.
        ''' </summary>
        Public Const pPathConfig1 As String = "pPathConfig"    ' globale Setting Datei

        Public Const pConnect As String = "pConnect"       ' Connect String
        Public Const pFirma As String = "pFirma"
        Public Const PathData As String = "pPathData"
        Public Const PathRpt As String = "pPathRPT"
        Public Const PathVorlagen As String = "pPathVorlagen"
        ''' <summary>
        ''' The key text is just Ln, unlike the p-prefixed keys around it.
        ''' </summary>
        Public Const pLizenznehmer As String = "Ln"
        Public Const pShowWebserviceError As String = "pShowWebserviceError"
        Public Const pSMTPServer As String = "pSMTP"    ' SMTP Server
        Public Const DmsProvider As String = "pDMS"
        Public Const DmsAusgabeDirectory As String = "pDMS_OutputDir"
        Public Const DmsConfigFile As String = "pDmsConfigFile"
        Public Const ConnectExtPZ As String = "pConnectExtPZ"

        ''' <summary>
        ''' pDbProvider and pExcelProvider share the key text pProvider, so they can only be told
        ''' apart by the section they are read from.
        ''' </summary>
        Public Const pDbProvider As String = "pProvider"
        Public Const pExcelProvider As String = "pProvider"
        Public Const pExcelVersion As String = "pVersion"
        Public Const pOfficeVersion As String = "pOfficeVersion"
    End Structure

#Region "Modul Codes"
    ''' <summary>
    ''' Sub-modules of Registerkontrolle extend its PEKO code with an underscore suffix, so a prefix
    ''' test on PEKO matches the parent and PEKO_FR, PEKO_SH and PEKO_PF. Finanzbuchhaltung holds
    ''' FIBU, the same text as gINI.iFIBU.
    ''' </summary>
    Public Structure gMODUL
        Public dummy As String
        Public Const Rapport As String = "RAPP"
        Public Const Baukontrolle As String = "BAKO"
        Public Const Vorsorge As String = "VORS"
        Public Const Registerkontrolle As String = "PEKO"
        Public Const Friedhofsverwaltung As String = "PEKO_FR"
        Public Const Sozialhilfe As String = "PEKO_SH"
        Public Const Pflegefinanzierung As String = "PEKO_PF"
        Public Const Anlagenbuchhaltung As String = "ANBU"
        Public Const Reservationen As String = "RES"
        Public Const Veranstaltungen As String = "EVENT"
        Public Const Finanzbuchhaltung As String = "FIBU"
        Public Const Qualität As String = "QMS"
        Public Const Schlüssel As String = "KEYMGT"
        Public Const Vertragsmanagement As String = "VERM"
        Public Const Projektkontrolle As String = "PROJ"
        Public Const Portfolio As String = "OBJ"
        Public Const Policenverwaltung As String = "GPIS"

    End Structure
#End Region
End Namespace

Namespace Runtime

#Region "Kantonskürzel"
    ''' <summary>
    ''' ZH_BAU1 is not a two-letter code but ZH with a _BAU suffix.
    ''' </summary>
    Public Structure Kantonskürzel
        Public dummy As String
        Public Const BE As String = "BE"  ' Bern
        Public Const LU As String = "LU"  ' Luzern
        Public Const SZ As String = "SZ"  ' Schwyz
        Public Const ZG As String = "ZG"  ' Zug
        Public Const ZH As String = "ZH"  ' Zürich
        Public Const ZH_BAU1 As String = "ZH_BAU"  ' Zürich Baumanagement
    End Structure
#End Region

#Region "Data Column Type Strings"
    ''' <summary>
    ''' Full .NET type names as accepted by Type.GetType. CreateKonfigurationFile passes the same
    ''' text as sString. sLong is Int64, matching VB's 64-bit Long.
    ''' </summary>
    Public Structure DbColType
        Public dummy As String
        Public Const sString As String = "System.String"
        Public Const sDouble As String = "System.Double"
        Public Const sSingle As String = "System.Single"
        Public Const sInteger As String = "System.Int32"
        Public Const sLong As String = "System.Int64"
        Public Const sShort As String = "System.Int16"
        Public Const sDateTime As String = "System.DateTime"
        Public Const sBoolean As String = "System.Boolean"
    End Structure
#End Region

End Namespace
