' Maps a table name to the ordered list of column names that form that table's key, as a fixed
' lookup with no shared state. GetKeyFields upper-cases the given name and compares it with each
' upper-cased literal in a single Select Case, so matching ignores letter case. The first matching
' clause builds a new array and returns it. Only the Stamm and PenAdr tables also depend on the
' optional type code, which adds one trailing key column for certain codes. Any name not listed
' yields Nothing rather than an empty array, so callers must check for Nothing before using the
' result.
Option Explicit On
Option Strict On

Namespace Data

    Partial Public Class Db

        ''' <summary>
        ''' Shared and stateless, so repeated calls with the same arguments build equal arrays.
        ''' tableName must not be Nothing, because calling ToUpper on Nothing throws a
        ''' NullReferenceException. strTableTyp is read only by the Stamm and PenAdr branches. It is
        ''' compared exactly and case-sensitively, so "k" does not count as "K". When omitted it is
        ''' the empty string, which matches none of the special codes.
        ''' </summary>
        Public Shared Function GetKeyFields(tableName As String, Optional strTableTyp As String = "") As String()
            ' Starts as Nothing, and every listed Case replaces it with a newly sized array. The
            ' Case Else branch returns before this variable is used, so an unknown name never
            ' reaches the final Return with a half-built value.
            Dim strKey() As String = Nothing
            ' Both the argument and every Case literal go through the same ToUpper call, so
            ' "portal_users", "Portal_Users" and "PORTAL_USERS" all match the first clause. Select
            ' Case runs only the first clause that matches. A name listed in two clauses would
            ' always take the earlier key, so a new table must be added to exactly one Case.
            Select Case tableName.ToUpper
                Case "Portal_Users".ToUpper, "Portal_Guests".ToUpper, "Portal_Areas".ToUpper
                    ' ReDim takes the upper bound, not the length. ReDim strKey(0) makes one slot
                    ' and ReDim strKey(1) makes two. In every branch below, the ReDim number is
                    ' one less than the number of columns assigned after it.
                    ReDim strKey(0)
                    strKey(0) = "ID"
                ' A composite key: the array holds the columns in the order they are assigned
                ' here, so for Portal_Zugriff the result is {"ID", "ACCOUNT"}, with ID first.
                Case "Portal_Zugriff".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ACCOUNT"
                Case "Portal_Roles".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "RoleID"
                ' The same two column names as other join tables, but here RoleID comes before
                ' UserID. Callers get exactly this order and no sorting is applied.
                Case "Portal_UserRoles".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "RoleID"
                    strKey(1) = "UserID"
                Case "Portal_UserAccounts".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "UserID"
                    strKey(1) = "ACCOUNT"
                Case "Zugriff".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "USERID"
                    strKey(1) = "FUNKTION"
                Case "ZugriffBereich".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "USERID"
                    strKey(1) = "BEREICH"
                Case "ZugriffDokument".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "USERID"
                    strKey(1) = "DOKGRUPPE"
                ' v_plz needs ZNR as well as ID, while the other v_ lookup tables in the next
                ' clause are keyed by ID alone.
                Case "v_plz".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ZNR"
                Case "v_land".ToUpper, "v_gemeinde".ToUpper, "v_kanton".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                ' One Case can list many names separated by commas. Each of these ten tables gets
                ' the same single-column key {"ID"}, so a table with the same key shape can be
                ' added to this list instead of a new clause.
                Case "Adresse".ToUpper, "AdresseDok".ToUpper, "Org_Organe".ToUpper, "Org_Rollen".ToUpper, "Org_RolleAnsatz".ToUpper, "Portal_Handbuch".ToUpper, "Grab".ToUpper, "GrabKonzession".ToUpper, "DokVorlage".ToUpper, "DokVerteiler".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "AdrKontakt".ToUpper
                    ' ReDim strKey(2) gives three slots, filled as ID, ID2, GRUPPE, the first
                    ' three-column key in the lookup.
                    ReDim strKey(2)
                    strKey(0) = "ID"
                    strKey(1) = "ID2"
                    strKey(2) = "GRUPPE"
                Case "AdrGruppe".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ADRESSE_ID"
                Case "SollStdDt".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "DATUM"
                Case "Org_Mitglieder".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "ORGAN"
                    strKey(1) = "PERSON"
                    strKey(2) = "ROLLE"
                ' These three tables share a key where MODUL comes before ID, the reverse of
                ' MyInternCode's GRUPPE-then-ID pattern only in the name of the first column.
                Case "Bereich".ToUpper, "Mandant".ToUpper, "BuchRechnung".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "MODUL"
                    strKey(1) = "ID"
                Case "MyInternCode".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "GRUPPE"
                    strKey(1) = "ID"
                Case "Settings".ToUpper
                    ' Four columns need ReDim strKey(3). The result for "settings" is {"ANWENDER",
                    ' "REGISTER", "SUBREGISTER", "EINTRAG"}.
                    ReDim strKey(3)
                    strKey(0) = "ANWENDER"
                    strKey(1) = "REGISTER"
                    strKey(2) = "SUBREGISTER"
                    strKey(3) = "EINTRAG"
                Case "Stamm".ToUpper
                    ' Stamm is the first table whose key depends on strTableTyp.
                    ' GetKeyFields("stamm", "Z") gives {"TYP", "ID", "BEREICH"}.
                    ' GetKeyFields("Stamm") leaves strTableTyp empty and falls to the Else branch,
                    ' giving {"TYP", "ID"}. Or evaluates all three comparisons, which is harmless
                    ' here because string equality has no side effects.
                    If strTableTyp = "K" Or strTableTyp = "Z" Or strTableTyp = "C" Then
                        ReDim strKey(2)
                        strKey(0) = "TYP"
                        strKey(1) = "ID"
                        strKey(2) = "BEREICH"
                    Else
                        ' Every other type code, including the empty default and lowercase codes,
                        ' uses only TYP and ID.
                        ReDim strKey(1)
                        strKey(0) = "TYP"
                        strKey(1) = "ID"
                    End If
                Case "StammJahr".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "JAHR"
                    strKey(1) = "TYP"
                    strKey(2) = "ID"
                ' StammMonat and StammWoche share one clause, so both get the same four-column key
                ' with MONAT in third position.
                Case "StammMonat".ToUpper, "StammWoche".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "JAHR"
                    strKey(1) = "MONAT"
                    strKey(2) = "TYP"
                    strKey(3) = "ID"
                Case "ProjRessource".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "AUFTRAG"
                    strKey(1) = "BEREICH"
                    strKey(2) = "RESSOURCE"
                Case "KPunkt".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "MODUL"
                    strKey(1) = "BEREICH"
                    strKey(2) = "ID"
                Case "Prozess".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "KPunktVerteiler".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "MODUL"
                    strKey(1) = "BEREICH"
                    strKey(2) = "KPUNKT"
                    strKey(3) = "PERSON"
                Case "Verfahren".ToUpper
                    ' Verfahren has one of the widest keys in the lookup: five columns, so the
                    ' upper bound is 4.
                    ReDim strKey(4)
                    strKey(0) = "MODUL"
                    strKey(1) = "BEREICH"
                    strKey(2) = "FALLID"
                    strKey(3) = "ZNR"
                    strKey(4) = "ID"
                Case "TraktandenPos".ToUpper, "TraktandenKopf".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "Notiz".ToUpper
                    ' Five columns ending in DATUM. Of the two tables keyed on ID and ID2, only
                    ' Notiz adds a date.
                    ReDim strKey(4)
                    strKey(0) = "MODUL"
                    strKey(1) = "GRUPPE"
                    strKey(2) = "ID"
                    strKey(3) = "ID2"
                    strKey(4) = "DATUM"
                Case "Faktura".ToUpper, "Buchung".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "MODUL"
                    strKey(1) = "TYP"
                    strKey(2) = "ID"
                Case "Baurecht".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "MODUL"
                    strKey(1) = "ID"
                    strKey(2) = "ID2"
                    strKey(3) = "GRUPPE"
                ' ZeitKarte, StdZuschlag and PzStempel share the plain {"ID"} key, unlike the
                ' other time tables around them, which are keyed by RESSOURCE plus a date or ID.
                Case "ZeitKarte".ToUpper, "StdZuschlag".ToUpper, "PzStempel".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "PzTgWerte".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "RESSOURCE"
                    strKey(1) = "DATUM"
                Case "PzMtWerte".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "RESSOURCE"
                    strKey(1) = "DATUM"
                    strKey(2) = "BUCHCODE"
                Case "Stunden".ToUpper, "StdZugriff".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "RESSOURCE"
                    strKey(1) = "ID"
                Case "SollStd".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "JAHR"
                Case "Sollzeit".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "JAHR"
                    strKey(1) = "ZEITGRUPPE"
                    strKey(2) = "RESSOURCE"
                Case "StdSatz".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "JAHR"
                    strKey(1) = "RESSOURCE"
                    strKey(2) = "BEREICH"
                    strKey(3) = "AUFTRAG"
                Case "StdJahresWerte".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "RESSOURCE"
                    strKey(1) = "JAHR"
                    strKey(2) = "BUCHCODE"
                ' StdMonatsWerte extends the StdJahresWerte key by inserting MONAT between JAHR
                ' and BUCHCODE, giving four columns instead of three.
                Case "StdMonatsWerte".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "RESSOURCE"
                    strKey(1) = "JAHR"
                    strKey(2) = "MONAT"
                    strKey(3) = "BUCHCODE"
                Case "Parzelle".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "Anstoss".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ID2"
                Case "Besitzer".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "ID"
                    strKey(1) = "ID2"
                    strKey(2) = "GULTIGBIS"
                Case "ParzRechte".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "PARZELLE_ID"
                    strKey(1) = "UEBER_ID"
                    strKey(2) = "UNTER_ID"
                    strKey(3) = "ADRESSE_ID"
                ' The literal contains a non-ASCII letter. Because both sides go through the same
                ' ToUpper, a caller must pass the same letter in either case to match; a spelling
                ' with "ae" instead falls through to Case Else and returns Nothing.
                Case "ParzGebäude".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "GEBNR"
                Case "ParzMutation".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "PARZNEU"
                Case "PenKopf".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ZNR"
                Case "PenPos".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "FOLGE"
                Case "PenRecht".ToUpper, "PenPosFolge".ToUpper, "PenDok".ToUpper, "PenStatus".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "PenAdr".ToUpper
                    ' The default PenAdr key has four columns, so the upper bound starts at 3.
                    ReDim strKey(3)
                    ' For type code "U" the array is re-created with five slots. No Preserve is
                    ' needed because nothing has been stored yet.
                    If strTableTyp = "U" Then ReDim strKey(4)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "ID"
                    strKey(3) = "TYP"
                    ' With "U" the result is {"FALLID", "ZNR", "ID", "TYP", "PARZNR"}; with any
                    ' other code it stops after TYP. PenVern below always has the five-column
                    ' form.
                    If strTableTyp = "U" Then strKey(4) = "PARZNR"
                Case "PenAufl".ToUpper, "PenParz".ToUpper, "PenEins".ToUpper, "PenAufgabe".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "ID"
                Case "PenVern".ToUpper
                    ReDim strKey(4)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "ID"
                    strKey(3) = "TYP"
                    strKey(4) = "PARZNR"
                Case "PenParzGeb".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "PARZNR"
                    strKey(3) = "GEBID"
                Case "BauPRO".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                ' Keyed by EPROID, not ID. BauUnbinded later combines the same EPROID column with
                ' GEBID.
                Case "GwrProject".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "EPROID"
                Case "BauBuilding".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "GEBID"
                Case "BauBuildEnt".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "EINGID"
                Case "BauDwelling".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "FALLID"
                    strKey(1) = "ZNR"
                    strKey(2) = "WHGID"
                Case "BauEST".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "BSNR"
                    strKey(1) = "JAHR"
                ' These seven tables and Wohnung, in its own clause just after, all produce
                ' {"ID"}.
                Case "Gebaeude".ToUpper, "GebKataster".ToUpper, "GebEingang".ToUpper, "Strasse".ToUpper, "GwrZuweisung".ToUpper, "Objekt".ToUpper, "BauJournal".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "Wohnung".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "BauUnbinded".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "EPROID"
                    strKey(1) = "GEBID"
                ' The literal is already upper case, so ToUpper leaves it unchanged. A caller's
                ' "headerpen" still matches because the argument is upper-cased too.
                Case "HEADERPEN".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "BEREICH"
                Case "PendenzTagebuch".ToUpper, "PendenzStatus".ToUpper, "PendenzDok".ToUpper, "PendenzPosFolge".ToUpper, "PendenzRecht".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                ' Pendenz and Akte share BEREICH, ID, ZNR. The related Pendenz* detail tables
                ' below instead name the case column FALLID.
                Case "Pendenz".ToUpper, "Akte".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "BEREICH"
                    strKey(1) = "ID"
                    strKey(2) = "ZNR"
                Case "PendenzJahr".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "JAHR"
                Case "PendenzPos".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "FOLGE"
                Case "PendenzParz".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "ID"
                Case "PendenzParzMut".ToUpper
                    ReDim strKey(4)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "ID"
                    strKey(4) = "ID2"
                Case "PendenzAdr".ToUpper
                    ReDim strKey(4)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "ID"
                    strKey(4) = "TYP"
                Case "PendenzAdrParz".ToUpper
                    ' PendenzAdrParz and PendenzVern have the longest keys here: six columns with
                    ' upper bound 5.
                    ReDim strKey(5)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "ID"
                    strKey(4) = "ID2"
                    strKey(5) = "TYP"
                Case "PendenzSteuer".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "JAHR"
                Case "PendenzVern".ToUpper
                    ReDim strKey(5)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"
                    strKey(3) = "ID"
                    strKey(4) = "TYP"
                    strKey(5) = "PARZNR"
                Case "PendenzPflege".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "PendenzPflegeStufen".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ADRESSE_ID"
                    strKey(1) = "STUFE"
                Case "AkteJour".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "JOURNR"
                Case "AkteFlow".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "ID"
                    strKey(1) = "BEREICH"
                    strKey(2) = "FOLGE"

                ' The sh_ tables start here. Most are keyed by ID alone or ID plus one more
                ' column.
                Case "sh_v_branche".ToUpper, "sh_v_sozialleistungstraeger".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "sh_v_beruf".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "GESCHLECHT"
                Case "sh_Dossier".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "sh_FibuImport".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "sh_Personen".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "ADRESSID"
                ' Four columns: ID and ADRESSID, then GRUPPE and EINKOMMEN_ID.
                Case "sh_Einkommen".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "ID"
                    strKey(1) = "ADRESSID"
                    strKey(2) = "GRUPPE"
                    strKey(3) = "EINKOMMEN_ID"
                Case "sh_Bedarf".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "ID"
                    strKey(1) = "GRUPPE"
                    strKey(2) = "BEDARFSART_ID"
                Case "sh_Massnahme".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "MASSNAHME_ID"

                Case "InventarDok".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                ' The four inventory tables in this clause share the two-column key AREAID, ID.
                ' Inventar and InventarWert below extend it with ZNR and then JAHR.
                Case "InventarKlasse".ToUpper, "InventarBuch".ToUpper, "InventarBuchHistory".ToUpper, "InventarHist".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "AREAID"
                    strKey(1) = "ID"
                Case "Inventar".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "AREAID"
                    strKey(1) = "ID"
                    strKey(2) = "ZNR"
                Case "InventarWert".ToUpper
                    ReDim strKey(3)
                    strKey(0) = "AREAID"
                    strKey(1) = "ID"
                    strKey(2) = "ZNR"
                    strKey(3) = "JAHR"
                Case "FibuBuchung".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "AREAID"
                    strKey(1) = "ID"
                Case "KeyPlan".ToUpper, "KeyPlanGebRel".ToUpper, "KeyNr".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "KeyInhaber".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "KEYID"
                    strKey(1) = "PERSON"
                    '==================================================
                    '=== QMS
                    '==================================================
                Case "Inkasso".ToUpper, "InkassoPos".ToUpper
                    ' Inkasso and InventarPos share the plain {"ID"} key, as do the Meldung and
                    ' Jumbo groups that follow.
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "Meldung".ToUpper, "MeldungIdee".ToUpper, "QmsPendenz".ToUpper, "cfCockpitData".ToUpper, "cfCockpitZeile".ToUpper, "cfBenchmarkStd".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "Jumbo".ToUpper, "Sitzungen".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                Case "SitzTeilnehmer".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "PERSON"
                Case "SitzZugriff".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ORGAN"
                    strKey(1) = "USERID"
                ' Two different tables share the {"ID", "RESSOURCE"} key in this one clause.
                Case "JumboZugriff".ToUpper, "QmsPenZugriff".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "ID"
                    strKey(1) = "RESSOURCE"
                Case "JumboBereich".ToUpper
                    ReDim strKey(1)
                    strKey(0) = "BEREICH"
                    strKey(1) = "RESSOURCE"

                ' Same three-column shape as Pendenz, but the middle column is FALLID rather than
                ' ID: {"BEREICH", "FALLID", "ZNR"}.
                Case "Portal_Akten".ToUpper
                    ReDim strKey(2)
                    strKey(0) = "BEREICH"
                    strKey(1) = "FALLID"
                    strKey(2) = "ZNR"

                Case "Portal_Actions".ToUpper
                    ReDim strKey(0)
                    strKey(0) = "ID"
                ' Unknown names return Nothing, not an empty array. Reading Length or indexing the
                ' result without a Nothing check throws a NullReferenceException. Every listed
                ' table has at least one key column, so a non-Nothing result is never empty.
                Case Else
                    Return Nothing
            End Select
            ' ReDim allocates a new array on each call, so a caller that changes the returned
            ' array does not affect what later calls return.
            Return strKey
        End Function

    End Class

End Namespace
