' Builds help-system locations and groups the names of the help pages. The private _urlGecko
' property reads a configured base location and adds the separator it needs. UrlHelp and
' UrlCopyright build on that base, with a fixed fallback when nothing is configured. The FAQ and
' Topic structures hold page file names meant to be appended to UrlHelp(False). Every member is
' Shared, so no instance or call order is needed.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.IO

Namespace Runtime
Public Class myHelp

    ''' <summary>
    ''' Re-reads the setting on each access, so a changed configuration takes effect without a
    ''' restart; the result is either empty or ends in a separator.
    ''' </summary>
    Private Shared ReadOnly Property _urlGecko As String
        Get
            Dim myUrl As String
            ' Reads key pUrlGecko from section SYSTEM, passing String.Empty as the default.
            myUrl = Umgebung.GetPrivateINIString("SYSTEM", "pUrlGecko", String.Empty, "")
            ' With Option Strict Off the Integer length converts to Boolean, so any nonzero length
            ' counts as True; an empty value is returned unchanged and no separator is added.
            If myUrl.Length Then
                ' A value with no backslash is treated as a web address and gets "/", e.g.
                ' "host/help" becomes "host/help/"; any backslash marks a file path, e.g.
                ' "C:\help" becomes "C:\help\". An existing trailing separator is not doubled.
                If myUrl.IndexOf("\"c) = -1 Then
                    If Not myUrl.EndsWith("/") Then myUrl &= "/"
                Else
                    If Not myUrl.EndsWith("\") Then myUrl &= "\"
                End If
            End If
            Return myUrl
        End Get

    End Property

    ''' <summary>
    ''' Returns the base for help pages when boolIncludeFileName is False: the configured location,
    ''' or else the fixed fallback folder, which already ends in "/". When True, the result is
    ''' always the single fixed help page, and the configured location is ignored.
    ''' </summary>
    Public Shared ReadOnly Property UrlHelp(ByVal boolIncludeFileName As Boolean) As String
        Get
            ' Both branches return a value ending in a separator, so callers can append a page
            ' name directly, as UrlCopyright does.
            Dim strHelpURL As String = _urlGecko
            If strHelpURL.Length = 0 Then strHelpURL = "https://help.example/HelpFiles/"
            ' This assignment comes after the fallback and replaces whatever was set above, so the
            ' order of these two lines does not change a True result.
            If boolIncludeFileName Then strHelpURL = "https://help.example/Help.aspx"
            Return strHelpURL
        End Get
    End Property

    Public Shared ReadOnly Property UrlCopyright() As String
        ' *****************************************************
        ' Help file copyright
        ' *****************************************************
        Get
            ' The page name is appended to the base with no separator of its own, so it relies on
            ' the trailing "/" or "\" from _urlGecko or the fallback. With a configured "C:\help",
            ' the result is "C:\help\hlp_copyright.htm".
            Return UrlHelp(False) & "hlp_copyright.htm"
        End Get
    End Property

    Public Shared ReadOnly Property UrlKontierungsanleitung() As String
        ' **********************************************************************************************
        ' Standard Kontierungsanleitung
        ' **********************************************************************************************
        Get
            ' A fixed address that does not use the configured base, so changing pUrlGecko has no
            ' effect on it.
            Return "https://help.example/SearchRappLE.aspx?hide=true"
        End Get
    End Property

    ''' <summary>
    ''' Holds FAQ page names to be appended to UrlHelp(False).
    ''' </summary>
    Public Structure FAQ
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance member, and constants do not
        ''' count, so this field lets the structure compile while it serves only as a container for
        ''' the constants.
        ''' </summary>
        Dim dummy As String


        Public Const AppNotStarting As String = "faq_commonerr1.htm"


    End Structure


    ''' <summary>
    ''' Maps each program area to its help page file name, to be appended to UrlHelp(False). Several
    ''' names share one file, for example Adressbuch and AdrFunktionen, BauView and BauDossierEdit,
    ''' and PublishDataToWeb and WebLogin, so editing one of these values does not change its twin.
    ''' </summary>
    Public Structure Topic
        ''' <summary>
        ''' Present for the same reason as the field in FAQ: the structure needs one instance member
        ''' to compile.
        ''' </summary>
        Dim dummy As String

        ''' <summary>
        ''' Has the same file as AdrFunktionen further down.
        ''' </summary>
        Public Const Adressbuch As String = "hlp_adrdivers.htm"
        Public Const ExternerArbeitsplatz As String = "hlp_rappexternerap.htm"
        Public Const CheckZeiten As String = "hlp_rappcheck.htm"
        Public Const ConnectToWebservice As String = "hlp_webservice.htm"
        Public Const AutoUpdate As String = "hlp_autoupdate.htm"
        ''' <summary>
        ''' Has the same file as WebLogin at the end of this structure.
        ''' </summary>
        Public Const PublishDataToWeb As String = "hlp_webclient02.htm"
        Public Const ImportFromOutlookToRapp As String = "hlp_rapptermine.htm"
        Public Const Zugriffe As String = "hlp_zugriff.htm"

        Public Const MeineEinstellungen As String = "hlp_mysettings.htm"
        Public Const ProgrammSettingsWindows As String = "hlp_progsettingwin.htm"
        Public Const ProgrammSettingsWeb As String = "hlp_progsettingweb.htm"
        Public Const Mails As String = "hlp_mails.htm"
        Public Const Auflistungen As String = "hlp_itemsview.htm"
        Public Const Mandanten As String = "hlp_mandanten.htm"
        Public Const InternCode As String = "hlp_codes.htm"
        Public Const AnwenderWeb As String = "hlp_userweb.htm"
        Public Const AnwenderWindows As String = "hlp_benutzer.htm"


        Public Const Adresse As String = "hlp_adresse.htm"
        Public Const AdresseEliminate As String = "hlp_adreliminate.htm"
        Public Const Kontakte As String = "hlp_adrkontakt.htm"
        ''' <summary>
        ''' Points to the same page as Adressbuch.
        ''' </summary>
        Public Const AdrFunktionen As String = "hlp_adrdivers.htm"
        Public Const Mitarbeiter As String = "hlp_mitarbeiter.htm"
        Public Const Betriebskalender As String = "hlp_kalender.htm"

        Public Const Finanzkonto As String = "hlp_konto.htm"
        Public Const Kostenart As String = "hlp_rappkonto.htm"
        Public Const Auftrag As String = "hlp_rappauftrag.htm"
        Public Const AuftragView As String = "hlp_rappauftragview.htm"
        Public Const Produkt As String = "hlp_bakoprodukt.htm"
        Public Const KoreKonto As String = "hlp_korekonto.htm"
        Public Const Verfahren As String = "hlp_kpunkt.htm"
        Public Const Prozess As String = "hlp_prozess.htm"

        Public Const Objekt As String = "hlp_objekt.htm"
        Public Const Parzelle As String = "hlp_parzelle.htm"
        Public Const Grundstücke As String = "hlp_parzelleref.htm"
        Public Const Strassen As String = "hlp_strassen.htm"
        Public Const Workflow As String = "hlp_workflow.htm"
        Public Const Gräber As String = "hlp_grab.htm"

        Public Const GebäudeBauteile As String = "hlp_buildingbauteile.htm"
        Public Const GebäudeInstandhaltung As String = "hlp_buildinginstandhaltung.htm"
        Public Const GebäudeBudget As String = "hlp_buildingbudget.htm"
        Public Const GebäudeTeile As String = "hlp_buildingteile.htm"
        Public Const GebäudeTeilePortfolio As String = "hlp_buildingteileweb.htm"

        Public Const Traktandenlisten As String = "hlp_traktanden.htm"
        Public Const FakturaEdit As String = "hlp_fakturaedit.htm"
        Public Const FakturaCreate As String = "hlp_fakturacreate.htm"
        Public Const Tarif As String = "hlp_tarif.htm"
        Public Const WordAutomation As String = "hlp_word.htm"
        Public Const DocCreate As String = "hlp_doccreate.htm"
        Public Const DocView As String = "hlp_docview.htm"
        Public Const ListenAllgemein As String = "hlp_reports.htm"
        Public Const ListenBau As String = "hlp_bakolisten.htm"

        Public Const RappBereich As String = "hlp_rappbereich.htm"
        Public Const Stundenpläne As String = "hlp_rappsollstd.htm"
        Public Const Rapport As String = "hlp_rapphelp02.htm"
        Public Const RappAdd As String = "hlp_rapphelp02a.htm"
        Public Const RappSerie As String = "hlp_rappserie.htm"
        Public Const RappSaldo As String = "hlp_rappsaldo.htm"
        Public Const RappPeriodisch As String = "hlp_rappperiodisch.htm"
        Public Const RappVerfallGLZ As String = "hlp_rappverfallglz.htm"
        Public Const RappUmlageKore As String = "hlp_rappumlagekore.htm"
        Public Const RappZuschlag As String = "hlp_rappzeitzuschlag.htm"

        ''' <summary>
        ''' BauView and BauDossierEdit both open the same page.
        ''' </summary>
        Public Const BauView As String = "hlp_bakohelp01.htm"
        Public Const BauDossierEdit As String = "hlp_bakohelp01.htm"
        Public Const BauAdd As String = "hlp_bakoadd.htm"
        Public Const BauEdit As String = "hlp_bakoedit.htm"
        Public Const BauStatus As String = "hlp_bakostati.htm"
        Public Const BauBereich As String = "hlp_bakobereich.htm"
        Public Const BauAuflage As String = "hlp_bakoauflage.htm"
        ''' <summary>
        ''' The two statistics pages differ only in their numeric suffix, 01 for projects and 02 for
        ''' completions.
        ''' </summary>
        Public Const BauStatistikProjekte As String = "hlp_bakobfs01.htm"
        Public Const BauStatistikAbschluss As String = "hlp_bakobfs02.htm"
        Public Const BauGwrView As String = "hlp_gwr.htm"
        Public Const BauGwrEdit As String = "hlp_gwredit.htm"
        Public Const BauGwrAdd As String = "hlp_gwradd.htm"

        Public Const PekoBereich As String = "hlp_pekobereich.htm"
        Public Const PekoView As String = "hlp_pekohelp01.htm"
        Public Const PekoViewTodesfälle As String = "hlp_pekoregisterto.htm"
        Public Const PekoViewGrabkonzessionen As String = "hlp_pekoregisterfr.htm"
        Public Const PekoViewStellensuchende As String = "hlp_pekoregisteral.htm"
        Public Const PekoViewPflegefinanzierung As String = "hlp_pekoregisterpf.htm"
        Public Const PekoViewErbschaften As String = "hlp_pekoregisteref.htm"
        Public Const PekoViewEinbürgerungen As String = "hlp_pekoregistereb.htm"
        Public Const PekoViewHandänderungen As String = "hlp_pekoregisterhsv.htm"
        Public Const PekoViewGGSt As String = "hlp_pekoregisterggs.htm"
        Public Const PekoViewVormundschaften As String = "hlp_pekoregistervm.htm"
        Public Const PekoViewPflegeplätze As String = "hlp_pekoregisterpp.htm"
        Public Const PekoViewSozialhilfe As String = "hlp_pekoregistersh.htm"
        Public Const Sozialstatistik As String = "hlp_sostat.htm"
        Public Const PlausExCentral As String = "hlp_sostatcentral.htm"


        Public Const PekoAdd As String = "hlp_pekoadd.htm"
        Public Const PekoEdit As String = "hlp_pekoedit.htm"
        Public Const FallVerfahren As String = "hlp_fallverfahren.htm"

        Public Const ProjBereich As String = "hlp_projbasis.htm"
        Public Const Projekte As String = "hlp_projekte.htm"
        Public Const Projekt As String = "hlp_projekt.htm"
        Public Const ProjKontrolle As String = "hlp_projkontrolle.htm"
        Public Const ProjTermine As String = "hlp_projekttermine.htm"

        Public Const PendenzenMain As String = "hlp_auftragskontrolle01.htm"
        Public Const PendenzenWeb As String = "hlp_auftragskontrolle02.htm"
        Public Const PendenzenWindows As String = "hlp_auftragskontrolle03.htm"

        Public Const Inventar As String = "hlp_anbuanlage.htm"
        Public Const InventarDetail As String = "hlp_anbuanlageedit.htm"
        Public Const InventarKlasse As String = "hlp_anbuklasse.htm"
        Public Const InventarPeriodisch As String = "hlp_anbuperiodisch.htm"
        Public Const FibuMain As String = "hlp_fibubuchung.htm"

        Public Const ControllingView As String = "hlp_controlling.htm"
        Public Const ControllingEditIndikatoren As String = "hlp_controlling01.htm"
        Public Const ControllingWeb As String = "hlp_controllingweb.htm"
        Public Const Benchmark As String = "hlp_controllingbenchmark.htm"

        Public Const Organisation As String = "hlp_organe.htm"
        Public Const Sitzungen As String = "hlp_sitzungen01.htm"
        Public Const Schlüsselverwaltung As String = "hlp_keyverwaltung.htm"
        Public Const Führungshandbuch As String = "hlp_admhelp01.htm"
        Public Const Qualitätsmeldungen As String = "hlp_qmshelp01.htm"

        Public Const PortalEvents As String = "hlp_portalEvents.htm"
        Public Const PortalEventsExtern As String = "hlp_portalEventsExtern.htm"
        Public Const PortalAnnouncements As String = "hlp_portalAnnouncements.htm"
        Public Const PortalDocuments As String = "hlp_portalDocs.htm"
        Public Const PortalLinks As String = "hlp_portalLinks.htm"

        Public Const Jumboplaner As String = "hlp_jumboplaner.htm"
        Public Const JumboplanerImport As String = "hlp_jumbooutlook.htm"

        Public Const RaumBelegung As String = "hlp_appoint.htm"
        Public Const RaumAgenda As String = "hlp_appoint01.htm"
        Public Const RaumbelegungEdit As String = "hlp_appointedit.htm"
        Public Const RaumbelegungAdd As String = "hlp_appoint01a.htm"
        Public Const Raumverwaltung As String = "hlp_appointressource.htm"
        ''' <summary>
        ''' The file name contains "ö", so the name must be stored with a matching encoding wherever
        ''' the help pages are served.
        ''' </summary>
        Public Const Raumzubehör As String = "hlp_appointzubehör.htm"
        Public Const AppointmentDienstleistungen As String = "hlp_appointdienstleistungen.htm"
        Public Const AppointmentBedingungen As String = "hlp_appointbedingungen.htm"
        Public Const RaumStundenpläne As String = "hlp_appoint03.htm"
        Public Const RaumStundenpläneImport As String = "hlp_appointimport.htm"
        Public Const RaumStundenpläneImportWebclient As String = "hlp_appointimportwin.htm"

        ' Geckoweb
        Public Const WebClient As String = "hlp_webclient01.htm"
        ''' <summary>
        ''' Repeats the file of PublishDataToWeb, so both topics open the same page.
        ''' </summary>
        Public Const WebLogin As String = "hlp_webclient02.htm"


    End Structure

End Class

Public Class Helpers

End Class

End Namespace
