' Synchronises person addresses and land-parcel owner links from an external database
' (m_ConnectGemoWin) into the target database (m_ConnectGecko). Start validates both connection
' strings, loads the BAKO group parameters, then runs an address pass and an owner pass. In the
' address pass, UpdateAdressen reads rows from VwGmxSSTE_IF and writes each one through
' SaveRecordAdresse. In the owner pass, UpdateEigentümerSingle runs for a given parcel list, or
' UpdateEigentümerAll runs it for every parcel in VwGmx_OBJ. The constructor used sets which
' passes run and their scope, and Start must run first because it fills the connection and
' parameter fields the other methods read.
Imports gecko.lib.Runtime
Imports gecko.lib.Data

Namespace Umsystem
Public Class GemoWin


    ''' <summary>
    ''' Batch mode turns on both passes without a filter, and Start reads the target connection
    ''' string from the INI file instead of taking it from the caller.
    ''' </summary>
    Sub New()
        m_IsBatchJob = True
        m_UpdateAdressen = True
        m_UpdateEigentümer = True
    End Sub
    ''' <summary>
    ''' Only the owner pass runs in this mode, limited to the given parcel IDs, because m_IsBatchJob
    ''' and m_UpdateAdressen stay False; the target connection is used as passed.
    ''' </summary>
    Sub New(ByVal listOfParzellenIDs As List(Of String), ByVal boolUpdateEigentümer As Boolean, ByVal connectStringGecko As String)
        m_UpdateEigentümer = True
        m_ArrayParzelleID = listOfParzellenIDs
        m_ConnectGecko = connectStringGecko
    End Sub

    ''' <summary>
    ''' Only the address pass runs here, limited to the addresses of one case; Start turns the
    ''' module, case and area IDs into an ID range through Import.SetRangeAdressID.
    ''' </summary>
    Sub New(ByVal modulID As String, ByVal fallID As String, ByVal bereichID As String, ByVal connectStringGecko As String)
        m_UpdateAdressen = True
        m_strModulID = modulID
        m_strFallID = fallID
        m_strFallBereichID = bereichID
        m_ConnectGecko = connectStringGecko
    End Sub
    ''' <summary>
    ''' Only the address pass runs here, for one external person number; GetSqlAdresse then filters
    ''' on PersNr and UpdateAdressen skips the delivery-address lookup.
    ''' </summary>
    Sub New(ByVal subjektID As String, ByVal connectStringGecko As String)
        m_strSubjektID = subjektID
        m_UpdateAdressen = True
        m_ConnectGecko = connectStringGecko
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, otherwise the first error message; a later step does not
    ''' run once an earlier one has failed.
    ''' </summary>
    Public Function Start(ByVal configFileGecko As String) As String
        Dim s As String = ""
        Dim dt As DataTable
        Dim sql As String

        ' Only batch mode reads the target connection from the INI file; the other constructors
        ' already set m_ConnectGecko.
        If m_IsBatchJob Then
            m_ConnectGecko = Umgebung.GetPrivateINIString("SYSTEM", "pConnect", "", configFileGecko)
            If m_ConnectGecko.Length = 0 Then
                Return "Connection to gecko DB not defined."
            End If
            s = Db.CheckConnectString(m_ConnectGecko)
            If s.Length <> 0 Then
                Return s
            End If
        End If

        ' The source connection always comes from the INI section [BAKO] key pConnectExtData,
        ' whatever the mode.
        m_ConnectGemoWin = Umgebung.GetPrivateINIString("BAKO", "pConnectExtData", "", configFileGecko)
        If m_ConnectGemoWin.Length = 0 Then
            Return "Konfiguration [BAKO] pConnectExtData->Connection not defined."
        End If
        s = Db.CheckConnectString(m_ConnectGemoWin)
        If s.Length <> 0 Then
            Return s
        End If

        ' Must be loaded before either pass, because BakoParzelleIdExtend decides whether parcel
        ' IDs combine a parcel number with a Grundbuch-Kreis number.
        m_geckoParamsBako = New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.BAKO, m_ConnectGecko, False)

        ' SetRangeAdressID leaves its result in shared fields of Import, so they can only be
        ' copied after the call; an empty range later means GetSqlAdresse adds no ID filter.
        If m_UpdateAdressen And m_strFallID.Length <> 0 Then
            Import.SetRangeAdressID(m_strModulID, m_strFallID, m_strFallBereichID, m_ConnectGecko)
            m_InRangeSubjektID = Import.m_InRangeSubjektID
            m_InRangeAdressID = Import.m_InRangeAdressID
        End If

        If m_IsBatchJob Or m_UpdateAdressen Then
            ' An empty address type makes GetSqlAdresse select the MAIN rows.
            sql = GetSqlAdresse(m_InRangeSubjektID, "")
            dt = Db.GetDataTable(sql, m_ConnectGemoWin, Db.ConnectionType.Missing)
            If dt Is Nothing Then
                s = "Verbindung GemoWin View VwGmxSSTE_IF fehlgeschlagen."
                ' Jumps to the shared return, so the owner pass is skipped once the address pass
                ' fails.
                GoTo lExit
            End If

            s = UpdateAdressen(dt)
            If s.Length <> 0 Then
                GoTo lExit
            End If

        End If

        If m_IsBatchJob Or m_UpdateEigentümer Then

            ' A parcel list limits the pass to those parcels; without one, every parcel in the
            ' source view is processed.
            If m_UpdateEigentümer And Not m_ArrayParzelleID Is Nothing Then
                'Update only selected Parzellen
                Dim parzID As String
                Dim grundbuchKreisNr As String

                For i As Integer = 0 To m_ArrayParzelleID.Count - 1
                    parzID = Check.IsVar(m_ArrayParzelleID(i))
                    grundbuchKreisNr = ""
                    ' With extended IDs, a stored parcel ID is split back into number and Kreis
                    ' for the source query; for example, parts 123 and 0 give parzID "123" and an
                    ' empty Kreis, so no Kreis filter is added. If the split reports an error, the
                    ' raw ID is used with an empty Kreis.
                    If m_geckoParamsBako.BakoParzelleIdExtend Then
                        Dim myConfigID As New Karteien.Parzelle.ConfigID
                        Dim result As Karteien.Parzelle.ConfigID.Parts = myConfigID.Split(parzID, m_geckoParamsBako)
                        If Not result.HasError Then
                            parzID = result.ParzelleNr.ToString
                            grundbuchKreisNr = result.ParzelleKreisNr.ToString
                            If grundbuchKreisNr = "0" Then
                                grundbuchKreisNr = ""
                            End If
                        End If
                    End If
                    ' The loop stops at the first parcel that returns an error, and that message
                    ' becomes Start's result.
                    s = UpdateEigentümerSingle(parzID, grundbuchKreisNr)
                    If s.Length <> 0 Then
                        Exit For
                    End If
                Next

            Else
                'Update all
                s = UpdateEigentümerAll()
                If s.Length = 0 Then
                    ' Go to next step
                End If
            End If

        End If

' Common exit for the address-pass failures; s holds the message or is empty.
lExit:
        Return s
    End Function
#Region "Grundeigentümer"

    Private m_IsBatchJob As Boolean = False
    Private m_ConnectGecko As String = ""
    Private m_ConnectGemoWin As String = ""
    ''' <summary>
    ''' User ID passed to every Save call on addresses, parcels and owner links.
    ''' </summary>
    Private m_BenutzerID As String = "IMPORT"
    Private m_geckoParamsBako As Karteien.Mandant.CurrentParameter
    Private m_UpdateAdressen As Boolean = False
    Private m_strModulID As String = ""
    Private m_strFallID As String = ""
    Private m_strFallBereichID As String = ""
    ''' <summary>
    ''' Holds a ready SQL IN-list, such as "('a', 'b')", that GetSqlAdresse inserts verbatim after
    ''' "IN".
    ''' </summary>
    Private m_InRangeSubjektID As String = ""
    Private m_InRangeAdressID As String = ""
    Private m_strSubjektID As String = ""
    Private m_UpdateEigentümer As Boolean = False
    Private m_ArrayParzelleID As List(Of String)
    Private m_KatasterNr As String = ""
    Private m_KatasterBereich As String = ""
    Private m_InRangeObjektTYP As String = "('Grundstück', 'Parzelle', 'Miteigentumsparzelle', 'Stockwerkeigentum', 'Baurechtsparzelle')"
    ''' <summary>
    ''' SQL IN-list of object types that both VwGmx_OBJ queries filter on; unlike the list above it
    ''' also includes 'Wohnung'.
    ''' </summary>
    Private m_InRangeObjektTYP_New As String = "('Grundstück', 'Parzelle', 'Miteigentumsparzelle', 'Stockwerkeigentum', 'Baurechtsparzelle', 'Wohnung')"

    ' ============== Sql-Funktionen Anfang ==========================================================='

    'Anmerkung: 'Grundstück', 'Parzelle', 'Miteigentumsparzelle', 'Stockwerkeigentum', 'Baurechtsparzelle' kommt aus GemoWin in KatasterNr gecko.
    'nur die 'Wohnungen' erhalten eine ID in der Form Objekt_BFS_Nr und OBjekt_Objekt_Nr als BauteilID (z.B. 07058.1000, 07058.1002)

    Private Function GetSqlAdresse(ByVal rangeSubjektID As String, ByVal adressArt As String) As String
        ' The column aliases are the names that UpdateAdressen and SaveRecordAdresse read back,
        ' e.g. Vorname becomes RUFNAME, Postfach becomes ZUSATZ2 and Sex_CD becomes PersonenArt;
        ' renaming an alias breaks those lookups.
        Dim strViews(0) As String

        strViews(0) = "VwGmxSSTE_IF"

        Dim sql As String = "SELECT "
        sql &= strViews(0) & ".KurzBEZ As BEZ, "
        sql &= strViews(0) & ".Name, "
        sql &= strViews(0) & ".Vorname As RUFNAME, "
        sql &= strViews(0) & ".Vornamen, "
        sql &= strViews(0) & ".IF_Allianzname, "
        sql &= strViews(0) & ".Anrede, "
        sql &= strViews(0) & ".Titel, "
        sql &= strViews(0) & ".Zusatz1, "
        sql &= strViews(0) & ".Postfach As Zusatz2, "
        sql &= strViews(0) & ".Tel1 As TEL, "
        sql &= strViews(0) & ".Fax1 As FAX, "
        sql &= strViews(0) & ".EMail, "
        sql &= strViews(0) & ".AHV, "
        sql &= strViews(0) & ".GEBDAT As GebDatum, "
        sql &= strViews(0) & ".Strasse, "
        sql &= strViews(0) & ".HausNr, "
        sql &= strViews(0) & ".HausNrZusatz, "
        sql &= strViews(0) & ".Plz As PLZ, "
        sql &= strViews(0) & ".Ort As ORT, "
        sql &= strViews(0) & ".PersNr As AdrNrExtern, "
        sql &= strViews(0) & ".TbAdrPerson_ID_Adr As AdrIDZustellung, "
        sql &= strViews(0) & ".Sex_CD As PersonenArt, "
        sql &= strViews(0) & ".Tod"

        sql &= " FROM " & strViews(0)
        ' A non-zero length counts as True, so any given type replaces the MAIN default.
        If adressArt.Length Then
            sql &= " WHERE " & strViews(0) & ".Adressart='" & adressArt & "'"
        Else
            sql &= " WHERE " & strViews(0) & ".Adressart='MAIN'"
        End If

        ' A single subject ID takes precedence over the range and is quoted with doubled
        ' apostrophes; the range is inserted as-is, so callers must pass a complete parenthesised
        ' list.
        If m_strSubjektID.Length Then
            sql &= " And " & strViews(0) & ".PersNr='" & m_strSubjektID.Replace("'", "''") & "'"
        ElseIf rangeSubjektID.Length Then
            sql &= " And " & strViews(0) & ".TbEwkPers_ID IN " & rangeSubjektID
        End If

        ' Sorting by the family-head ID keeps the members of one household next to each other.
        sql &= " ORDER BY " & strViews(0) & ".TbEwkPers_ID_FamVor"
        Return sql
    End Function

    ''' <summary>
    ''' GROUP BY collapses the many owner rows of one parcel into one row per Kreis and parcel
    ''' number, so UpdateEigentümerAll processes each parcel once.
    ''' </summary>
    Private Function GetSqlParzellen() As String
        Dim strViews(0) As String

        strViews(0) = "VwGmx_OBJ"

        Dim sql As String = "SELECT "
        sql &= strViews(0) & ".Parzellen_Nr As ParzellenNr, "
        sql &= strViews(0) & ".Grundbuchkreis As ParzNrZusatz"

        sql &= " FROM " & strViews(0) & " WHERE " & strViews(0) & ".Objekt_Typ In " & m_InRangeObjektTYP_New
        sql &= " GROUP BY " & strViews(0) & ".Grundbuchkreis, " & strViews(0) & ".Parzellen_Nr"
        sql &= " ORDER BY " & strViews(0) & ".Grundbuchkreis, " & strViews(0) & ".Parzellen_Nr"
        Return sql
    End Function

    ''' <summary>
    ''' Returns one row per owner and object of the parcel; the Kreis filter is added only when a
    ''' Kreis number is given, so without one, equal parcel numbers from every Kreis match.
    ''' </summary>
    Private Function GetSqlGrundeigentümer(ByVal pKatasterNr As String, ByVal pGrundbuchKreisNr As String) As String
        Dim strViews(0) As String

        strViews(0) = "VwGmx_OBJ"

        Dim sql As String = "SELECT "
        sql &= strViews(0) & ".Parzellen_Nr As ParzellenNr, "
        sql &= strViews(0) & ".Grundbuchkreis As ParzNrZusatz, "
        sql &= strViews(0) & ".Objekt_Strasse, "
        sql &= strViews(0) & ".Objekt_HausNr, "
        sql &= strViews(0) & ".Person_ID As SubjektID, "
        sql &= strViews(0) & ".Anteil As EigentumQuote, "
        sql &= strViews(0) & ".Objekt_Gueltig_ab As EigentumAB, "
        sql &= strViews(0) & ".Objekt_Gueltig_bis As EigentumBIS, "
        sql &= strViews(0) & ".Objekt_Art As EigentumsArt, "
        sql &= strViews(0) & ".Objekt_Typ, "
        sql &= strViews(0) & ".Name, "
        sql &= strViews(0) & ".Vorname As RUFNAME, "
        sql &= strViews(0) & ".Anrede, "
        sql &= strViews(0) & ".Strasse, "
        sql &= strViews(0) & ".Hausnr, "
        sql &= strViews(0) & ".PLZ, "
        sql &= strViews(0) & ".ORT, "
        sql &= strViews(0) & ".Person_Gueltig_bis"

        sql &= " FROM " & strViews(0) & " WHERE " & strViews(0) & ".Objekt_Typ In " & m_InRangeObjektTYP_New
        sql &= " AND " & strViews(0) & ".Parzellen_Nr='" & pKatasterNr.Replace("'", "''") & "'"
        If pGrundbuchKreisNr.Length Then
            sql &= " AND " & strViews(0) & ".Grundbuchkreis='" & pGrundbuchKreisNr.Replace("'", "''") & "'"
        End If
        Return sql
    End Function

    ' ============== Sql-Funktionen Ende ==========================================================='

    ' =========================== Adressaktualisierung Anfang ======================================

    Private Function UpdateAdressen(ByVal dt As DataTable) As String
        ' The first failed save ends the whole pass, and rows after it are not imported.
        For Each dr As DataRow In dt.Rows
            Dim dr1 As DataRow
            Dim AdrNrExtern As String = Check.IsVar(dr("AdrNrExtern"))
            ' Rows without a person number or without a short name (BEZ) never reach the save,
            ' matching the German notes below.
            If AdrNrExtern.Length = 0 Or Check.IsVar(dr("BEZ")).Length = 0 Then
                'Ohne AdressNr überspringen (Eigentümer ohne Kopfzeile)
                'Ohne BEZ überspringen (Gemeinschaft ohne Person)
                Continue For
            End If
            Dim Tod As String = Check.IsVar(dr("Tod"))
            ' A Tod value of "1" skips the person entirely, so deceased persons are neither
            ' created nor updated.
            If Tod = "1" Then
                Continue For
            End If
            ' Birth date and AHV number are kept from the main row because they are copied onto
            ' the delivery-address row below.
            Dim GebDatum As String = Check.IsVar(dr("GebDatum"))
            Dim AHV As String = Check.IsVar(dr("AHV"))

            dr1 = dr
            ' If AdrIDZustellung is set, that person's MAIN row is looked up; otherwise the
            ' person's own row of type ZUST. Both lookups go through GetSqlAdresse's TbEwkPers_ID
            ' filter.
            If m_strSubjektID.Length = 0 Then
                'Nicht bei einer Einzelsuche
                Dim sqlAdresse As String = String.Empty
                Dim adrInRange As String
                Dim adrIDZustellung As String = Check.IsVar(dr("AdrIDZustellung"))
                If adrIDZustellung.Length Then
                    adrInRange = "('" & adrIDZustellung.Replace("'", "''") & "')"
                    sqlAdresse = GetSqlAdresse(adrInRange, String.Empty)
                Else
                    adrInRange = "('" & AdrNrExtern.Replace("'", "''") & "')"
                    sqlAdresse = GetSqlAdresse(adrInRange, "ZUST")
                End If

                If sqlAdresse.Length Then
                    Dim dt1 As DataTable = Db.GetDataTable(sqlAdresse, m_ConnectGemoWin, Db.ConnectionType.Missing)
                    ' The delivery row is used only when exactly one row comes back. It is then
                    ' saved under the main person's number, so for main person "500" with delivery
                    ' ID "77", the record keyed "500" gets the name and street of row "77". Errors
                    ' while setting these columns are ignored.
                    If Not dt1 Is Nothing AndAlso dt1.Rows.Count = 1 Then
                        Try
                            dr1 = dt1.Rows(0)
                            dr1("AdrNrExtern") = AdrNrExtern
                            If GebDatum.Length Then dr1("GebDatum") = GebDatum
                            dr1("AHV") = AHV
                        Catch
                        End Try
                    End If
                End If
            End If

            ' Passing False marks an address-pass save, so an existing record is overwritten with
            ' the row's data.
            Dim resultAdr As Import.resultAdrSave = SaveRecordAdresse(AdrNrExtern, False, dr1)
            If resultAdr.ErrMsg.Length Then
                Return resultAdr.ErrMsg
            End If

        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Finds the target address by its external number: exactly one match means update, more than
    ''' one returns an error without saving, and none creates a record with a new ID.
    ''' </summary>
    Private Function SaveRecordAdresse(ByVal vAdressNrExtern As String, ByVal isEigentümer As Boolean, ByVal dr As DataRow) As Import.resultAdrSave
        Dim AdressID As String = ""
        Dim newAdress As Boolean = False
        Dim adrItem As New Karteien.Adresse.Item
        Dim FullName As String
        ' All result fields are reset so callers can test ErrMsg.Length and read AdressID on every
        ' path.
        Dim result As Import.resultAdrSave = Nothing
        result.HasError = False
        result.ErrMsg = ""
        result.AdressID = ""

        FullName = "Adresse.ADRNREXT='" & vAdressNrExtern.Replace("'", "''") & "'"
        Dim adrItms As New Karteien.Adresse.Items
        adrItms.Read(FullName, "", m_ConnectGecko, Nothing)

        Select Case adrItms.List.Count
            Case 1
                'Update:
                adrItem = adrItms.List(0)
                AdressID = adrItem.ID
                result.AdressID = AdressID
                newAdress = False
            Case Is > 1
                'Error:
                result.ErrMsg = "Subjekt " & vAdressNrExtern & " doppelt vorhanden."
                Return result
            Case Else
                'New:
                AdressID = Db.GetNewID
                newAdress = True
        End Select

        ' An owner save never overwrites an existing address; it only hands back the found ID for
        ' the owner link, and only unknown owners are created from the owner-view data.
        If isEigentümer And Not newAdress Then
            Return result
        End If

        adrItem.ID = AdressID
        adrItem.AdressNrFremd = vAdressNrExtern

        Dim Nachname As String = Check.IsVar(dr("NAME"))
        Dim Rufname As String = Check.IsVar(dr("RUFNAME"))

        ' In the address pass a non-empty alliance name replaces the surname for the search term
        ' and the name fields.
        If Not isEigentümer Then
            Dim allianzname As String = Check.IsVar(dr("IF_Allianzname"))
            If allianzname.Length Then Nachname = allianzname
        End If

        ' Surname X and first name Y give the search term "X Y", while FullName below becomes "Y
        ' X".
        Dim vollName As String = Nachname
        If Rufname.Length Then vollName = Nachname & " " & Rufname

        Dim bezPerson As Boolean = False
        Dim titel As String = ""
        Dim geschlechtID As String = ""
        ' Owners count as persons by Anrede herr or frau, ignoring case; address rows count as
        ' persons by PersonenArt M or F, giving Geschlecht "1" or "2". Any other value is handled
        ' as a non-person, such as a community.
        If isEigentümer Then
            Dim vAnrede As String = Check.IsVar(dr("ANREDE"))
            If vAnrede.ToLower = "herr" Or vAnrede.ToLower = "frau" Then
                bezPerson = True
            End If
        Else
            titel = Check.IsVar(dr("TITEL"))
            Dim vGeschlecht As String = Check.IsVar(dr("PersonenArt"))
            If vGeschlecht.ToUpper = "M" Or vGeschlecht.ToUpper = "F" Then
                bezPerson = True
                If vGeschlecht.ToUpper = "M" Then
                    geschlechtID = "1"
                ElseIf vGeschlecht.ToUpper = "F" Then
                    geschlechtID = "2"
                End If
            End If
        End If

        ' Versand is set only on creation, so a value changed later in the target is not reset by
        ' an update.
        If newAdress Then adrItem.Versand = True

        adrItem.Suchbegriff = vollName
        adrItem.TYP = "S"

        If bezPerson Then
            adrItem.Rufname = Rufname
            adrItem.Nachname = Nachname
            adrItem.Titel = titel
            adrItem.FullName = Rufname & " " & Nachname
            adrItem.Geschlecht = geschlechtID
            ' Anrede is read here in both passes; a value other than herr or frau leaves the
            ' item's Anrede unchanged.
            Dim vAnrede As String = Check.IsVar(dr("ANREDE"))
            If vAnrede.ToLower = "herr" Then
                adrItem.Anrede = "Herr"
            ElseIf vAnrede.ToLower = "frau" Then
                adrItem.Anrede = "Frau"
            End If
        Else
            ' A non-person without a first name gets only FullName; Rufname and Nachname are left
            ' as they were.
            If Rufname.Length = 0 Then
                adrItem.FullName = Nachname
            Else
                adrItem.Rufname = Rufname
                adrItem.Nachname = Nachname
                adrItem.FullName = Rufname & " " & Nachname
            End If
        End If

        ' These columns exist only in the VwGmxSSTE_IF query; the owner rows from VwGmx_OBJ lack
        ' them, and reading a missing column from a DataRow throws.
        If Not isEigentümer Then
            adrItem.Vornamen = Check.IsVar(dr("VORNAMEN"))
            adrItem.Zusatz1 = Check.IsVar(dr("ZUSATZ1"))
            adrItem.Zusatz2 = Check.IsVar(dr("ZUSATZ2"))
            adrItem.Geburtsdatum = Check.IsVar(dr("GEBDATUM"))
            Dim AhvNr As String = Check.IsVar(dr("AHV"))
            ' AHV numbers starting with "756." go to AhvNr_Neu and all others to AhvNr, so each
            ' update writes only one of the two fields.
            If AhvNr.StartsWith("756.") Then
                adrItem.AhvNr_Neu = AhvNr
            Else
                adrItem.AhvNr = AhvNr
            End If
            adrItem.Telefon = Check.IsVar(dr("TEL"))
            adrItem.Fax = Check.IsVar(dr("FAX"))
        End If

        ' Street and house number combine as "Hauptstrasse 12a" from "Hauptstrasse", "12" and "a";
        ' the suffix is added only in the address pass and only with a house number. An empty
        ' street leaves the stored street as it was, while PLZ and Ort are always overwritten.
        Dim Strasse As String = Check.IsVar(dr("STRASSE"))
        If Strasse.Length Then
            If Check.IsVar(dr("HausNr")) <> "" Then
                Strasse = Strasse & " " & Check.IsVar(dr("HausNr"))
                If Not isEigentümer Then
                    If Check.IsVar(dr("HausNrZusatz")) <> "" Then
                        Strasse &= Check.IsVar(dr("HausNrZusatz"))
                    End If
                End If
            End If
            adrItem.Strasse = Strasse
        End If
        adrItem.PLZ = Check.IsVar(dr("PLZ"))
        adrItem.Ort = Check.IsVar(dr("ORT"))
        ' The flag tells Save whether to insert or update; AdressID was set above in both cases.
        If newAdress Then
            adrItem.RecordAdd = True
        Else
            adrItem.RecordUpdate = True
        End If

        ' A non-empty message from Save is handed back unchanged, and callers stop on it.
        Dim errMsg As String = adrItem.Save(m_BenutzerID, m_ConnectGecko)
        result.ErrMsg = errMsg
        result.AdressID = AdressID
        Return result
    End Function

    ' =========================== Adressaktualisierung Ende =======================================

    ' ========================= Update Grundeigentümer Anfang =====================================


    Private Function UpdateEigentümerAll() As String
        'Mögliche Abweichungen:
        '1. Mehr Eigentümer in gecko vorhanden als in GemoWin
        '2. Eigentümer gestorben oder andere Person in GemoWin
        '3. Eigenständiges Löschen von Eigentümer im DB (gecko) is nicht möglich
        '    da sonst 'Löschen' von Eigentümern bei eigenständigen 'Neu erfasst' verloren gehen

        Dim sql As String = GetSqlParzellen()
        ' Reads the distinct parcel list once; each parcel then runs its own owner query in
        ' UpdateEigentümerSingle.
        Dim dt As DataTable = Db.GetDataTable(sql, m_ConnectGemoWin, Db.ConnectionType.Missing)
        If dt Is Nothing Then
            Return "Verbindung View VwGMX_OBJ fehlgeschlagen (DataTable konnte nicht erstellt werden)."
        End If
        For Each dr As DataRow In dt.Rows
            ' An empty or non-numeric parcel number stops the whole run instead of skipping that
            ' parcel, and so does a missing Kreis when extended IDs are on.
            Dim ParzellenNr As String = Check.IsVar(dr("ParzellenNr")).Trim
            Dim GrundbuchKreisNr As String = Check.IsVar(dr("ParzNrZusatz"))
            Dim ParzelleErrMsg As String

            If ParzellenNr.Length = 0 Then
                Return "Parzellen-Nr. nicht definiert."
            End If
            If Not Check.IsLong(ParzellenNr) Then
                Return "Parzellen-Nr. " & ParzellenNr & " nicht nummerisch."
            End If

            If m_geckoParamsBako.BakoParzelleIdExtend Then
                If GrundbuchKreisNr.Length = 0 Then Return "Grundbuch-Kreis-Nr. bei Parzelle " & ParzellenNr & " nicht definiert."
            End If

            ' The first parcel error ends the loop and becomes the result of the owner pass.
            ParzelleErrMsg = UpdateEigentümerSingle(ParzellenNr, GrundbuchKreisNr)
            If ParzelleErrMsg.Length Then
                Return ParzelleErrMsg
            End If

        Next

        Return String.Empty
    End Function

    Private Function UpdateEigentümerSingle(ByVal pKatasterNr As String, ByVal pGrundbuchKreisNr As String) As String
        'Spezifikatioen:
        'Die in GemoWin vorhandenen Eigentumsbeziehungen (nur Une-Eigentumen) überschreiben bestehende Beziehungen
        ' d.h. bestehende Ander-Eigentumsbeziehungen bei pKatasterNr bleiben bestehen.
        ' Beim ersten Lesen von pKatasterNr werden alle gecko-Eigentümer gelöscht.
        ' Dann wird für jede Parzelle ein neuer Eigentumsbeziehung aufgebaut.
        Dim sql As String = GetSqlGrundeigentümer(pKatasterNr, pGrundbuchKreisNr)
        ' The rows hold owners of one parcel number, or of several Kreise when no Kreis is given,
        ' so one call can prepare several parcel IDs.
        Dim dt As DataTable = Db.GetDataTable(sql, m_ConnectGemoWin, Db.ConnectionType.Missing)
        If dt Is Nothing Then
            Return "Verbindung View VwGMX_OBJ fehlgeschlagen (DataTable konnte nicht erstellt werden)."
        End If

        Dim deleteGrundeigentümer As Boolean = False
        ' Records parcel IDs already saved and cleared, so each ID is cleared once per call and
        ' the owner links added after the clear are kept.
        Dim deletedParzelleIDs As New List(Of String)

        For Each dr As DataRow In dt.Rows
            Dim ParzellenNr As String = Check.IsVar(dr("ParzellenNr"))
            Dim ParzNrZusatz As String = Check.IsVar(dr("ParzNrZusatz"))
            Dim ParzelleID As String = ParzellenNr

            ' With extended IDs, a row without a Kreis (empty or "0") ends this parcel's
            ' processing with no error; rows after it are not handled.
            If m_geckoParamsBako.BakoParzelleIdExtend Then
                If ParzNrZusatz.Length = 0 Or ParzNrZusatz = "0" Then
                    Return String.Empty
                End If

                Dim cID As New Karteien.Parzelle.ConfigID
                ' Concat joins number and Kreis into the stored parcel ID using the BAKO
                ' parameters, and its error message is returned as is.
                Dim result As Karteien.Parzelle.ConfigID.Parts = cID.Concat(ParzellenNr, ParzNrZusatz, m_geckoParamsBako)
                If result.HasError Then
                    Return result.ErrMessage
                Else
                    ParzelleID = result.ParzelleID
                End If
            End If

            If ParzelleID.Length Then
                ' The parcel must exist before owners point to it. It is created or updated only
                ' once per parcel ID, together with the owner delete.
                If Not deletedParzelleIDs.Contains(ParzelleID) Then
                    'Parzelle muss existieren
                    Dim errMsg As String
                    Dim Objekt_Strasse As String = Check.IsVar(dr("Objekt_Strasse"))
                    Dim Objekt_HausNr As String = Check.IsVar(dr("Objekt_HausNr"))
                    errMsg = SaveRecordParzelle1(ParzelleID, Objekt_Strasse, Objekt_HausNr)
                    If errMsg.Length Then
                        Return errMsg
                    End If

                    'Löschen Eigentümerbeziehungen
                    errMsg = Karteien.Grundeigentümer.Eigentümer.DeleteItems(ParzelleID, m_ConnectGecko, "", False)
                    If errMsg.Length Then
                        Return errMsg
                    End If
                    deleteGrundeigentümer = True
                    deletedParzelleIDs.Add(ParzelleID)
                End If

                ' A person whose end date is today or earlier is skipped, so an end date equal to
                ' today already counts as expired.
                Dim gueltigBis As String = Check.IsVar(dr("Person_Gueltig_bis"))
                If Check.IsDate(gueltigBis) AndAlso CDate(gueltigBis) <= Date.Today Then
                    Continue For
                End If

                ' The ownership start date is checked only when there is no valid end date; for
                ' example, a start date of tomorrow with no end date is skipped.
                Dim Eig_gueltigBis As String = Check.IsVar(dr("EigentumBIS"))
                If Check.IsDate(Eig_gueltigBis) Then
                    If CDate(Eig_gueltigBis) <= Date.Today Then
                        Continue For
                    End If
                Else
                    Dim Eig_gueltigAb As String = Check.IsVar(dr("EigentumAB"))
                    If Check.IsDate(Eig_gueltigAb) AndAlso CDate(Eig_gueltigAb) > Date.Today Then
                        Continue For
                    End If
                End If

                ' Rows without a person ID create no owner link, though the parcel has still been
                ' saved and cleared.
                Dim AdressNrExtern As String = Check.IsVar(dr("SubjektID"))
                If AdressNrExtern.Length Then
                    'Adresse muss existieren (Update)

                    Dim resultAdr As Import.resultAdrSave = SaveRecordAdresse(AdressNrExtern, True, dr)
                    If resultAdr.ErrMsg.Length Then
                        Return resultAdr.ErrMsg
                    End If

                    ' SaveRecordAdresse returns the existing or newly created address ID, which
                    ' the link below points to.
                    Dim AdressID As String = resultAdr.AdressID

                    Dim oGrundeigentümer As New gecko.lib.Karteien.Grundeigentümer.Eigentümer.Item
                    oGrundeigentümer.ParzelleID = ParzelleID
                    oGrundeigentümer.EigentümerID = AdressID
                    ' The ownership type comes from the lookup keyed "GemoWin", so every imported
                    ' link gets the same type.
                    oGrundeigentümer.EigentumsArt = Karteien.Grundeigentümer.GetEigentumsart("GemoWin", "")

                    ' A share of "1/2" sets numerator 1 and denominator 2; values like "1/2/3" or
                    ' "x/2" fail the checks and leave both fields at their defaults.
                    Dim Anteil As String = Check.IsVar(dr("EigentumQuote"))
                    If Anteil.Length Then
                        Dim AnteilSplit() As String = Anteil.Split("/"c)
                        If AnteilSplit.Length = 2 AndAlso (Check.IsNumeric(AnteilSplit(0)) And Check.IsNumeric(AnteilSplit(1))) Then
                            oGrundeigentümer.AnteilZähler = CInt(AnteilSplit(0))
                            oGrundeigentümer.AnteilNenner = CInt(AnteilSplit(1))
                        End If
                    End If

                    ' An owner link that fails to save ends the call, and rows after it are not
                    ' imported.
                    Dim errMsg As String = oGrundeigentümer.Save(m_BenutzerID, m_ConnectGecko)
                    If errMsg.Length Then
                        Return errMsg
                    End If

                End If

            End If
        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Loads the parcel by ID; if found, only a non-empty street or house number overwrites the
    ''' stored one, otherwise a new parcel gets Status "1" and the given values. Any exception is
    ''' returned as its message text.
    ''' </summary>
    Private Function SaveRecordParzelle1(ByVal pParzelleID As String, _
                                 ByVal pObjektStrasse As String, _
                                 ByVal pObjektHausNr As String) As String

        Dim vErr As String = ""

        Try

            Dim mySelectSql As String
            Dim Parzelle As New Karteien.Parzelle.Item
            Dim Parzellen As New Karteien.Parzelle.Items

            mySelectSql = "ID='" & pParzelleID.Replace("'", "''") & "'"
            Parzellen.Read(mySelectSql, False, "", m_ConnectGecko)
            If Parzellen.List.Count = 1 Then
                Parzelle = Parzellen.List.Item(0)
                If pObjektStrasse.Length Then Parzelle.Strasse = pObjektStrasse
                If pObjektHausNr.Length Then Parzelle.HausNr = pObjektHausNr
            Else

                ' With extended IDs the new parcel's number and Kreis come from splitting the ID,
                ' and a Kreis of "0" is stored as empty.
                If m_geckoParamsBako.BakoParzelleIdExtend Then
                    Dim cID As New Karteien.Parzelle.ConfigID
                    Dim result As Karteien.Parzelle.ConfigID.Parts = cID.Split(pParzelleID, m_geckoParamsBako)

                    If Not result.HasError Then
                        Parzelle.KatasterNr = result.ParzelleNr
                        Parzelle.GrundbuchNr = result.ParzelleKreisNr.ToString
                        If Parzelle.GrundbuchNr = "0" Then
                            Parzelle.GrundbuchNr = ""
                        End If
                    End If
                End If

                Parzelle.Status = "1"
                Parzelle.Strasse = pObjektStrasse
                Parzelle.HausNr = pObjektHausNr
            End If
            Parzelle.ID = pParzelleID
            ' Objektart is filled only when empty, so a type already set on an existing parcel is
            ' kept.
            If Parzelle.Objektart.Length = 0 Then Parzelle.Objektart = "10" 'Liegenschaft
            ' Save gets the Gemowin foreign-system ID along with the user and connection.
            vErr = Parzelle.Save(Karteien.Parzelle.Item.FremdsystemID.Gemowin, m_BenutzerID, m_ConnectGecko)

        Catch ex As Exception
            vErr = ex.Message.ToString
        End Try

        Return vErr

    End Function

#End Region


End Class
End Namespace
