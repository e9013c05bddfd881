' Holds database table and view names, one- and two-letter code values and ready-made SQL IN-list
' fragments as constants, and turns object type codes or table names into German display labels.
' The code structures (TableTYP, BUCHTYP, BK, Verrechnung, AdrTYP and others) give names to
' letters that are stored in data rows, and the InRange constants bundle some of those letters
' into parenthesised lists. ObjectFriendlyName compares its arguments against both the table-name
' constants and literal code letters, in one fixed ElseIf chain where the first match wins.
' ObjectName is a shortcut into it that always asks for the plural.
Namespace Data
''' <summary>
''' Only Const members, nested structures and Shared properties live here, so callers reach
''' everything through the class name and never need an instance.
''' </summary>
Public Class Tabellen
#Region "Table Namen für GANS Direktzugriff"
    ''' <summary>
    ''' Each value is the literal table or view name. ObjectFriendlyName compares several of these
    ''' values with its objType and tableName arguments, so changing a value also changes which
    ''' label branch a caller's string hits.
    ''' </summary>
    Public Const gNAME_tblUsers As String = "Portal_Users"
    Public Const gNAME_tblUserRoles As String = "Portal_UserRoles"
    Public Const gNAME_tblUserAccounts As String = "Portal_UserAccounts"
    Public Const gNAME_tblUserZugriff As String = "Zugriff"
    Public Const gNAME_tblUserZugriffBereich As String = "ZugriffBereich"
    Public Const gNAME_tblUserZugriffDok = "ZugriffDokument"
    Public Const gNAME_tblRoles As String = "Portal_Roles"
    Public Const gNAME_tblPortalAccounts As String = "Portal_Accounts"
    Public Const gName_tblPortalZugriff As String = "Portal_Zugriff"
    Public Const gName_tblPortalGuests As String = "Portal_Guests"
    Public Const gNAME_tblAreas As String = "Portal_Areas"
    Public Const gNAME_tblSettings As String = "Settings"
    ''' <summary>
    ''' The four v_ names are the lookup sources that ObjectFriendlyName labels as Land,
    ''' Postleitzahl, Gemeinde and Kanton; each matches through either objType or tableName.
    ''' </summary>
    Public Const gNAME_tblLand As String = "v_land"
    Public Const gName_tblPlz As String = "v_plz"
    Public Const gNAME_tblGemeinde1 As String = "v_gemeinde"
    Public Const gNAME_tblKanton As String = "v_kanton"
    Public Const gNAME_tblInternCode As String = "MyInternCode"
    Public Const gNAME_tblMandant As String = "Mandant"
    Public Const gNAME_tblBereich As String = "Bereich"
    Public Const gNAME_tblStamm As String = "Stamm"
    Public Const gNAME_tblStammJahr As String = "StammJahr"
    Public Const gNAME_tblStammMonat As String = "StammMonat"
    Public Const gNAME_tblStammWoche As String = "StammWoche"
    Public Const gNAME_tblNotiz As String = "Notiz"
    Public Const gNAME_tblAdresse As String = "Adresse"
    Public Const gNAME_tblAdresseDok As String = "AdresseDok"
    Public Const gNAME_tblAdrKontakt As String = "AdrKontakt"
    Public Const gNAME_tblAdrGruppe As String = "AdrGruppe"
    Public Const gNAME_tblAdrMerkmale As String = "AdrMerkmale"
    Public Const gNAME_tblFaktura As String = "Faktura"
    Public Const gNAME_tblBuchung As String = "Buchung"
    Public Const gNAME_tblRechnung As String = "BuchRechnung"
    Public Const gNAME_tblKpunkt As String = "KPunkt"
    Public Const gNAME_tblVerteiler As String = "KPunktVerteiler"
    Public Const gNAME_tblVerfahren As String = "Verfahren"
    Public Const gNAME_tblTraktandenKopf As String = "TraktandenKopf"
    Public Const gNAME_tblTraktanden As String = "TraktandenPos"
    Public Const gNAME_tblProzess As String = "Prozess"
    Public Const gNAME_tblAkte As String = "Akte"
    Public Const gNAME_tblAkteFlow As String = "AkteFlow"
    Public Const gNAME_tblAkteJour As String = "AkteJour"
    ''' <summary>
    ''' gNAME_tblKalender holds "SollStdDt", which differs from gNAME_tblSollStd ("SollStd"); only
    ''' the latter has a label branch in ObjectFriendlyName.
    ''' </summary>
    Public Const gNAME_tblKalender As String = "SollStdDt"
    Public Const gNAME_tblDokVorlage As String = "DokVorlage"
    Public Const gNAME_tblDokVerteiler As String = "DokVerteiler"
    Public Const gNAME_tblMailVersand As String = "MailVersand"
    Public Const gNAME_tblImport As String = "Import"
    Public Const gNAME_tblBaurecht As String = "Baurecht"
    Public Const gNAME_tblParzelle As String = "Parzelle"
    ''' <summary>
    ''' The _INAKTIV suffix is part of the identifier only; the string value is still the plain
    ''' table name.
    ''' </summary>
    Public Const gNAME_tblParzGebäude_INAKTIV As String = "ParzGebäude"
    Public Const gNAME_tblParzMutation As String = "ParzMutation"
    Public Const gNAME_tblAnstoss As String = "Anstoss"
    Public Const gNAME_tblEigentum As String = "Besitzer"
    Public Const gNAME_tblParzRechte1 As String = "ParzRechte"
    Public Const gNAME_tblGebäude_INAKTIV As String = "GebDetail"
    Public Const gNAME_tblObjekt As String = "Objekt"
    Public Const gNAME_tblObjektMerkmale As String = "ObjektMerkmale"
    Public Const gNAME_tblGwrGebäude As String = "Gebaeude"
    Public Const gNAME_tblGwrGebParzelle As String = "GebKataster"
    Public Const gNAME_tblGwrGebEingang As String = "GebEingang"
    Public Const gNAME_tblGwrWohnung As String = "Wohnung"
    Public Const gNAME_tblGwrStrasse As String = "Strasse"
    Public Const gNAME_tblGwrProject As String = "GwrProject"
    Public Const gNAME_tblGwrZuweisung As String = "GwrZuweisung"
    Public Const gNAME_tblStunden As String = "Stunden"
    Public Const gNAME_tblStdZugriff As String = "StdZugriff"
    Public Const gNAME_tblSollStd As String = "SollStd"
    Public Const gNAME_tblStdSatz As String = "StdSatz"
    Public Const gNAME_tblSollZeit As String = "Sollzeit"
    Public Const gNAME_tblZeitKarte As String = "ZeitKarte"
    Public Const gNAME_tblPzStempelung As String = "PzStempel"
    Public Const gNAME_tblPzTagesWert As String = "PzTgWerte"
    Public Const gNAME_tblPzMonatsWert As String = "PzMtWerte"
    Public Const gNAME_tblStdZuschlag As String = "StdZuschlag"
    Public Const gNAME_tblRappJahresWert As String = "StdJahresWerte"
    Public Const gNAME_tblRappMonatsWert As String = "StdMonatsWerte"
    Public Const gNAME_tblPenKopf As String = "PenKopf"
    Public Const gNAME_tblPenPos As String = "PenPos"
    Public Const gNAME_tblPenPosFolge As String = "PenPosFolge"
    Public Const gNAME_tblPenAufgabe As String = "PenAufgabe"
    Public Const gNAME_tblPenAdr As String = "PenAdr"
    Public Const gNAME_tblPenAufl As String = "PenAufl"
    Public Const gNAME_tblPenEins As String = "PenEins"
    Public Const gNAME_tblPenRecht As String = "PenRecht"
    Public Const gNAME_tblPenStatus As String = "PenStatus"
    Public Const gNAME_tblPenVern1 As String = "PenVern"
    Public Const gNAME_tblPenDok As String = "PenDok"
    Public Const gNAME_tblPenParz As String = "PenParz"
    Public Const gNAME_tblPenParzGeb As String = "PenParzGeb"
    Public Const gNAME_tblBauPro As String = "BauPRO"
    Public Const gNAME_tblBauEST As String = "BauEST"
    Public Const gNAME_tblBauBuilding As String = "BauBuilding"
    Public Const gNAME_tblBauBuildingEntrance1 As String = "BauBuildEnt"
    Public Const gNAME_tblBauDwelling1 As String = "BauDwelling"
    Public Const gNAME_tblBauUnbinded1 As String = "BauUnbinded"
    Public Const gNAME_tblBauJournal As String = "BauJournal"

    ''' <summary>
    ''' Unlike most names here this value is all upper case, so any string comparison against it
    ''' depends on the comparison mode in force.
    ''' </summary>
    Public Const gNAME_tblHeaderPen As String = "HEADERPEN"

    '' Unterrock alt ...
    Public Const gNAME_tblPendenz As String = "Pendenz"
    Public Const gNAME_tblPendenzPos As String = "PendenzPos"
    Public Const gNAME_tblPendenzPosFolge As String = "PendenzPosFolge"
    Public Const gNAME_tblPendenzJahr As String = "PendenzJahr"
    Public Const gNAME_tblPendenzParz As String = "PendenzParz"
    Public Const gNAME_tblPendenzParzMut As String = "PendenzParzMut"
    Public Const gNAME_tblPendenzAdr As String = "PendenzAdr"
    Public Const gNAME_tblPendenzAdrParz As String = "PendenzAdrParz"
    Public Const gNAME_tblPendenzSteuer As String = "PendenzSteuer"
    Public Const gNAME_tblPendenzPflege As String = "PendenzPflege"
    Public Const gNAME_tblPendenzPflegeStufen As String = "PendenzPflegeStufen"
    Public Const gNAME_tblPendenzTagebuch As String = "PendenzTagebuch"
    Public Const gNAME_tblPendenzDok As String = "PendenzDok"
    Public Const gNAME_tblPendenzStatus As String = "PendenzStatus"
    Public Const gNAME_tblPendenzVern As String = "PendenzVern"
    Public Const gNAME_tblPendenzRecht As String = "PendenzRecht"
    Public Const gNAME_tblGrab As String = "Grab"
    Public Const gNAME_tblGrabkonzession As String = "GrabKonzession"
    Public Const gNAME_tblShDossier As String = "sh_Dossier"
    Public Const gNAME_tblShPerson As String = "sh_Personen"
    Public Const gNAME_tblShEinkommen As String = "sh_Einkommen"
    Public Const gNAME_tblShBedarf As String = "sh_Bedarf"
    Public Const gNAME_tblShMassnahmen As String = "sh_Massnahme"
    Public Const gNAME_tblShFibuImport As String = "sh_FibuImport"
    Public Const gNAME_tblsh_v_sozialleistungstraeger As String = "sh_v_sozialleistungstraeger"
    Public Const gNAME_tblsh_v_beruf As String = "sh_v_beruf"
    Public Const gNAME_tblsh_v_branche As String = "sh_v_branche"
    Public Const gNAME_tblInvKlasse As String = "InventarKlasse"
    Public Const gNAME_tblInventar As String = "Inventar"
    Public Const gNAME_tblInvBuch As String = "InventarBuch"
    Public Const gNAME_tblInvBuchHistory As String = "InventarBuchHistory"
    Public Const gNAME_tblInvWert As String = "InventarWert"
    Public Const gNAME_tblInvHistory As String = "InventarHist"
    Public Const gNAME_tblInvDok As String = "InventarDok"


    Public Const gNAME_tblFibuBuchung As String = "FibuBuchung"
    Public Const gNAME_tblProjSatz As String = "ProjSatz"
    Public Const gNAME_tblProjRessource As String = "ProjRessource"
    Public Const gNAME_tblProjTermin1 As String = "ProjTermin"
    Public Const gNAME_tblProjBuchung As String = "ProjBuchung"
    Public Const gName_tblInkassoKopf As String = "Inkasso"
    Public Const gName_tblInkassoPos As String = "InkassoPos"
    Public Const gName_tblCockpitZeile As String = "cfCockpitZeile"
    Public Const gName_tblCockpitData As String = "cfCockpitData"
    Public Const gName_tblBenchmarkStunden As String = "cfBenchmarkStd"
    Public Const gNAME_tblMeldung As String = "Meldung"
    Public Const gNAME_tblMeldungIdee As String = "MeldungIdee"
    Public Const gNAME_tblEingang As String = "EINGANG"
    Public Const gNAME_tblQmsPendenz As String = "QmsPendenz"
    Public Const gNAME_tblQmsPenZugriff As String = "QmsPenZugriff"
    Public Const gNAME_tblJumboPlaner As String = "Jumbo"
    Public Const gNAME_tblJumboZugriff As String = "JumboZugriff"
    Public Const gNAME_tblJumboBereich As String = "JumboBereich"


    ''TEST sitzungsplanung
    Public Const gNAME_tblSitzungen As String = "Sitzungen"
    Public Const gNAME_tblTeilnehmer As String = "SitzTeilnehmer"
    Public Const gNAME_tblSitzungZugriff As String = "SitzZugriff"

    '' Organisationsplan
    Public Const gNAME_tblOrgane As String = "Org_Organe"
    Public Const gNAME_tblRollen As String = "Org_Rollen"
    Public Const gNAME_tblRolleAnsatz As String = "Org_RolleAnsatz"
    Public Const gNAME_tblMitglieder As String = "Org_Mitglieder"


    Public Const gNAME_tblKeyPlan As String = "KeyPlan"
    Public Const gNAME_tblKeyPlanGebRel As String = "KeyPlanGebRel"
    Public Const gNAME_tblKeyNr As String = "KeyNr"
    Public Const gNAME_tblKeyInhaber As String = "KeyInhaber"

    Public Const gNAME_tblHandbuch As String = "Portal_Handbuch"

    Public Const gNAME_tblVeranstaltung As String = "Portal_Events"
    Public Const gNAME_tblEventMembers As String = "Portal_EventMembers"
    Public Const gNAME_tblEventContacts As String = "Portal_EventContacts"
    Public Const gNAME_tblAktion As String = "Portal_Actions"

    Public Const gNAME_tblPortalAkten As String = "Portal_Akten"

    Public Const gNAME_tblDebitor As String = "Debitor"
    Public Const gNAME_tblLogTrace As String = "LogTrace"
    ''Vorsorgeplaner
    Public Const gNAME_tblVorsPerson As String = "VorsPerson"
    Public Const gNAME_tblVorsLohn As String = "VorsLohn"
    Public Const gNAME_tblKinder As String = "VorsKinder"
    Public Const gNAME_tblVorsAnlage As String = "VorsAnlage"
    Public Const gNAME_tblVorsDaten As String = "VorsDaten"
    Public Const gNAME_tblVorsRenten As String = "VorsRenten"
    Public Const gNAME_tblVorsLeistung As String = "VorsLeistung"
    Public Const gNAME_tblVorsNotiz As String = "VorsNotiz"
    Public Const gNAME_tblAHV As String = "VorsAHV"
    Public Const gNAME_tblAHV_IK As String = "VorsAHV_IK"
    Public Const gNAME_tblAHV_Skala44 As String = "VorsAHV_Skala44"
    Public Const gNAME_tblAHV_Parameter As String = "VorsAHV_Parameter"
    Public Const gNAME_tblAHV_Einkommen As String = "VorsAHV_Einkommen"
    Public Const gNAME_tblUVG_Parameter As String = "VorsUVG_Parameter"


#End Region

    ''' <summary>
    ''' The three letters are typed out by hand and match BK.Annulliert, BK.Abgeschlossen and
    ''' BK.Archiviert; changing one of those BK codes does not update this list. The parentheses and
    ''' quotes make it a complete operand for an SQL IN clause.
    ''' </summary>
    Public Const BkInRangeErledigt As String = "('Z','F','Y')"

    ''''' Buchungsart >> Grosse Codes >> Objektart >> Fibu 
    ''TableType
    Public Structure TableTYP
        Dim Dummy As String
        Public Const Spesen As String = "G"
        Public Const GebührenBau As String = "N"
        Public Const Tarif As String = "E"
        Public Const Dienstleistung As String = "D"            '' Stundangabe + Pauschal
        Public Const Geschäft As String = "B"                  '' nur Pauschal möglich
        Public Const Auflage As String = "O"
        Public Const Variante As String = "V"
        Public Const Mitarbeiter As String = "M"
        ''' <summary>
        ''' ObjectFriendlyName labels this letter "Leistungsart", not by this constant's name.
        ''' </summary>
        Public Const Kostenart As String = "K"
        Public Const Auftrag As String = "Z"
        Public Const Projekt As String = "F"
        ''' <summary>
        ''' Unlike the other members, this is a Shared field rather than a constant: one value for
        ''' the whole application, visible inside the assembly, and holding Nothing until something
        ''' assigns it.
        ''' </summary>
        Friend Shared Projekte As String
        ''' <summary>
        ''' ObjectFriendlyName labels "C" as "Klassifizierung".
        ''' </summary>
        Public Const Produkt As String = "C"
        Public Const Kostenträger As String = "T"
        Public Const Kostenstelle As String = "S"
        Public Const Finanzkonto As String = "Y"
        Public Const Dokument As String = "H"
        Public Const KoreKonto As String = "KK"        '' Buchungsart Y
    End Structure

    ''' <summary>
    ''' Several letters here (G, N, F, T, C) also appear in TableTYP with a different meaning, so a
    ''' code is only meaningful together with the structure it came from. For example,
    ''' BUCHTYP.Finanzen "F" passed to ObjectFriendlyName comes back as "Projekt", because the label
    ''' chain follows TableTYP.
    ''' </summary>
    Public Structure BUCHTYP
        Dim dummy As String
        Public Const Finanzen As String = "F"
        Public Const Stunden As String = "L"
        Public Const Material As String = "T"
        Public Const Spesen As String = "G"
        Public Const Gebühren As String = "N"
        ''' <summary>
        ''' Zahlung and the following codes are two letters long, while the first six are single
        ''' letters.
        ''' </summary>
        Public Const Zahlung As String = "ZA"
        Public Const Courtage As String = "C"
        Public Const StornoErwartet As String = "SE"
        Public Const StornoBelastet As String = "SA"
        Public Const KorrCourtage As String = "CK"
        Public Const KorrStornoErw As String = "SK"
        Public Const Fehlzahlung As String = "FZ"
    End Structure
    ''' <summary>
    ''' Both fragments are IN-lists built by hand from BUCHTYP codes: Storno covers StornoErwartet
    ''' and StornoBelastet, and Rechnung covers Courtage and StornoErwartet. "SE" therefore belongs
    ''' to both groups, so a StornoErwartet row matches either filter.
    ''' </summary>
    Public Structure InRangeBuchungsGruppe
        Dim dummy As String
        Public Const GPIS_Storno As String = "('SE', 'SA')"
        Public Const GPIS_Rechnung As String = "('C', 'SE')"
    End Structure



    ''' <summary>
    ''' The payment state is kept as the text "0" or "1", not as a number, so comparisons must use
    ''' these string values.
    ''' </summary>
    Public Structure ZahlCode
        Dim dummy As String
        Public Const Offen As String = "0"
        Public Const Bezahlt As String = "1"
    End Structure

    ''' <summary>
    ''' Every code is a single letter except Deaktiviert, which is two. The letters Z, F and Y are
    ''' the ones gathered in BkInRangeErledigt.
    ''' </summary>
    Public Structure BK
        Dim Dummy As String             '' DBNUIl wenn in Anfrage 'Keine' als Filter
        Public Const Eingang As String = "N"
        Public Const Entscheid As String = "E"
        Public Const Verlängert As String = "V"
        Public Const Baubeginn As String = "B"
        Public Const Rohbau As String = "R"
        Public Const Bauende As String = "A"
        Public Const Sistiert As String = "S"
        Public Const Annulliert As String = "Z"
        Public Const Abgeschlossen As String = "F"
        Public Const Archiviert As String = "Y"
        Public Const Pendent As String = "P"
        Public Const Deaktiviert As String = "XX"

    End Structure

    ''' <summary>
    ''' RangeBASIS is a plain comma list without quotes or parentheses, a different format from the
    ''' InRange constants. It names ProEinheit, Pauschal and Rechnung but leaves out Leistung "L".
    ''' </summary>
    Public Structure VBasis
        Dim Dummy As String
        Public Const RangeBASIS As String = "E,P,R"
        Public Const ProEinheit As String = "E"
        Public Const Pauschal As String = "P"
        Public Const Rechnung As String = "R"
        Public Const Leistung As String = "L"
    End Structure

    ''' <summary>
    ''' The InRange lists are literal copies of the single codes below, so changing a code letter
    ''' means editing every list that contains it. InRangeKorrekturGLZ is InRangeKorrekturen without
    ''' "T", and InRangeVerrechenbar takes "Y" (UnbezahltVerrechnen) but not "X" (Unbezahlt).
    ''' </summary>
    Public Structure Verrechnung
        Dim Dummy As String
        Public Const InRangeAnwesenheit As String = "('V', 'P', 'I')"                   '' verrechnen | produktiv | intern
        Public Const InRangeAbsenzen As String = "('F', 'U')"                           '' Krankheit | Ferien
        Public Const InRangeKorrekturen As String = "('K', 'G', 'T')"                  '' Bewegungsarten
        Public Const InRangeKorrekturGLZ As String = "('K', 'G')"
        Public Const InRangeKompensation As String = "('C', 'B')"                       '' Kompensation GLZ | Überstunden 
        Public Const InRangeVerrechenbar As String = "('V', 'Y')"                       '' verrechnen | unbezahlt verrechnen
        Public Const Verrechnen As String = "V"
        Public Const Produktiv As String = "P"
        Public Const Intern As String = "I"
        Public Const Fehlzeit As String = "F"
        Public Const Urlaub As String = "U"
        Public Const KompensationGLZ As String = "C"
        Public Const KompensationUeberstunden As String = "B"
        Public Const GLZKorrektur As String = "K"
        Public Const GLZGutschrift As String = "G"
        Public Const UeberStdSaldoKorrektur As String = "T"
        ''' <summary>
        ''' "X" appears in none of the InRange lists in this structure.
        ''' </summary>
        Public Const Unbezahlt As String = "X"
        Public Const UnbezahltVerrechnen As String = "Y"
    End Structure

    ''' <summary>
    ''' Every letter in this structure is distinct, so one character is enough to identify an
    ''' address role. The same letters carry other meanings in TableTYP and BK, though; "E", for
    ''' example, is Tarif there and Amtsstelle here.
    ''' </summary>
    Public Structure AdrTYP
        Dim Dummy As String
        Public Const Amtsstelle As String = "E"
        Public Const Verfasser As String = "V"                '' sichtbar als "Verfasser|Melder|Kontakt 

        Public Const Anstösser As String = "A"
        Public Const Einsprecher As String = "P"
        Public Const Bauherr As String = "H"
        Public Const Eigentümer As String = "U"                '' 'Unterrock :: neu U ..(U=Suchbuchstaben Umsatz , da xxxxxx E mit Amstelle kollidiert)
        Public Const Debitor As String = "R"
        Public Const Kreditor As String = "L"
        '' unverändert beibehalten, keine Ansprache als Versanger 
        Public Const Gesellschaft As String = "G"
        Public Const Kunde As String = "K"
        Public Const Person As String = "I"
        Public Const Mandat As String = "M"
        Public Const Subjekt As String = "S"
        Public Const Sonstige As String = "C"
        Public Const Hauswart As String = "W"
        Public Const Import As String = "Z"
    End Structure

    ''' <summary>
    ''' This passes the type code with an empty table name, an empty module id and plural set to
    ''' True. As a result, branches that test only tableName (Bereich, MyInternCode) can never match
    ''' here. For example, "F" gives "Projekte", while "T" gives "Kostenträger", because that branch
    ''' has no plural form.
    ''' </summary>
    Public Shared ReadOnly Property ObjectName(ByVal objType As String) As String
        Get
            Return ObjectFriendlyName(objType, "", "", True)
        End Get
    End Property
    ''' <summary>
    ''' The label is chosen by a single ElseIf chain checked from top to bottom, so the first branch
    ''' whose test holds decides the result and no later branch is tried. Each branch sets the
    ''' singular first and overwrites it only when pSetPlural is True; branches without that second
    ''' line return the singular even when a plural is requested. If nothing matches, result keeps
    ''' its initial value.
    ''' </summary>
    Public Shared ReadOnly Property ObjectFriendlyName(ByVal objType As String, Optional ByVal tableName As String = "", Optional ByVal pModulID As String = "", Optional ByVal pSetPlural As Boolean = False) As String
        Get
            ' Every branch assigns result, and the one in the Bereich case may not, so this
            ' initial value is what comes back for unrecognised input.
            Dim result As String = ""

            ' String "=" follows the project's Option Compare setting and treats Nothing like an
            ' empty string, so a Nothing argument behaves like a missing one instead of throwing.
            ' The table name itself, "Mandant", doubles as the singular label.
            If objType = gNAME_tblAreas Or tableName = gNAME_tblAreas Then
                result = gNAME_tblMandant
                If pSetPlural Then result = "Mandanten"

            ElseIf objType = gNAME_tblAdresse Or tableName = gNAME_tblAdresse Then
                result = "Kontakt"
                If pSetPlural Then result = "Kontakte"

            ElseIf objType = gNAME_tblGwrGebäude Then
                result = "Gebäude"

                '' projekte 			
            ElseIf objType = "M" Then
                result = "Mitarbeiter"
                If pSetPlural Then result = "Mitarbeitende"

            ElseIf objType = "K" Then
                result = "Leistungsart"
                If pSetPlural Then result = "Leistungsarten"

            ElseIf objType = "Z" Then
                result = "Auftrag"
                If pSetPlural Then result = "Aufträge"

            ElseIf objType = "F" Then
                result = "Projekt"
                If pSetPlural Then result = "Projekte"

            ElseIf objType = "S" Then
                result = "Kostenstelle"
                If pSetPlural Then result = "Kostenstellen"

            ElseIf objType = "T" Then
                result = "Kostenträger"

            ElseIf objType = "KK" Then
                result = "KORE Kontierung"

            ElseIf objType = gNAME_tblSollStd Or tableName = gNAME_tblSollStd Then
                result = "Sollstunden, Parameter PZ"

            ElseIf objType = "C" Then
                result = "Klassifizierung"

            ElseIf objType = "Y" Then
                result = "Finanzkonto"
                If pSetPlural Then result = "Finanzkonten"

            ElseIf objType = "H" Then
                result = "Dokument"
                If pSetPlural Then result = "Dokumente"

            ElseIf objType = "O" Then
                result = "Auflage"
                If pSetPlural Then result = "Auflagen"

            ElseIf objType = "V" Then
                result = "Variante"
                If pSetPlural Then result = "Varianten"

            ElseIf objType = "G" Then
                result = "Spesenposition"
                If pSetPlural Then result = "Spesenpositionen"

            ElseIf objType = "E" Or objType = "D" Or objType = "B" Or objType = "N" Then
                result = "Tarifposition"
                If pSetPlural Then result = "Tarifpositionen"

            ElseIf objType = gNAME_tblVerfahren Then
                result = "Verfahren prüfen"

            ElseIf tableName = gNAME_tblBereich Then
                If pModulID = "BAKO" Then
                    ' This module returns the same label with or without pSetPlural.
                    result = "Leitverfahren"
                ElseIf pModulID = "PEKO" Then
                    result = "Registergruppe"
                    If pSetPlural Then result = "Registergruppen"
                ElseIf pModulID = "PROJ" Then
                    result = "Projektart"
                    If pSetPlural Then result = "Projektarten"
                ElseIf pModulID = "RAPP" Then
                    result = "Geschäftsbereich"
                    If pSetPlural Then result = "Geschäftsbereiche"
                End If

            ElseIf objType = gNAME_tblKeyPlan Or tableName = gNAME_tblKeyPlan Then
                result = "Schliessplan"
                If pSetPlural Then result = "Schliesspläne"

            ElseIf objType = gNAME_tblKeyPlanGebRel Or tableName = gNAME_tblKeyPlanGebRel Then
                result = "Gebäude-Schliessplan-Relation"

            ElseIf objType = gNAME_tblKeyNr Or tableName = gNAME_tblKeyNr Then
                result = "Schlüssel"

            ElseIf objType = gNAME_tblKeyInhaber Or tableName = gNAME_tblKeyInhaber Then
                result = "Schlüsselabgabe"
                If pSetPlural Then result = "Schlüsselabgaben"

            ElseIf objType = gNAME_tblLand Or tableName = gNAME_tblLand Then
                result = "Land"
                If pSetPlural Then result = "Länder"

            ElseIf objType = gNAME_tblKanton Or tableName = gNAME_tblKanton Then
                result = "Kanton"
                If pSetPlural Then result = "Kantone"

            ElseIf objType = gNAME_tblGemeinde1 Or tableName = gNAME_tblGemeinde1 Then
                result = "Gemeinde"
                If pSetPlural Then result = "Gemeinden"

            ElseIf objType = gName_tblPlz Or tableName = gName_tblPlz Then
                result = "Postleitzahl"
                If pSetPlural Then result = "Postleitzahlen"

            ElseIf objType = gNAME_tblsh_v_branche Or tableName = gNAME_tblsh_v_branche Then
                result = "Branche"
                If pSetPlural Then result = "Branchen"
            ElseIf objType = gNAME_tblsh_v_beruf Or tableName = gNAME_tblsh_v_beruf Then
                result = "Beruf"
                If pSetPlural Then result = "Berufe"
            ElseIf objType = gNAME_tblsh_v_sozialleistungstraeger Or tableName = gNAME_tblsh_v_sozialleistungstraeger Then
                result = "Sozialleistungsträger"

            ElseIf objType = "AUFZUGKAT" Then
                result = "Aufzugsanlage"
                If pSetPlural Then result = "Aufzugsanlagen"

            ElseIf objType = "HEIZUNGKAT" Then
                result = "Feuerungsanlage"
                If pSetPlural Then result = "Feuerungsanlagen"

            ElseIf objType = "GEBMERKMALE" Or objType = "GEBMERKMALE1" Or objType = "GEBMERKMALE2" _
                Or objType = "GEBMERKMALE3" Then
                result = "Merkmalsgruppe"
                If pSetPlural Then result = "Merkmalsgruppen"

            ElseIf objType = "GEBBEREICH" Then
                result = "Objektklasse"
                If pSetPlural Then result = "Objektklassen"

            ElseIf objType = "GEBKLASSE" Then
                result = "Gebäudeklasse HRM"
                If pSetPlural Then result = "Gebäudeklassen HRM"

            ElseIf objType = "ABWCODE" Then
                result = "Abwesenheit"
                If pSetPlural Then result = "Abwesenheiten"

            ElseIf objType = "ADRART" Then
                result = "Kontaktgruppe"
                If pSetPlural Then result = "Kontaktgruppen"

            ElseIf objType = "REFERENZ" Then
                result = "Netzwerk"
                If pSetPlural Then result = "Kontaktreferenzen"

            ElseIf objType = "RESSTXT" Then
                result = "Textkonserve Mail"
                If pSetPlural Then result = "Textkonserven Mail"

            ElseIf objType = "VERTEILER" Then
                result = "Verteilerliste, Personenrolle"
                If pSetPlural Then result = "Personenrollen"

            ElseIf objType = "PROPAGANDIST" Then
                result = "Propagandist"
                If pSetPlural Then result = "Propagandisten"

            ElseIf objType = "BUCHTXT" Then
                result = "Buchungstext"
                If pSetPlural Then result = "Buchungstexte"

            ElseIf objType = "KTOGRUPPE" Then
                result = "Kontogruppe"
                If pSetPlural Then result = "Kontogruppen"

            ElseIf objType = "MITARBEITERKAT" Then
                result = "Mitarbeitergruppe"
                If pSetPlural Then result = "Mitarbeitergruppen"

            ElseIf objType = "STDPLAN" Then
                result = "Stundenplan"
                If pSetPlural Then result = "Stundenpläne"

            ElseIf objType = "KTOKLASSE" Then
                result = "Zeitgruppe"
                If pSetPlural Then result = "Zeitgruppen"

            ElseIf objType = "ROLLE" Then
                result = "Anwendergruppe"
                If pSetPlural Then result = "Anwendergruppen"

            ElseIf objType = "BUCHJ" Then
                result = "Buchungsjahr"
                If pSetPlural Then result = "Buchungsjahre"

            ElseIf objType = "KALENDER" Then
                result = "Betriebskalender"

            ElseIf objType = "ORGANKLASSE" Then
                result = "Organklassifizierung"
                If pSetPlural Then result = "Organklassifizierungen"

            ElseIf objType = "GRDBUCHNR" Then
                result = "Grundbuchkreis"
                If pSetPlural Then result = "Grundbuchkreise"

            ElseIf objType = "PARZART" Then
                result = "Grundstücksart"
                If pSetPlural Then result = "Grundstücksarten"

            ElseIf objType = "GRUZONE" Then
                result = "Bauzone"
                If pSetPlural Then result = "Bauzonen"

            ElseIf objType = "REGPLAN" Then
                result = "Registraturplan"

            ElseIf objType = "BUCHTYP" Then
                result = "Buchungsbereich"
                If pSetPlural Then result = "Buchungsbereiche"

            ElseIf objType = "KTOBEREICH" Then
                result = "Kontobereich"
                If pSetPlural Then result = "Kontobereiche"

            ElseIf objType = "KTOCODE" Then
                result = "Kontostellung"
                If pSetPlural Then result = "Kontostellungen"

            ElseIf objType = "KTOZUORD" Then
                result = "Kontozuordnung"
                If pSetPlural Then result = "Kontozuordnungen"

            ElseIf objType = "TAXID" Then
                result = "Mehrwertsteuergruppe"
                If pSetPlural Then result = "Mehrwertsteuergruppen"

            ElseIf objType = "ME" Then
                result = "Mengeneinheit"
                If pSetPlural Then result = "Mengeneinheiten"

            ElseIf objType = "KTOKREIS" Then
                result = "Rechnungskreis"
                If pSetPlural Then result = "Rechnungskreise"

            ElseIf objType = "VART" Then
                result = "Verrechnung"
                If pSetPlural Then result = "Verrechnungen"

            ElseIf objType = "VBASIS" Then
                result = "Verrechnungsbasis"
                If pSetPlural Then result = "Verrechnungsbasen"

            ElseIf objType = "WE" Then
                result = "Währungseinheit"
                If pSetPlural Then result = "Währungseinheiten"

            ElseIf objType = "ASTATUS" Then
                ' Singular and plural are the same text.
                result = "Aufenthaltsstatus"
                If pSetPlural Then result = "Aufenthaltsstatus"

            ElseIf objType = "ABRANCHE" Then
                result = "Branchencode"
                If pSetPlural Then result = "Branchencodes"

            ElseIf objType = "KONFESSION" Then
                result = "Konfession"
                If pSetPlural Then result = "Konfessionen"

            ElseIf objType = "VERWANDT" Then
                result = "Verwandtschaftsgrad"
                If pSetPlural Then result = "Verwandtschaft"

            ElseIf objType = "ZIVILSTAND" Then
                ' Zivilstand has no plural branch.
                result = "Zivilstand"

            ElseIf objType = "REGGDE" Then
                ' This gives the same text as the Bereich branch with module RAPP, so two
                ' different inputs can produce one label.
                result = "Geschäftsbereich"
                If pSetPlural Then result = "Geschäftsbereiche"

            ElseIf objType = "HSTGRUND" Then
                result = "Steuerbegründung HSt"
                If pSetPlural Then result = "Steuerbegründungen HSt"

            ElseIf objType = "HSTBEFREIUNG" Then
                result = "Steuerbefreiung HSt"
                If pSetPlural Then result = "Steuerbefreiungen HSt"

            ElseIf objType = "GGSTBEFREIUNG" Then
                result = "Steuerbefreiung GGSt"
                If pSetPlural Then result = "Steuerbefreiungen GGSt"

            ElseIf objType = "PFSTUFE" Then
                result = "Pflegestufe Heim"
                If pSetPlural Then result = "Pflegestufen Heim"

            ElseIf objType = "GRABART" Then
                result = "Grabart"
                If pSetPlural Then result = "Grabarten"

            ElseIf objType = "FRSEKTOR" Then
                result = "Friedhofsektor"
                If pSetPlural Then result = "Friedhofsektoren"

            ElseIf objType = "BESTTXT" Then
                result = "Textkonserve Bestattung"
                If pSetPlural Then result = "Textkonserven"

            ElseIf objType = "ANSTOSSPLAN" Then
                result = "Anstossplan"
                If pSetPlural Then result = "Anstösserpläne"

            ElseIf objType = "BAUAUFGABE" Then
                ' The same text serves both forms.
                result = "Aufgaben Bau"
                If pSetPlural Then result = "Aufgaben Bau"

            ElseIf objType = "GESTPLAN" Then
                result = "Gestaltungsplan"
                If pSetPlural Then result = "Gestaltungspläne"

            ElseIf objType = "HEIZENERGIE" Then
                result = "Kategorie Brennstoff"
                If pSetPlural Then result = "Kategorien Brennstoffe"

            ElseIf objType = "BFSARBEIT" Then
                result = "Art der Arbeiten"

            ElseIf objType = "INVKATEGORIE" Then
                result = "Hauptgruppe"
                If pSetPlural Then result = "Hauptgruppen"

            ElseIf objType = "INVGRUPPE" Then
                result = "Anlagegruppe"
                If pSetPlural Then result = "Anlagegruppen"

            ElseIf objType = "STANDORT" Then
                result = "Standort, Kategorie"
                If pSetPlural Then result = "Standorte, Kategorien"

            ElseIf objType = "QKARTE" Then
                result = "Cockpitkarte"
                If pSetPlural Then result = "Cockpitkarten"

            ElseIf objType = "ORGEINHEIT" Then
                result = "Organisationseinheit"
                If pSetPlural Then result = "Organisationseinheiten"

            ElseIf objType = "QINDIKATOR" Then
                result = "Q-Meldung: Indikator"
                If pSetPlural Then result = "Q-Meldung: Indikatoren"

            ElseIf objType = "QMSKONTO" Then
                result = "Q-Meldung: Kontierung"
                If pSetPlural Then result = "Q-Meldung: Kontierungen"

            ElseIf objType = "DOCREGISTER" Then
                ' This label has no plural form.
                result = "Register Handbuch"

            ElseIf objType = "DOCGRUPPE" Then
                result = "Dokumentengruppe"
                If pSetPlural Then result = "Dokumentengruppen"

            ElseIf tableName = gNAME_tblInternCode Then
                result = "Einstellung"
                If pSetPlural Then result = "Einstellungen"

            End If

            ' This is the single exit point, returning either the label chosen above or the
            ' untouched initial value.
            Return result
        End Get

    End Property
End Class
End Namespace
