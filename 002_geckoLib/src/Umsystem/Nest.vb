' Copies subjects, addresses, resident data, parcels and owners from the nest register databases
' into gecko, and a nested class turns a .csb bookings export into booking rows. A constructor
' picks the run mode: batch, import dialog for one case, one subject, or a list of parcels. Start
' then reads the connection strings from the INI file, loads the gecko parameters and fills shared
' DataTables with external address rows, gecko address references and code tables. UpdateAdressen
' writes each address and adds new references to m_dtAdressReferenzen. After that,
' UpdateGrundstücke writes parcels and, through SaveRecordEigentümer, their owners, who are
' matched to gecko addresses through that same reference table. The parcel being processed travels
' in the field m_ParzelleID rather than as an argument, and every nest query picks its tables,
' views and schema prefix from m_UseDbSchnittstelle and m_UseNestReleaseAb2021.
Imports System.Globalization
Imports gecko.lib.Karteien
Imports gecko.runtime

Namespace Umsystem
	''' <summary>
	''' One instance serves one import run: a constructor sets the mode flags, Start must be called
	''' once to load the connections and tables, and the private Update methods then read the fields
	''' Start has filled.
	''' </summary>
	Public Class Nest
		Private m_IsBatchJob As Boolean = False
        ''' <summary>
        ''' Filled by every non-batch constructor; in batch mode it stays empty until Start reads it
        ''' from the INI file, so no gecko call can run before Start.
        ''' </summary>
        Private m_ConnectGecko As String = ""
        ''' <summary>
        ''' User ID passed to every gecko Save call here. The DELETE in SaveRecordEigentümer removes
        ''' only Besitzer rows whose BENUTZER is IMPORT or SYSTEM, so it reaches only rows written
        ''' under this ID or SYSTEM.
        ''' </summary>
        Private m_BenutzerID As String = "IMPORT"
        ''' <summary>
        ''' Created in Start from the gecko connection; UpdateGrundstücke, SaveRecordParzelle and
        ''' SaveRecordEigentümer read its parcel ID settings, so none of them can run before Start.
        ''' </summary>
        Private m_geckoParams As Karteien.Mandant.CurrentParameter
        ''' <summary>
        ''' A non-empty value (INI key pConnectNEST) switches the run to the release-2021 layout, in
        ''' which every nest read goes through this single connection and schema prefixes select the
        ''' tables.
        ''' </summary>
        Private m_ConnectNest As String = ""
        ''' <summary>
        ''' Legacy connections are used only when m_ConnectNest is empty; Start falls back to
        ''' m_ConnectNestObjekt1 for the Basis and Einwohner connections when their INI keys are
        ''' empty.
        ''' </summary>
        Private m_ConnectNestBasis1 As String = ""
		Private m_ConnectNestObjekt1 As String = ""
        Private m_ConnectNestEinwohner As String = ""
        ''' <summary>
        ''' Schema prefixes end with a dot because they are concatenated straight in front of table
        ''' names, for example "Basis." &amp; "Subjekt".
        ''' </summary>
        Public Const m_SchemaSchnittstelle As String = "Schnittstelle."
		Public Const m_SchemaBasis As String = "Basis."
		Public Const m_SchemaObjekt As String = "Objekt."
        Private Const m_SchemaEinwohner As String = "Einwohner."
        ''' <summary>
        ''' Set in Start when the gecko parameter BakoFachAppUseTables is False. When True it
        ''' selects the interface views, whose column names end in _Cd; when False, the base tables
        ''' are joined directly.
        ''' </summary>
        Private m_UseDbSchnittstelle As Boolean = False
        Private m_UseNestReleaseAb2021 As Boolean = False
        ''' <summary>
        ''' Provider type passed to every DataLayer call in this class.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = 2
        ''' <summary>
        ''' Parenthesised list placed directly after IN in the object-type filters. Being Shared,
        ''' the value Start sets from PekoObjektDef stays in place for every later instance as well.
        ''' </summary>
        Public Shared m_InRangeObjektTYP As String = "(10, 11, 13, 15, 16)"

        ''' <summary>
        ''' Address types loaded for subjects; Start widens it to "(1, x)" when the gecko parameter
        ''' PekoAdressDefPost holds x, so post addresses come along with type 1.
        ''' </summary>
        Private m_InRangeAdressArten As String = "(1)"

        ''' <summary>
        ''' Existenzüberprüfung der Tabelle PenVern vor Anlage der externen Datasets
        ''' </summary>
        ''' <remarks></remarks>
        Private m_TablePenVernIsExisting As Boolean = False

		''' <summary>
		''' Kopie der Tabelle [Adresse] aus DB nest
		''' </summary>
		''' <remarks></remarks>
		Private m_dtExterneAdressen As DataTable

		''' <summary>
		''' Kopie der Tabelle AdressReferenzen als UmsysID für den Vergleich der externen Subjekt_ID
		''' und der gecko Geschäftspartner_ID
		''' </summary>
		''' <remarks></remarks>
		Private m_dtAdressReferenzen As DataTable

		''' <summary>
		''' Country codes from nest, internal codes gecko.
		''' </summary>
		''' <remarks></remarks>
		Private m_dtLändercodes As DataTable
		''' <summary>
		''' Civil state codes from nest, internal codes gecko.
		''' </summary>
		''' <remarks></remarks>
		Private m_dtZivilstandcodes As DataTable

		''' <summary>
		''' Stays True for the batch and single-subject constructors and is set False by the
		''' import-dialog and parcel constructors. When True, Start adds the resident columns and
		''' loads resident data.
		''' </summary>
		Private m_UpdateEinwohnerdaten As Boolean = True
		''' <summary>
		''' Einwohnerdaten nest
		''' </summary>
		''' <remarks></remarks>
		Private m_dtEinwohner As DataTable
		''' <summary>
		''' Home towns and municipalities are loaded only when the base tables are used; the
		''' interface view already delivers home town names as text.
		''' </summary>
		Private m_dtHeimatorte As DataTable
		Private m_dtGemeinden As DataTable
		''' <summary>
		''' Parenthesised list of excluded ownership kinds used after NOT IN; empty means no
		''' ownership kind is excluded.
		''' </summary>
		Public m_NotInRangeEigentumsART As String = ""
		''' <summary>
		''' Set only by the single-subject constructor. When filled, the subject and resident
		''' queries select this subject alone and ignore m_InRangeSubjektID.
		''' </summary>
		Private m_strSubjektID As String = ""
		Private m_UpdateAdressen As Boolean = False
		Private m_strModulID As String = ""
		Private m_strFallID As String = ""
		Private m_strFallBereichID As String = ""
        ''' <summary>
        ''' Both ranges are copied from Import in Start and only in the import-dialog mode, where a
        ''' case ID is known; elsewhere they stay empty and the queries are not limited by them.
        ''' </summary>
        Private m_InRangeSubjektID As String = ""
        Private m_InRangeAdressID As String = ""

        Private m_UpdateEigentümer As Boolean = False
		Private m_UpdateParzellen1 As Boolean = False
		''' <summary>
		''' Holds the parcel currently being processed. Start uses this field as its For Each loop
		''' variable, so UpdateGrundstücke and GetSqlParzelle read the current ID from here.
		''' </summary>
		Private m_ParzelleID As String = ""
        Private m_ListOfParzelleID As List(Of String)
        ''' <summary>
        ''' Derived from m_ParzelleID in UpdateGrundstücke and used only by GetSqlParzelle when a
        ''' single parcel is requested.
        ''' </summary>
        Private m_KatasterNr As String = ""
        Private m_KatasterBereich As String = ""

        ''' <summary>
        ''' Default interface view names, used when the interface is active but the release-2021
        ''' layout is not; the release-2021 branches swap in other view names.
        ''' </summary>
        Public Const viewName_Subjekt As String = "VR_NEST_Subjekt"
        Public Const viewName_Adresse As String = "VR_NEST_Adresse"
        Public Const viewName_Einwohner As String = "VR_NEST_Einwohner"
        Public Const viewName_Grundstück As String = "VR_NEST_Grundstueck"
        Public Const viewName_Eigentum As String = "VR_NEST_Eigentum"
        Public Const viewName_ObjektZuord As String = "VR_NEST_ObjZuord"
        Public Const viewName_Zustelladressen1 As String = "VR_NEST_EigZustell"

        ''' <summary>
        ''' Batch mode leaves the gecko connection empty, because Start reads it from the INI file.
        ''' The non-batch form behaves like an address-only import with resident data, since
        ''' m_UpdateEinwohnerdaten keeps its default True.
        ''' </summary>
        Public Sub New(isBatch As Boolean, connectStringGecko As String)
            m_IsBatchJob = isBatch
            If Not isBatch Then
                m_UpdateAdressen = True
                m_ConnectGecko = connectStringGecko
            End If

        End Sub

        ''' <summary>
        ''' gecko start from Import Dialog
        ''' </summary>
        ''' <param name="modulID"></param>
        ''' <param name="fallID"></param>
        ''' <param name="bereichID"></param>
        ''' <param name="connectStringGecko"></param>
        ''' <remarks></remarks>
        Public Sub New(modulID As String, fallID As String, bereichID As String, connectStringGecko As String)
            ' Only this mode sets a case ID, which makes Start restrict subjects and addresses to
            ' the ranges Import derives from the module, case and area.
            m_UpdateAdressen = True
            m_strModulID = modulID
            m_strFallID = fallID
            m_strFallBereichID = bereichID
            m_ConnectGecko = connectStringGecko
            m_UpdateEinwohnerdaten = False

        End Sub

        ''' <summary>
        ''' gecko start from Kontaktdetails dialog
        ''' </summary>
        ''' <param name="subjektID"></param>
        ''' <param name="connectStringGecko"></param>
        ''' <remarks></remarks>
        Public Sub New(subjektID As String, connectStringGecko As String)
            ' Limits every subject and resident query to this one subject and keeps resident data
            ' on, so AHV number and home towns are refreshed too.
            m_strSubjektID = subjektID
            m_UpdateAdressen = True
            m_ConnectGecko = connectStringGecko
            m_UpdateEinwohnerdaten = True
        End Sub

        ''' <summary>
        ''' gecko start from Grundstückdetails dialog
        ''' </summary>
        ''' <param name="listOfParzellenIDs"></param>
        ''' <param name="boolUpdateEigentümer"></param>
        ''' <param name="connectStringGecko"></param>
        ''' <remarks></remarks>
        Public Sub New(listOfParzellenIDs As List(Of String), boolUpdateEigentümer As Boolean, connectStringGecko As String)
            ' With owners requested, every listed parcel is processed with its owners. Otherwise
            ' the list is not kept, m_ParzelleID stays empty and UpdateGrundstücke loads every
            ' current parcel whose object type is in range, without owners.
            If boolUpdateEigentümer Then
                m_UpdateEigentümer = True
                m_ListOfParzelleID = listOfParzellenIDs
            Else
                m_UpdateParzellen1 = True
            End If

            m_ConnectGecko = connectStringGecko
            m_UpdateEinwohnerdaten = False
        End Sub

        ''' <summary>
        ''' Runs the whole import in a fixed order: connections, gecko parameters, ranges, nest
        ''' address rows, references and code tables, resident data, addresses, then parcels. It
        ''' returns the first error text, or an empty string when every step succeeded.
        ''' </summary>
        Public Function Start(configFileGecko As String) As String
			Dim msg As String = ""

			If m_IsBatchJob Then
				' Batch mode reads the gecko connection from section SYSTEM, key pConnect, and
				' checks it before anything else is loaded.
				m_ConnectGecko = FormatValue.GetPrivateINIString("SYSTEM", "pConnect", "", configFileGecko)
				If m_ConnectGecko.Length = 0 Then Return "Connection to gecko DB not defined."
				msg = DataLayer.CheckConnectString(m_ConnectGecko, pt)
				' A non-empty message counts as True here, so any text from CheckConnectString
				' stops Start.
				If msg.Length Then Return msg
			End If

			' NEST database
			'
			m_ConnectNest = FormatValue.GetPrivateINIString("BAKO", "pConnectNEST", "", configFileGecko)
			' The presence of pConnectNEST alone decides the database layout for the whole run;
			' the legacy keys are not read at all in that case.
			If m_ConnectNest.Length Then
				m_UseNestReleaseAb2021 = True
				msg = DataLayer.CheckConnectString(m_ConnectNest, pt)
				If msg.Length Then Return msg
			Else
				m_ConnectNestObjekt1 = FormatValue.GetPrivateINIString("BAKO", "pConnectExtData", "", configFileGecko)
				If m_ConnectNestObjekt1.Length = 0 Then Return "pConnectExtData->Connection not defined."
				msg = DataLayer.CheckConnectString(m_ConnectNestObjekt1, pt)
				If msg.Length Then Return msg

				m_ConnectNestBasis1 = FormatValue.GetPrivateINIString("BAKO", "pConnectExtData1", "", configFileGecko)
				' An empty pConnectExtData1 means the Basis tables live in the Objekt database; a
				' separate connection is only checked when it differs from that one.
				If m_ConnectNestBasis1.Length = 0 Then
					m_ConnectNestBasis1 = m_ConnectNestObjekt1
				Else
					If m_ConnectNestBasis1 <> m_ConnectNestObjekt1 Then
						msg = DataLayer.CheckConnectString(m_ConnectNestBasis1, pt)
						If msg.Length Then Return msg
					End If
				End If

                ' Same fallback for the resident database: empty or equal to the Objekt connection
                ' means no extra check.
                m_ConnectNestEinwohner = FormatValue.GetPrivateINIString("BAKO", "pConnectExtData2", "", configFileGecko)
                If m_ConnectNestEinwohner.Length = 0 Then
                    m_ConnectNestEinwohner = m_ConnectNestObjekt1
                Else
                    If m_ConnectNestEinwohner <> m_ConnectNestObjekt1 Then
                        msg = DataLayer.CheckConnectString(m_ConnectNestEinwohner, pt)
                        If msg.Length Then Return msg
                    End If
                End If
            End If

            ' The gecko parameters must be loaded before the range fields below and before any
            ' parcel ID is built, because those read from m_geckoParams.
            m_geckoParams = New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.Alle, m_ConnectGecko, False)

            If Not m_geckoParams.BakoFachAppUseTables Then m_UseDbSchnittstelle = True
            If m_geckoParams.PekoAdressDefPost.Length Then
                ' With PekoAdressDefPost "3", the address filter becomes "(1, 3)", so type-3 rows
                ' are loaded next to the residential type 1.
                m_InRangeAdressArten = "(1, " & m_geckoParams.PekoAdressDefPost & ")"
            End If

            ' Example: PekoObjektDef "10, 11" yields "(10, 11)", which replaces the shared
            ' default.
            If m_geckoParams.PekoObjektDef.Length Then m_InRangeObjektTYP = "(" & m_geckoParams.PekoObjektDef & ")"
            If m_geckoParams.PekoExcludeEigentumsArt.Length Then m_NotInRangeEigentumsART = "(" & m_geckoParams.PekoExcludeEigentumsArt & ")"

            ' SetRangeAdressID fills Import's shared range fields, which are copied right after
            ' it; swapping these lines would copy stale or empty ranges.
            If m_UpdateAdressen And Not (m_strFallID.Length = 0) Then
                Import.SetRangeAdressID(m_strModulID, m_strFallID, m_strFallBereichID, m_ConnectGecko)
                m_InRangeSubjektID = Import.m_InRangeSubjektID 'Get the range of subjekt_id with gecko subject references
                m_InRangeAdressID = Import.m_InRangeAdressID 'Get the range of adress_id with adress/subject references
            End If

            ' The address table is needed both for the address update and for owners, whose death
            ' date and delivery addresses are taken from it. Parcel-only runs skip it.
            If m_IsBatchJob Or m_UpdateEigentümer Or m_UpdateAdressen Then
                Dim sql As String = GetSqlSubjekt(m_UseNestReleaseAb2021, m_UseDbSchnittstelle, "", m_InRangeAdressArten, m_InRangeSubjektID, m_strSubjektID)
                Dim conStringS As String = ""
                If m_UseNestReleaseAb2021 Then
                    conStringS = m_ConnectNest
                Else
                    conStringS = m_ConnectNestBasis1
                End If
                'Load "Subjekt" with one address category
                m_dtExterneAdressen = DataLayer.GetData(sql, Nothing, conStringS, pt, "", Nothing)
                ' GetData returning Nothing is treated as a failed connection or query, so the run
                ' stops before anything is written.
                If m_dtExterneAdressen Is Nothing Then
                    Return "Verbindung Nest Tabelle Adressen/Subjekt fehlgeschlagen."
                End If

                'Zweimal die selben Daten im Nest sind (Pendenz erfasst)
                Dim adrNrPrevious As String = ""
                For Each dr As DataRow In m_dtExterneAdressen.Rows
                    Dim adrNrExtern As String = Format.ToString(dr("AdrNrExtern"))
                    If adrNrExtern = adrNrPrevious Then dr.Delete()
                    adrNrPrevious = adrNrExtern
                Next
                ' Commits the deletions, so the later loops and Select calls on this table see
                ' only the kept rows.
                m_dtExterneAdressen.AcceptChanges()

                'Load "AdressReferenzen" (gecko <-> other system)
                '
                m_dtAdressReferenzen = Import.GetAdressReferenzen(m_InRangeAdressID, m_ConnectGecko, m_strSubjektID, False)

                'Load country codes(from the external system) and create query table.
                '
                m_dtLändercodes = Karteien.Land.ToQueryTableUmsysteme(m_ConnectGecko)

                'Load civil status codes(from the external system). These are converted into internal codes.
                '
                m_dtZivilstandcodes = InternCode.LoadCodes("ZIVILSTAND", True, m_ConnectGecko, "", False)
            End If

            m_TablePenVernIsExisting = DataLayer.DbTableExists("PenVern", m_ConnectGecko, pt, "LC")
            ' Every constructor that leaves this flag True also causes the address table to be
            ' loaded above, which CreateTableEinwohner extends with resident columns.
            If m_UpdateEinwohnerdaten Then CreateTableEinwohner()

            If m_IsBatchJob Or m_UpdateAdressen Then
                ' Addresses are written before parcels because new gecko addresses are added to
                ' m_dtAdressReferenzen here, and owners are only saved when their subject is found
                ' in that table.
                msg = UpdateAdressen()
                If msg.Length Then Return msg
            End If

            ' Parcels need a nest object connection: either the release-2021 connection or the
            ' legacy Objekt connection.
            If (Not m_ConnectNest.Length = 0) Or (Not m_ConnectNestObjekt1.Length = 0) Then
                If m_IsBatchJob Or m_UpdateEigentümer Or m_UpdateParzellen1 Then

                    If m_UpdateEigentümer And Not (m_ListOfParzelleID Is Nothing) Then
                        ' The field itself is the loop variable, so each UpdateGrundstücke call
                        ' sees the next parcel ID. The loop stops at the first error, and that
                        ' error is returned.
                        For Each m_ParzelleID In m_ListOfParzelleID
                            msg = UpdateGrundstücke()
                            If msg.Length Then Exit For
                        Next
                    Else
                        ' Without a parcel list, m_ParzelleID is empty, so one call imports every
                        ' current parcel in the object-type range.
                        msg = UpdateGrundstücke()
                        If msg.Length = 0 Then
                        End If
                    End If
                End If

            End If

            Return msg
        End Function

        ''' <summary>
        ''' Map civil state codes.
        ''' </summary>
        ''' <param name="codeNest"></param>
        ''' <returns>gecko code</returns>
        ''' <remarks></remarks>
        Public Shared Function ResolveZivilstand(codeNest As String) As String
            ' Unlisted codes, including "8" and empty input, return an empty string.
            Dim cdGecko As String = ""

            Select Case codeNest
                Case "1" 'ledig
                    cdGecko = "1"
                Case "2" 'verheiratet
                    cdGecko = "2"
                Case "3" 'getrennt lebend
                    ' The nest code and the gecko code differ from here on: nest 3 becomes 4, nest
                    ' 4 becomes 5, and nest 5 becomes 8.
                    cdGecko = "4"
                Case "4" 'geschieden
                    cdGecko = "5"
                Case "5" 'verwitwet 8 = unbekannt
                    cdGecko = "8"
                Case "6" 'eingetragene Partnerschaft
                    cdGecko = "6"
                Case "7" 'aufgelöste Partnerschaft
                    cdGecko = "7"
                Case "9" 'unbekannt
                    cdGecko = "9"
            End Select

            Return cdGecko
        End Function

        ''' <summary>
        ''' Get the sql statement for all fd subjects with address 'wohnort' to load in the nest table 'Subjekt'.
        ''' </summary>
        ''' <param name="useReleaseAb2021">Erste Release Mai 2021</param>
        ''' <param name="abMutationsdatum">If import should be executed incremental, here we filter the 
        ''' amount of data</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSqlSubjekt(useReleaseAb2021 As Boolean, useDbSchnittstelle As Boolean, Optional abMutationsdatum As String = "", Optional inRangeAdressarten As String = "",
                                             Optional inRangeSubjektId As String = "", Optional subjektId As String = "") As String
            ' Builds the subject/address query used by Start. Table names start as the default
            ' views and become the release-2021 views in that layout. Without the interface they
            ' are replaced by the base tables Subjekt, Adresse and Ort. Both branches give the
            ' same output column names, so UpdateAdressen and SaveAdresse read either result the
            ' same way.
            Dim sql As String
            Dim schemaName As String = ""
            Dim tableNames(1) As String
            Dim s As String
            With tableNames
                .SetValue(viewName_Subjekt, 0)
                .SetValue(viewName_Adresse, 1)
            End With

            If useReleaseAb2021 Then
                tableNames(0) = "VR_Subjekt_talrodor"
                tableNames(1) = "VR_Adresse_talrodor"
                schemaName = m_SchemaSchnittstelle
            End If

            If Not useDbSchnittstelle Then
                'Redimension the array variable tableNames
                ReDim tableNames(2)
                tableNames.SetValue("Subjekt", 0)
                tableNames.SetValue("Adresse", 1)
                tableNames.SetValue("Ort", 2)
                If useReleaseAb2021 Then
                    schemaName = m_SchemaBasis
                End If
            End If

            If useDbSchnittstelle Then
                sql = "SELECT "
                ' Interface columns end in _Cd and are aliased to the base-table names
                ' (SubjektArt, Anrede, ZIVILSTAND, SterbeDatum), which lets callers ignore which
                ' branch produced the row.
                sql &= "s.ID_Subjekt As AdrNrExtern"
                sql &= ", s.Subjektart_Cd As SubjektArt"
                sql &= ", s.Name As Name"
                sql &= ", s.Vorname As Vorname"
                sql &= ", s.ZusatzName As BEZ2"
                sql &= ", s.Titel"
                sql &= ", s.Todesdatum As SterbeDatum"
                sql &= ", s.Anrede_Cd As Anrede"
                sql &= ", s.Geburtsdatum As GEBDATUM"
                sql &= ", s.Nationalitaet_Cd As NATIONALITAET"
                sql &= ", s.Zivilstand_Cd As ZIVILSTAND"
                sql &= ", s.Versichertennummer As VERSICHERTENNR"
                sql &= ", a.LaufNr_Adresse"
                sql &= ", a.AdressArt_Cd As AdressArt"
                sql &= ", a.Strasse As STRASSE"
                sql &= ", a.HausNr As HausNr"
                sql &= ", a.HausNrZusatz As HausNrZusatz"
                sql &= ", a.AdrGueltigVon As AdresseVON"
                sql &= ", a.AdrGueltigBis As AdresseBIS"
                sql &= ", a.PLZ As PLZ"
                sql &= ", a.Ort As ORT"
                sql &= ", a.Nation_Cd As LANDCODE"
                sql &= ", a.Kanton As KANTON"

                sql &= " FROM " & schemaName & tableNames(0) & " AS s"
                sql &= " INNER JOIN " & schemaName & tableNames(1) & " AS a"
                sql &= " ON (s.ID_Subjekt=a.ID_Subjekt)"

                ' An empty address range falls back to the residential type 1 only.
                If inRangeAdressarten.Length = 0 Then
                    sql &= " WHERE a.AdressArt_Cd=1"
                Else
                    sql &= " WHERE a.AdressArt_Cd IN " & inRangeAdressarten
                End If

                ' A single subject ID takes precedence over the range. SqlZahl turns a non-integer
                ' ID into NULL, and "ID_Subjekt=NULL" matches no row.
                If subjektId.Length Then
                    sql &= " AND s.ID_Subjekt=" & SqlZahl(subjektId)
                Else
                    If inRangeSubjektId.Length Then
                        sql &= " AND s.ID_Subjekt IN " & inRangeSubjektId
                    End If
                End If

                If abMutationsdatum.Length Then
                    ' CDate parses the date with the current culture. The time is fixed at
                    ' midnight, so a row counts as changed when its subject or its address was
                    ' changed after the start of that day.
                    Dim d As Date = CDate(abMutationsdatum)
                    s = d.ToString("yyyy-MM-ddT00:00:00.000")
                    sql &= " AND (s.LetzteMutation>'" & s & "'"
                    sql &= " OR a.LetzteMutation>'" & s & "')"
                End If
                ' This order is what the duplicate removal in Start relies on: all rows of a
                ' subject are adjacent, type 1 first, newest sequence number first.
                sql &= " ORDER BY s.ID_Subjekt"
                sql &= ", a.AdressArt_Cd ASC"
                sql &= ", a.LaufNr_Adresse DESC"
            Else
                sql = "SELECT "
                sql &= "s.ID_Subjekt As AdrNrExtern"
                sql &= ", s.SubjektArt"
                sql &= ", s.Name As Name"
                sql &= ", s.Vorname As Vorname"
                sql &= ", s.ZusatzName As BEZ2"
                sql &= ", s.Titel"
                sql &= ", s.SterbeDatum"
                sql &= ", s.Anrede"
                sql &= ", s.Geburtsdatum As GEBDATUM"
                sql &= ", s.Nationalitaet As NATIONALITAET"
                sql &= ", s.Zivilstand"
                sql &= ", s.Versichertennummer As VERSICHERTENNR"
                sql &= ", a.LaufNr_Adresse"
                sql &= ", a.AdressArt"
                sql &= ", a.Strasse As STRASSE"
                sql &= ", a.HausNr As HausNr"
                sql &= ", a.HausNrZusatz As HausNrZusatz"
                sql &= ", a.GueltigVon As AdresseVON"
                sql &= ", a.GueltigBis As AdresseBIS"
                sql &= ", o.Postleitzahl As PLZ"
                sql &= ", o.Ortsname As ORT"
                sql &= ", o.Nation As LANDCODE"
                sql &= ", o.Kanton As KANTON"

                sql &= " FROM " & schemaName & tableNames(0) & " AS s"
                sql &= " INNER JOIN " & schemaName & tableNames(1) & " AS a"
                sql &= " ON (s.ID_Subjekt=a.ID_Subjekt)"
                sql &= " INNER JOIN " & schemaName & tableNames(2) & " AS o"
                sql &= " ON (a.ID_Ort=o.ID_Ort)"

                If inRangeAdressarten.Length = 0 Then
                    sql &= " WHERE a.AdressArt=1"
                Else
                    sql &= " WHERE a.AdressArt IN " & inRangeAdressarten
                End If

                If subjektId.Length Then
                    sql &= " AND s.ID_Subjekt=" & SqlZahl(subjektId)
                Else
                    If inRangeSubjektId.Length Then
                        sql &= " AND s.ID_Subjekt IN " & inRangeSubjektId
                    End If
                End If

                If abMutationsdatum.Length Then
                    Dim d As Date = CDate(abMutationsdatum)
                    s = d.ToString("yyyy-MM-ddT00:00:00.000")
                    sql &= " AND (s.LastDate>'" & s & "'"
                    sql &= " OR a.LastDate>'" & s & "')"
                End If
                sql &= " ORDER BY s.ID_Subjekt"
                sql &= ", a.AdressArt ASC"
                sql &= ", a.LaufNr_Adresse DESC"
            End If

            Return sql
        End Function

        ''' <summary>
        ''' Adds AHVNR and three home town columns to the loaded address table before loading
        ''' resident data. The columns are added even when the resident data cannot be loaded, so
        ''' UpdateAdressen and SaveAdresse can always address them.
        ''' </summary>
        Private Sub CreateTableEinwohner()
            Dim clAHVNR As New DataColumn("AHVNR", Type.GetType("System.String"))
            Dim clHEIMAT1 As New DataColumn("HEIMATORT1", Type.GetType("System.String"))
            Dim clHEIMAT2 As New DataColumn("HEIMATORT2", Type.GetType("System.String"))
            Dim clHEIMAT3 As New DataColumn("HEIMATORT3", Type.GetType("System.String"))
            Dim s, conn, sql As String
            With m_dtExterneAdressen
                .Columns.Add(clAHVNR)
                .Columns.Add(clHEIMAT1)
                .Columns.Add(clHEIMAT2)
                .Columns.Add(clHEIMAT3)
            End With

            'Load Einwohnerdaten mit AHVNR
            m_dtEinwohner = LoadEinwohnerdaten()
            ' Nothing means the resident table is missing or could not be read; home towns are
            ' then not loaded either, and UpdateAdressen leaves the new columns empty.
            If m_dtEinwohner Is Nothing Then Exit Sub

            ' Only the base tables need these lookups; the interface delivers names in Heimatort1
            ' to 3 directly.
            If Not m_UseDbSchnittstelle Then
                'Load Heimatorte
                s = ""
                If m_UseNestReleaseAb2021 Then s = m_SchemaEinwohner
                sql = "SELECT "
                sql &= "h.ID_Subjekt"
                sql &= ", h.ID_Gemeinde"
                sql &= ", h.Entlassungsdatum"
                sql &= " FROM " & s & "HEIMATORT AS h"
                sql &= " ORDER BY h.ID_Subjekt"
                ' Sorting by Reihenfolge puts a subject's home towns in their listed order, which
                ' decides which name lands in HEIMATORT1, 2 or 3.
                sql &= ",h.Reihenfolge"
                conn = m_ConnectNestEinwohner
                If m_UseNestReleaseAb2021 Then conn = m_ConnectNest
                m_dtHeimatorte = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)

                'Load Gemeinden
                s = ""
                If m_UseNestReleaseAb2021 Then s = m_SchemaBasis
                sql = "SELECT "
                sql &= "g.ID_Gemeinde"
                sql &= ", g.Gemeindename As BEZ"
                ' Nachfolge_ID_Gemeinde lets UpdateAdressen replace a municipality with its
                ' successor's name.
                sql &= ", g.Nachfolge_ID_Gemeinde"
                sql &= " FROM " & s & "GEMEINDE AS g"
                sql &= " ORDER BY g.ID_Gemeinde"
                conn = m_ConnectNestBasis1
                If m_UseNestReleaseAb2021 Then conn = m_ConnectNest
                m_dtGemeinden = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Picks the resident table for the layout: one of two views with the interface, otherwise
        ''' AHVNUMMER, with the Einwohner schema in release 2021. It returns Nothing when that table
        ''' lacks an ID_Subjekt column or does not exist.
        ''' </summary>
        Private Function LoadEinwohnerdaten() As DataTable
            Dim dt As DataTable
            Dim conn As String = m_ConnectNestEinwohner
            If m_UseNestReleaseAb2021 Then conn = m_ConnectNest

            Dim schema As String = ""
            Dim sql As String

            Dim tableName As String
            If m_UseDbSchnittstelle Then
                If m_UseNestReleaseAb2021 Then
                    tableName = "VR_Einwohner_talrodor"
                    schema = m_SchemaSchnittstelle
                Else
                    tableName = viewName_Einwohner
                End If
            Else
                tableName = "AHVNUMMER"
                If m_UseNestReleaseAb2021 Then schema = m_SchemaEinwohner
            End If
            ' The check passes the column name along, so the table must exist and contain
            ' ID_Subjekt.
            If Not TableExists(schema & tableName, "ID_Subjekt", conn) Then Return Nothing

            If m_UseDbSchnittstelle Then
                sql = "SELECT "
                sql &= "t.ID_Subjekt"
                sql &= ", t.RegisterNr AS AHVNR"
                sql &= ", t.Heimatort1"
                sql &= ", t.Heimatort2"
                sql &= ", t.Heimatort3"
                sql &= " FROM " & schema & tableName & " AS t"
                ' Same subject filter precedence as GetSqlSubjekt: a single ID first, then the
                ' range, otherwise all residents.
                If m_strSubjektID.Length Then
                    sql &= " WHERE t.ID_Subjekt=" & SqlZahl(m_strSubjektID)
                Else
                    If m_InRangeSubjektID.Length Then
                        sql &= " WHERE t.ID_Subjekt IN " & m_InRangeSubjektID
                    End If
                End If
                sql &= " ORDER BY t.ID_Subjekt"
            Else
                sql = "SELECT "
                sql &= "t.ID_Subjekt"
                sql &= ", t.RegisterNr AS AHVNR"
                sql &= " FROM " & schema & tableName & " AS t"
                If m_strSubjektID.Length Then
                    sql &= " WHERE t.ID_Subjekt=" & SqlZahl(m_strSubjektID)
                Else
                    If m_InRangeSubjektID.Length Then
                        sql &= " WHERE t.ID_Subjekt IN " & m_InRangeSubjektID
                    End If
                End If
                sql &= " ORDER BY t.ID_Subjekt"
                ' Several AHV rows per subject are possible; descending LaufNr_AHVNummer orders
                ' the newest first, and UpdateAdressen uses the first matching row.
                sql &= ", t.LaufNr_AHVNummer Desc"
            End If
            dt = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)
            Return dt
        End Function

        ''' <summary>
        ''' Walks the loaded nest rows. Type-1 rows become gecko addresses, created or updated, and
        ''' are enriched with resident data. Rows of other types are written only as post address
        ''' contacts on an address that already exists. The first error aborts the loop and is
        ''' returned.
        ''' </summary>
        Private Function UpdateAdressen() As String
            'Update Address from datatable m_dtExterneAdressen (external address file)
            '
            Dim adrNrExternPrevious As String = ""
            Dim AdressPreviousLaufNr As String = ""
            Dim msg As String

            For Each dr As DataRow In m_dtExterneAdressen.Rows
                'Get the key for retrieving the record.
                '
                Dim adrNrExtern As String = Format.ToString(dr("AdrNrExtern"))
                Dim adressArt As String = Format.ToString(dr("AdressArt"))
                Dim adressLaufNr As String = Format.ToString(dr("LaufNr_Adresse"))
                ' Only type 1 creates or updates the gecko address itself.
                If adressArt = "1" Then
                    'Do not import expired addresses.
                    '
                    If Validation.IsDate(dr("AdresseBIS")) Then
                        ' An address whose end date is today or earlier is skipped entirely; that
                        ' subject is neither saved nor marked as deceased in this run.
                        If CDate(dr("AdresseBIS")) <= Date.Today Then Continue For
                    End If

                    'Several addresses have to be checked. Do not import them.
                    '
                    If Validation.IsDate(dr("AdresseVON")) Then
                        ' Fires when the previous processed row belongs to the same subject with
                        ' another sequence number. If this row's start date is earlier than that
                        ' row's, this row is skipped, so the newer address is kept.
                        If Not AdressPreviousLaufNr.Length = 0 And adrNrExternPrevious = adrNrExtern And AdressPreviousLaufNr <> adressLaufNr Then
                            'Get the previous record to compare the date.
                            '
                            Dim sFilter As String
                            ' The row is found again by subject and sequence number; both come
                            ' from numeric keys, so the filter needs no quotes.
                            sFilter = "AdrNrExtern=" & adrNrExtern
                            sFilter &= " And LaufNr_Adresse=" & AdressPreviousLaufNr
                            Dim drows() As DataRow = m_dtExterneAdressen.Select(sFilter)
                            If Not drows Is Nothing Then
                                If drows.Length Then
                                    Dim drPrevious As DataRow = drows(0)
                                    If Validation.IsDate(drPrevious("AdresseVON")) Then
                                        If CDate(dr("AdresseVON")) < CDate(drPrevious("AdresseVON")) Then Continue For
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'Delete Vernehmlassung.
                    '
                    Dim dtStirbtVom As String = String.Empty
                    If Validation.IsDate(dr("SterbeDatum")) Then
                        dtStirbtVom = CDate(dr("SterbeDatum")).ToString("dd.MM.yyyy")
                    End If

                    'Get and set Heimatorte
                    '
                    If m_UpdateEinwohnerdaten Then
                        If Not m_dtEinwohner Is Nothing Then
                            Dim filter As String = "ID_Subjekt=" & adrNrExtern
                            Dim drEW() As DataRow = m_dtEinwohner.Select(filter)
                            If drEW Is Nothing Then
                                'Data row not found.
                            Else
                                If drEW.Length Then
                                    dr("AHVNR") = Format.ToString(drEW(0)("AHVNR"))

                                    If m_UseDbSchnittstelle Then
                                        dr("HEIMATORT1") = Format.ToString(drEW(0)("HEIMATORT1"))
                                        dr("HEIMATORT2") = Format.ToString(drEW(0)("HEIMATORT2"))
                                        dr("HEIMATORT3") = Format.ToString(drEW(0)("HEIMATORT3"))
                                    Else
                                        ' The three columns are cleared first, so names from the
                                        ' row's previous state do not survive when fewer home
                                        ' towns are found.
                                        dr("HEIMATORT1") = String.Empty
                                        dr("HEIMATORT2") = String.Empty
                                        dr("HEIMATORT3") = String.Empty
                                        If Not m_dtHeimatorte Is Nothing And Not m_dtGemeinden Is Nothing Then
                                            filter = "ID_Subjekt=" & adrNrExtern
                                            Dim drHO() As DataRow = m_dtHeimatorte.Select(filter)
                                            Dim count As Integer = 0
                                            For Each drDT2 As DataRow In drHO
                                                ' Home towns with a release date are no longer valid
                                                ' and are skipped.
                                                If Format.ToString(drDT2("Entlassungsdatum")).Length Then Continue For 'Heimatortdatum ist das Entlassungsdatum
                                                Dim s As String = "ID_Gemeinde=" & Format.ToString(drDT2("ID_Gemeinde"))
                                                Dim drGem() As DataRow = m_dtGemeinden.Select(s)
                                                ' Only an exact single municipality match counts. A
                                                ' missing or ambiguous ID adds no name, and count
                                                ' does not move.
                                                If drGem.Length = 1 Then
                                                    Dim gemeinde As String = Format.ToString(drGem(0)("BEZ"))

                                                    'Falls Nachfolgegemeinde existiert, verwenden wir diese aktuelle Gemeinde
                                                    Dim nachfolgeID As String = Format.ToString(drGem(0)("Nachfolge_ID_Gemeinde"))
                                                    ' Only one successor step is followed. Example:
                                                    ' municipality 12 with successor 34 whose name is
                                                    ' not empty yields the name of 34; an empty
                                                    ' successor name keeps the name of 12.
                                                    If nachfolgeID.Length Then
                                                        s = "ID_Gemeinde=" & nachfolgeID
                                                        Dim drNF() As DataRow = m_dtGemeinden.Select(s)
                                                        If drNF.Length = 1 Then
                                                            If Format.ToString(drNF(0)("BEZ")).Length Then
                                                                gemeinde = Format.ToString(drNF(0)("BEZ"))
                                                            End If
                                                        End If
                                                    End If

                                                    count += 1
                                                    dr("HEIMATORT" & count.ToString) = gemeinde
                                                    ' Stops at three because the address has only three
                                                    ' home town fields.
                                                    If count = 3 Then Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'Save to gecko AdressBen.
                    '                    
                    msg = SaveRecordAdresse(adrNrExtern, dr, "")
                    If msg.Length Then Return msg

                    ' SetNoVersand runs after the save so the address exists when mailings for the
                    ' deceased are stopped.
                    If dtStirbtVom.Length Then
                        msg = Adresse.SetNoVersand("", adrNrExtern, dtStirbtVom, m_ConnectGecko)
                        If msg.Length Then Return msg
                    End If
                Else
                    'Post address: Stirbt_Vom could be entered.
                    '
                    If Not Validation.IsDate(dr("AdresseBIS")) Then
                        Dim adrIDGecko As String = Import.AdressIDGecko(adrNrExtern, m_dtAdressReferenzen, "")
                        If adrIDGecko.Length Then
                            If adrIDGecko = "none" Then
                            Else
                                Dim msg2 = SavePostAdresse(adrIDGecko, dr)
                                If msg2.Length Then Return msg2
                            End If
                        End If
                    End If
                End If

                ' Rows skipped by Continue For never reach these lines, so the previous values
                ' keep pointing at the last row processed to the end.
                adrNrExternPrevious = adrNrExtern
                AdressPreviousLaufNr = adressLaufNr
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Links an external subject to a gecko address. A given gecko ID is saved as a new record
        ''' and recorded as a reference. Otherwise the reference table decides: "none" is reported
        ''' as a duplicate, an empty result creates a new GUID, and a found ID is updated.
        ''' </summary>
        Private Overloads Function SaveRecordAdresse(vAdressNrExtern As String, dr As DataRow, adresseID_Gecko As String) As String
            Dim adressID As String
            Dim isNewAdresse As Boolean

            If adresseID_Gecko.Length Then
                'Existing record was checked for duplicates, FullName and AdressNrFremd in the Kontaktdetails dialog.
                '
                Dim msg = SaveAdresse(adresseID_Gecko, vAdressNrExtern, True, dr)
                If msg.Length Then Return msg
                ' The reference is added in memory, so later rows and the owner import find this
                ' address without reloading the references.
                Dim drAR As DataRow = m_dtAdressReferenzen.NewRow
                drAR("ID") = adresseID_Gecko
                drAR("AdrNrExt") = vAdressNrExtern
                m_dtAdressReferenzen.Rows.Add(drAR)
            Else
                'Get the corresponding gecko record.
                '
                isNewAdresse = False
                adressID = Import.AdressIDGecko(vAdressNrExtern, m_dtAdressReferenzen, "")

                If adressID = "none" Then
                    Return "Subjekt " & vAdressNrExtern & " doppelt vorhanden."
                ElseIf adressID.Length = 0 Then
                    ' The new ID is added to the references before the save, so an owner of the
                    ' same subject later in this run maps to this GUID.
                    adressID = FormatValue.NewGUID
                    isNewAdresse = True
                    Dim dr1 As DataRow = m_dtAdressReferenzen.NewRow
                    dr1("ID") = adressID
                    dr1("AdrNrExt") = vAdressNrExtern
                    m_dtAdressReferenzen.Rows.Add(dr1)
                End If

                Dim msg = SaveAdresse(adressID, vAdressNrExtern, isNewAdresse, dr)
                If msg.Length Then Return msg
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Maps one nest row onto a gecko address and saves it, then stores nationality separately.
        ''' Existing addresses are loaded first so fields not set here keep their gecko values. If
        ''' loading fails, the empty item is used and still saved as an update.
        ''' </summary>
        Private Function SaveAdresse(adressID_Gecko As String, subjektID As String, isNewAdresse As Boolean, dr As DataRow) As String
            'Save address data.
            '
            Dim adressen As New Adresse.Item
            If Not isNewAdresse Then
                Dim adressenAlt As Adresse.Item = Adresse.GetItem(adressID_Gecko, m_ConnectGecko)
                If Not adressenAlt Is Nothing Then adressen = adressenAlt
            End If

            adressen.ID = adressID_Gecko
            adressen.AdressNrFremd = subjektID

            Dim nurName As String = Format.ToString(dr("NAME"))
            Dim nurVorname As String = Format.ToString(dr("VORNAME"))
            Dim nurTitel As String = Format.ToString(dr("TITEL"))

            ' Type "S" and mailing on are set only for new addresses; existing ones keep their own
            ' type and mailing setting.
            If isNewAdresse Then
                adressen.TYP = "S" 'Wohnort
                adressen.Versand = True
            End If
            Dim bez As String
            ' SubjektArt "2" is handled as an organisation: name only, no first name fields, and
            ' salutation "Firma" for Anrede 3. Every other type is a person, e.g. Name "Ab",
            ' Vorname "Cd" gives FullName "Cd Ab" and Suchbegriff "Ab Cd".
            If Format.ToString(dr("SubjektArt")) = "2" Then
                adressen.Suchbegriff = nurName
                adressen.FullName = nurName
                adressen.Zusatz1 = Format.ToString(dr("BEZ2"))

                bez = Format.ToString(dr("ANREDE"))
                If bez = "3" Then adressen.Anrede = "Firma"
            Else
                adressen.FullName = nurVorname & " " & nurName
                adressen.Suchbegriff = nurName & " " & nurVorname
                adressen.Titel = nurTitel

                adressen.Zusatz1 = Format.ToString(dr("BEZ2"))
                adressen.Nachname = nurName
                adressen.Vornamen = nurVorname

                bez = Format.ToString(dr("ANREDE"))
                If bez = "1" Then
                    adressen.Anrede = "Herr"
                ElseIf bez = "2" Then
                    adressen.Anrede = "Frau"
                End If
            End If

            Dim strasseNr As String = Format.ToString(dr("STRASSE"))
            ' An empty street is stored as "-". Otherwise number and suffix are appended with no
            ' space before the suffix, e.g. "Weg", "12", "a" gives "Weg 12a"; a suffix without a
            ' number is dropped.
            If strasseNr.Length = 0 Then
                adressen.Strasse = "-"
            Else
                If Format.ToString(dr("HausNr")) <> "" Then
                    strasseNr &= " " & Format.ToString(dr("HausNr"))
                    If Format.ToString(dr("HausNrZusatz")) <> "" Then
                        strasseNr &= Format.ToString(dr("HausNrZusatz"))
                    End If
                End If
                adressen.Strasse = strasseNr
            End If

            adressen.PLZ = Format.ToString(dr("PLZ"))
            adressen.Ort = Format.ToString(dr("ORT"))
            adressen.Kanton = Format.ToString(dr("KANTON"))

            'Save country codes by conversion of codes.
            '
            Dim cdCountryExtern As String = Format.ToString(dr("LANDCODE"))
            Dim cdCountryGecko As String
            If cdCountryExtern.Length Then
                ' A code with no entry in the country table leaves the gecko country unchanged.
                cdCountryGecko = Vars.GetGeckoCode(cdCountryExtern, m_dtLändercodes, Vars.InternCodeCd.Standard)
                If cdCountryGecko.Length Then adressen.LandCode = cdCountryGecko
            End If

            'Insert birth date
            '
            If Format.ToString(dr("GEBDATUM")).Length Then
                adressen.Geburtsdatum = Format.ToString(dr("GEBDATUM"))
            End If

			'Insert AHVNR 
			'
			Dim ahvnr_neu As String = Format.ToString(dr("VERSICHERTENNR"))
			' An empty insurance number leaves the stored AhvNr_Neu untouched.
			If ahvnr_neu.Length Then
				adressen.AhvNr_Neu = ahvnr_neu
			End If

			'Save civil state codes by conversion of codes.
			'
			Dim cdCivilStateExtern As String = Format.ToString(dr("ZIVILSTAND"))
			If cdCivilStateExtern.Length Then
				' Unmapped civil state codes likewise keep the stored value.
				Dim cdCivilStateGecko As String = Vars.GetGeckoCode(cdCivilStateExtern, m_dtZivilstandcodes, Vars.InternCodeCd.Standard)
				If cdCivilStateGecko.Length Then adressen.Zivilstand = cdCivilStateGecko
			End If

			If m_UpdateEinwohnerdaten Then
				' The resident columns exist only after CreateTableEinwohner, which runs whenever
				' this flag is True. Any exception in this block is swallowed and the address is
				' still saved.
				Try
					Dim ahvnrFd As String = Format.ToString(dr("AHVNR"))
					If ahvnrFd.IndexOf(".") = -1 And ahvnrFd.Length = 11 Then
						Dim s1 As String = ahvnrFd.Substring(0, 3)
						Dim s2 As String = ahvnrFd.Substring(3, 2)
						Dim s3 As String = ahvnrFd.Substring(5, 3)
						Dim s4 As String = ahvnrFd.Substring(8)
						adressen.AhvNr = s1 & "." & s2 & "." & s3 & "." & s4
					Else
						If ahvnrFd.Length Then
							adressen.AhvNr = ahvnrFd
						End If
					End If
					If Format.ToString(dr("HEIMATORT1")).Length Then
						adressen.Heimatort1 = Format.ToString(dr("HEIMATORT1"))
					End If
					If Format.ToString(dr("HEIMATORT2")).Length Then
						adressen.Heimatort2 = Format.ToString(dr("HEIMATORT2"))
					End If
					'Immer leeren Wert anfügen, da zwingend (muss Null haben)
					adressen.Heimatort3 = Format.ToString(dr("HEIMATORT3"))
				Catch
					'Data row not found.
				End Try
			End If

			' A valid death date sets Todesdatum and turns mailing off for both new and existing
			' addresses.
			Dim stirbtVom As String = Format.ToString(dr("SterbeDatum"))
            If stirbtVom.Length Then
                If Validation.IsDate(stirbtVom) Then
                    adressen.Todesdatum = CDate(stirbtVom).ToString("dd.MM.yyyy")

                    'Suppress Vernehmlassung.
                    '
                    adressen.Versand = False
                    ' For existing addresses the PenVern entry with this ID gets INFORM '0', but
                    ' only when the PenVern table was found in Start.
                    If Not isNewAdresse And m_TablePenVernIsExisting Then
                        Dim sql As String = "UPDATE PenVern"
                        sql &= " SET INFORM='0'"
                        sql &= " WHERE ID='" & adressID_Gecko.Replace("'", "''") & "'"
                        Dim rs = DataLayer.ExecuteSqlCommand(sql, m_ConnectGecko, pt)
                    End If
                End If
            End If

            ' The flags tell Save whether to insert or update.
            If isNewAdresse Then
                adressen.RecordAdd = True
            Else
                adressen.RecordUpdate = True
            End If
            Dim msg = adressen.Save(m_BenutzerID, m_ConnectGecko)
			If msg.Length Then Return msg

			' Nationality is written in a second step after the main save, so the address already
			' exists when UpdateHerkunft runs. It is skipped when no mapped code exists, and the
			' returned message comes from whichever step ran last.
			Dim akt_Herkunft As New Adresse.Item.ClassHerkunft
			' Save NATIONALITAET
			Dim str As String = Format.ToString(dr("NATIONALITAET"))
			If str.Length Then
                Dim nationgecko As String = Vars.GetGeckoCode(str, m_dtLändercodes, Vars.InternCodeCd.Standard)
                If nationgecko.Length Then
                    akt_Herkunft.Nationalität = nationgecko
                End If
            End If

			If akt_Herkunft.Nationalität.Length Then
				msg = adressen.UpdateHerkunft(adressen.ID, akt_Herkunft, m_BenutzerID, m_ConnectGecko)
			End If

			Return msg
		End Function

		''' <summary>
		''' Find post address for a new zustell subjekt_id
		''' </summary>
		''' <param name="geckoAdressID"></param>
		''' <param name="Zustell_SubjektID"></param>
		''' <remarks></remarks>
		Private Sub SaveZustellSubjekt(geckoAdressID As String, Zustell_SubjektID As String)
			' Picks the delivery subject's current address from the loaded nest rows and writes it
			' as a post address onto the owner's gecko address. Rows with an end date, a death
			' date or no start date are ignored, and among the rest the latest start date wins.
			' Nothing is written when no row qualifies.
			Dim sDate As String
			Dim insertable As Boolean
			Dim s As String = "AdrNrExtern=" & Zustell_SubjektID
			Dim adresses() As DataRow = m_dtExterneAdressen.Select(s)
			If adresses Is Nothing Then Exit Sub

			sDate = String.Empty
			Dim drkeep As DataRow = Nothing
			insertable = False
			For Each dr As DataRow In adresses
				' Loop durch alle Adressen suchen nach:
				'
				If Validation.IsDate(dr("AdresseBIS")) Then Continue For
				If Validation.IsDate(dr("SterbeDatum")) Then Continue For

				If sDate.Length = 0 Then
					If Validation.IsDate(dr("AdresseVON")) Then
						drkeep = dr
						sDate = CDate(dr("AdresseVON")).ToString("dd.MM.yyyy")
                        insertable = True
                    End If
                Else
                    ' The kept date is stored as text and parsed again with CDate for each
                    ' comparison.
                    If Validation.IsDate(dr("AdresseVON")) AndAlso CDate(dr("AdresseVON")) > CDate(sDate) Then
						drkeep = dr
						sDate = CDate(dr("AdresseVON")).ToString("dd.MM.yyyy")
						insertable = True
					End If
				End If
			Next

			If insertable Then
				SavePostAdresse(geckoAdressID, drkeep)
			End If
		End Sub

		''' <summary>
		''' Writes a post address contact with the fixed keys KontaktID "Postadresse" and GruppeID
		''' "P"; SaveRecordEigentümer deletes post addresses through the same keys. An empty name
		''' writes nothing and reports no error.
		''' </summary>
		Private Function SavePostAdresse(adressID As String, dr As DataRow) As String
			Dim nurName As String = Format.ToString(dr("NAME"))
            Dim nurVorname As String = Format.ToString(dr("VORNAME"))
            If nurName.Length = 0 Then Return "" 'If no subjekt name exists then no post address should be inserted.

			Dim sBez As String
			Dim kontakt As New Karteien.Kontakte.Item

			' Unlike SaveAdresse, the suffix is separated by a space here, e.g. "Weg 12 a". An
			' empty street stays empty rather than becoming "-".
			Dim strSN As String = Format.ToString(dr("STRASSE"))
			If strSN.Length Then
                If Format.ToString(dr("HausNr")) <> "" Then
                    strSN &= " " & Format.ToString(dr("HausNr"))
					If Format.ToString(dr("HausNrZusatz")) <> "" Then
						strSN &= " " & Format.ToString(dr("HausNrZusatz"))
					End If
				End If
			End If

			With kontakt
				.AdressID = adressID
                .KontaktID = "Postadresse"
                .GruppeID = "P"
                .Name = nurName
                .Vorname = nurVorname
                .Zusatz = Format.ToString(dr("BEZ2"))
                .Strasse = strSN
                .PLZ = Format.ToString(dr("PLZ"))
                .Ort = Format.ToString(dr("ORT"))
                .Kanton = Format.ToString(dr("KANTON"))
                ' Phone, mobile, fax and e-mail are always cleared, so a post address keeps only
                ' postal data.
                .Telefon = ""
                .Natel = ""
                .Fax = ""
                .Email = ""
                sBez = Format.ToString(dr("ANREDE"))
                If sBez = "1" Then
                    .Anrede = "Herr"
                ElseIf sBez = "2" Then
                    .Anrede = "Frau"
                ElseIf sBez = "3" Then
                    .Anrede = "Firma"
                End If
            End With
            Dim msg = kontakt.Save(m_BenutzerID, m_ConnectGecko)
            If msg.Length Then Return msg

            Return ""
        End Function

        ''' <summary>
        ''' Load parcels from Nest and save them (and their owners) in gecko.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function UpdateGrundstücke() As String
			' Loads the requested parcels, or all current parcels in the object-type range, and
			' saves each one. Owners are saved as well in batch and owner-update runs. The first
			' error ends the loop, and any exception becomes the returned message.
			Dim msg As String

			'Parzellennummer umwandeln, wenn gepaart.
			'
			If m_ParzelleID.Length Then
                m_KatasterNr = m_ParzelleID
                Dim idConfig As New Parzelle.ConfigID
                Dim parts = idConfig.Split(m_ParzelleID, m_geckoParams)
                With parts
                    If Not .HasError Then
                        m_KatasterBereich = .ParzelleKreisNr.ToString
                        If m_KatasterBereich = "0" Then m_KatasterBereich = ""
                        m_KatasterNr = .ParzelleNr.ToString
                    End If
                End With
            End If
            msg = ""
            Try
                Dim sql As String = GetSqlParzelle()
                Dim conn As String = m_ConnectNestObjekt1
                If m_UseNestReleaseAb2021 Then conn = m_ConnectNest
                Dim dtG As DataTable = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)

                ' Nothing is reported as a failed connection to the parcel table.
                If dtG Is Nothing Then
                    Return "Verbindung zur Nest Tabelle 'Grundstueck' oder 'Parzelle' fehlgeschlagen."
                End If

                For Each dr As DataRow In dtG.Rows
                    ' ID carries KatasterNr and ParzNrZusatz carries KatasterBereich; that area is
                    ' passed on as grundbuchNr, which the parcel ID rules need.
                    Dim grundstückID As String = Format.ToString(dr("ID"))
                    Dim grundbuchNr As String = Format.ToString(dr("ParzNrZusatz"))
                    If grundstückID.Length = 0 Then Continue For

                    msg = SaveRecordParzelle(grundstückID, grundbuchNr, dr)
                    If msg.Length Then Exit For

                    If m_IsBatchJob Or m_UpdateEigentümer Then
                        msg = SaveRecordEigentümer(grundstückID, grundbuchNr, dr)
                        If msg.Length Then Exit For
                    End If
                Next
            Catch ex As Exception
                msg = ex.Message.ToString
            End Try

            Return msg
        End Function

        ''' <summary>
        ''' Builds the parcel query for the current layout. The interface reads location data from
        ''' the parcel view itself, while the base tables join the location view and Objekt. In both
        ''' forms only rows without an end date are read, filtered either by object type or by the
        ''' requested number and area.
        ''' </summary>
        Private Function GetSqlParzelle() As String
            Dim schemaName As String = ""
            Dim tableNameParzelle As String = ""
            Dim tableNameObjektStandort As String = ""
            Dim tableNameObjekt As String = ""
            If m_UseDbSchnittstelle Then
                If m_UseNestReleaseAb2021 Then
                    schemaName = m_SchemaSchnittstelle
                    tableNameParzelle = "VR_Grundstueck_talrodor"
                Else
                    tableNameParzelle = viewName_Grundstück
                End If
            Else
                tableNameParzelle = "Grundstueck"
                If m_UseNestReleaseAb2021 Then
                    schemaName = m_SchemaObjekt
                Else
                    'Table exists on demo data.
                    '
                    If Not TableExists(schemaName & "Grundstueck", "ID_Objekt", m_ConnectNestObjekt1) Then
                        tableNameParzelle = "Parzelle"
                    End If
                End If
                tableNameObjektStandort = "VR_ObjektStandort"
                tableNameObjekt = "Objekt"
            End If

            Dim sql As String
            If m_UseDbSchnittstelle Then
                sql = "SELECT "
                sql &= "p.KatasterNr As ID"
                sql &= ", p.KatasterBereich As ParzNrZusatz"
                sql &= ", p.ID_Objekt"
                sql &= ", p.GesamtFlaeche As M2"
                sql &= ", p.Lage As ORTSTEIL"
                sql &= ", p.Strassenname As ParzStrasse"
                sql &= ", p.HausNr As ParzStrassenNr"
                sql &= ", p.HausNrZusatz As ParzStrassenNrZusatz"
                sql &= ", p.Ortsname As ParzOrt"

                sql &= " FROM " & schemaName & tableNameParzelle & " AS p"
                sql &= " WHERE p.GueltigBis IS NULL"

                If m_ParzelleID.Length = 0 Then
                    sql &= " AND p.Objekttyp_Cd IN " & m_InRangeObjektTYP
                Else
                    sql &= " AND p.KatasterNr=" & SqlZahl(m_KatasterNr)
                    ' The area is quoted as text with embedded quotes doubled, while the number
                    ' goes through SqlZahl.
                    If m_KatasterBereich.Length Then sql &= " AND p.KatasterBereich='" & m_KatasterBereich.Replace("'", "''") & "'"
                End If

                sql &= " ORDER BY p.ID_Objekt"
            Else
                sql = "SELECT "
                sql &= "p.KatasterNr As ID"
                sql &= ", p.KatasterBereich As ParzNrZusatz"
                sql &= ", p.ID_Objekt"
                sql &= ", p.GesamtFlaeche As M2"
                sql &= ", os.Bezeichnung As ORTSTEIL"
                sql &= ", os.Strassenname As ParzStrasse"
                sql &= ", os.HausNr As ParzStrassenNr"
                sql &= ", os.HausNrZusatz As ParzStrassenNrZusatz"
                sql &= ", os.Ortsname As ParzOrt"

                sql &= " FROM " & schemaName & tableNameParzelle & " AS p"
                sql &= " LEFT JOIN " & schemaName & tableNameObjektStandort & " AS os ON (p.ID_Objekt=os.ID_Objekt)"
                sql &= " LEFT JOIN " & schemaName & tableNameObjekt & " AS o ON (p.ID_Objekt=o.ID_Objekt)"

                ' The validity filter is on Objekt through a LEFT JOIN. A parcel without an Objekt
                ' row also has a NULL o.GueltigBis, so it passes in the single-parcel case but
                ' fails the type filter in the range case.
                sql &= " WHERE o.GueltigBis IS NULL"

                If m_ParzelleID.Length = 0 Then
                    sql &= " AND o.ObjektTyp IN " & m_InRangeObjektTYP
                Else
                    sql &= " AND p.KatasterNr=" & SqlZahl(m_KatasterNr)
                    If m_KatasterBereich.Length Then sql &= " AND p.KatasterBereich='" & m_KatasterBereich.Replace("'", "''") & "'"
                End If

                sql &= " ORDER BY p.ID_Objekt"
            End If
            Return sql
        End Function

        ''' <summary>
        ''' Builds the gecko parcel ID and fields from one nest row and saves them under the nest
        ''' source system. With BakoParzelleIdExtend, parcels lacking an area or having area "0" are
        ''' skipped without error, because no extended ID can be built for them.
        ''' </summary>
        Private Function SaveRecordParzelle(katasterNr As String, grundbuchNr As String, dr As DataRow) As String
            Dim parzelleID As String = katasterNr
            If m_geckoParams.BakoParzelleIdExtend Then
                If grundbuchNr.Length = 0 Or grundbuchNr = "0" Then Return String.Empty
                Dim idConfig As New Parzelle.ConfigID
                Dim parts = idConfig.Concat(katasterNr, grundbuchNr, m_geckoParams)
                If parts.HasError Then Return parts.ErrMessage
                parzelleID = parts.ParzelleID
            End If

            Dim mng As New Karteien.Parzelle.Item
            mng.ID = parzelleID
            ' KatasterNr is only set when the number fits a Long, and GrundbuchNr only when the
            ' area is an integer.
            If Validation.IsLong(katasterNr) Then mng.KatasterNr = CLng(katasterNr)
            If Validation.IsInteger(grundbuchNr) Then mng.GrundbuchNr = grundbuchNr
            mng.Status = "1"
            mng.Strasse = Format.ToString(dr("ParzStrasse"))
            mng.Ortsteil = Format.ToString(dr("ORTSTEIL"))
            ' The Ortsteil is cut to 30 characters, e.g. a 35-character name keeps its first 30.
            If mng.Ortsteil.Length > 30 Then
                mng.Ortsteil = mng.Ortsteil.Substring(0, 30)
            End If
            mng.Fläche = Format.ToString(dr("M2"))
            ' Areas longer than six characters are replaced by "0", e.g. "1234567" or "123.456"
            ' both become "0".
            If mng.Fläche.Length > 6 Then
                mng.Fläche = "0"
            End If
            mng.Ort = Format.ToString(dr("ParzOrt"))

            Dim s As String = Format.ToString(dr("ParzStrassenNr"))
            If s.Length Then
                Dim nummer As String = s
                s = Format.ToString(dr("ParzStrassenNrZusatz"))
                ' House number and suffix are joined with a space, e.g. "12" and "b" give "12 b".
                If s.Length Then nummer &= " " & s
                mng.HausNr = nummer
            End If

            If mng.Objektart.Length = 0 Then mng.Objektart = "10"

            Dim msg As String = mng.Save(Karteien.Parzelle.Item.FremdsystemID.Nest, m_BenutzerID, m_ConnectGecko)
            Return msg
        End Function

        ''' <summary>
        ''' Replaces the gecko owners of one parcel with its current nest owners. Owners are
        ''' collected over the main object, its sub-objects and objects linked as subject-dinglich,
        ''' their shares are converted for sub-objects, and each owner is saved with its delivery
        ''' address. The gecko parcel ID follows the same rule as SaveRecordParzelle, so owners
        ''' attach to the parcel saved just before.
        ''' </summary>
        Private Function SaveRecordEigentümer(katasterNr As String, grundbuchNr As String, drParzelle As DataRow) As String
            'Eigentümer des Objekts m_dtExterneEigentümer vervollständigen (externe Datentabelle tEigentum)
            'Alle Eigentümer müssen geladen werden, da auch Eigentümer der Unterpparzellen angezeigt werden.
            '(updateEigentümer)
            '
            Dim arrl As ArrayList
            Dim l As List(Of String)
            Dim conn, s As String
            Dim dtSubjekt, dt, dtOzT As DataTable
            Dim fi, ss, subjektID, eigentumsART As String
            Dim k As DataColumn

            '2.8.0: Auffangen doppelter ID bei Grundstück (>> Error "Zweimal dasselbe Eigentum im gecko")
            '   ID Forma: parzID + grundbuchNr
            Dim parzID As String = katasterNr
            If m_geckoParams.BakoParzelleIdExtend Then
                If grundbuchNr.Length = 0 Or grundbuchNr = "0" Then Return String.Empty
                Dim idConfig As New Parzelle.ConfigID
                Dim parts = idConfig.Concat(katasterNr, grundbuchNr, m_geckoParams)
                If parts.HasError Then Return parts.ErrMessage
                parzID = parts.ParzelleID
            End If

            conn = m_ConnectNestObjekt1
            If m_UseNestReleaseAb2021 Then conn = m_ConnectNest

            Dim schemaName As String = ""
            Dim tableNameParzelle As String = ""
            Dim tableNameObjektEigentum As String = ""
            Dim tableNameObjekt As String = ""
            Dim tableNameObjektZuordnung As String = ""
            If m_UseDbSchnittstelle Then
                tableNameParzelle = viewName_Grundstück
                tableNameObjektEigentum = viewName_Eigentum
                tableNameObjektZuordnung = viewName_ObjektZuord

                If m_UseNestReleaseAb2021 Then
                    schemaName = m_SchemaSchnittstelle
                    tableNameParzelle = "VR_Grundstueck_talrodor"
                    tableNameObjektEigentum = "VR_Eigentum_talrodor"
                    tableNameObjektZuordnung = "VR_ObjZuord_talrodor"
                End If
            Else
                If m_UseNestReleaseAb2021 Then schemaName = m_SchemaObjekt

                ' Same Grundstueck or Parzelle fallback as GetSqlParzelle, checked here against
                ' the connection in use.
                If TableExists(schemaName & "Grundstueck", "ID_Objekt", conn) Then
                    tableNameParzelle = "Grundstueck"
                Else
                    tableNameParzelle = "Parzelle"
                End If
                tableNameObjektEigentum = "Eigentum"
                tableNameObjekt = "Objekt"
                tableNameObjektZuordnung = "ObjektZuord"
            End If

            Dim strObjektID_Hauptparzelle As String = Format.ToString(drParzelle.Item("ID_OBJEKT"))
            arrl = New ArrayList
            ' The main object comes first; sub-objects are appended after it.
            arrl.Add(strObjektID_Hauptparzelle)

            'Get sub objects.
            '
            l = GetUnterobjekte(strObjektID_Hauptparzelle, schemaName, tableNameObjektZuordnung, tableNameObjekt, tableNameParzelle)
            If l.Count Then
                Dim strIDVorher As String
                Dim strID As String

                'Get unique ID's from list.
                '
                l.Sort()
                strIDVorher = String.Empty
                Dim n As Integer = 0
                Do While n <= l.Count - 1
                    strID = Format.ToString(l(n))
                    If Not strID = strIDVorher Then arrl.Add(strID)
                    strIDVorher = strID
                    n += 1
                Loop
            End If

            'Add sub-objects of from subject dinglich objects.
            '
            l = GetUnterobjekteForSubjektDinglich(strObjektID_Hauptparzelle, schemaName, tableNameObjektZuordnung, tableNameObjekt, tableNameParzelle)
            Dim i As Integer = 0
            Do While i <= l.Count - 1
                Dim strObjektID As String = Format.ToString(l(i))
                ' ArrayList.Contains compares string values, so an object already collected is not
                ' added twice.
                If Not arrl.Contains(strObjektID) Then
                    arrl.Add(strObjektID)
                End If
                i += 1
            Loop

            Dim strObjIDs As String
            Dim p As Integer = 0
            Dim objID As String
            strObjIDs = String.Empty
            Do While p <= arrl.Count - 1
                objID = Format.ToString(arrl(p))
                strObjIDs &= SqlZahl(objID) & ", "
                p += 1
            Loop
            If strObjIDs.Length Then
                ' The trailing ", " is cut and the list wrapped, e.g. "12, 15, " becomes "(12,
                ' 15)". The list always holds at least the main object, so the IN clause is never
                ' empty.
                strObjIDs = "(" & strObjIDs.Substring(0, strObjIDs.Length - 2) & ")"
            End If

            If m_UseDbSchnittstelle Then
                s = "SELECT "
                s &= "e.ID_Objekt"
                s &= ", e.LaufNr_Eigentum"
                s &= ", e.ID_Subjekt"
                s &= ", e.GueltigVon AS EigentumVON"
                s &= ", e.GueltigBis AS EigentumBIS"
                s &= ", e.AnteilZaehler"
                s &= ", e.AnteilNenner"
                s &= ", e.Eigentumsart_Cd AS EigentumsArt"

                s &= " FROM " & schemaName & tableNameObjektEigentum & " AS e"
                s &= " INNER JOIN " & schemaName & tableNameParzelle & " AS p"
                s &= " ON (e.ID_Objekt=p.ID_Objekt)"

                s &= " WHERE e.ID_Objekt IN " & strObjIDs
                s &= " AND p.Objekttyp_Cd IN " & m_InRangeObjektTYP
                ' With an empty exclusion list every ownership kind is read.
                If m_NotInRangeEigentumsART.Length Then
                    s &= " AND e.Eigentumsart_Cd NOT IN " & m_NotInRangeEigentumsART
                End If
                s &= " ORDER BY e.ID_Objekt"
                s &= ", e.LaufNr_Eigentum"
            Else
                s = "SELECT "
                s &= "e.ID_Objekt"
                s &= ", e.LaufNr_Eigentum"
                s &= ", e.ID_Subjekt"
                s &= ", e.GueltigVon As EigentumVON"
                s &= ", e.GueltigBis As EigentumBIS"
                s &= ", e.AnteilZaehler"
                s &= ", e.AnteilNenner"
                s &= ", e.Zustell_ID_Subjekt"
                s &= ", e.EigentumsArt"

                s &= " FROM " & schemaName & tableNameObjektEigentum & " AS e"
                s &= " INNER JOIN " & schemaName & tableNameObjekt & " AS o"
                s &= " ON (e.ID_Objekt=o.ID_Objekt)"

                s &= " WHERE e.ID_Objekt IN " & strObjIDs
                s &= " AND o.ObjektTyp IN " & m_InRangeObjektTYP
                If m_NotInRangeEigentumsART.Length Then
                    s &= " AND e.EigentumsArt NOT IN " & m_NotInRangeEigentumsART
                End If
                s &= " ORDER BY e.ID_Objekt"
                s &= ", e.LaufNr_Eigentum"
            End If

            dt = DataLayer.GetData(s, Nothing, conn, pt, "", Nothing)
            If dt Is Nothing Then Return "Verbindung Datenbank Tabelle Eigentum fehlgeschlagen."

            'Write data into datatable "Eigentümer"
            dtSubjekt = New DataTable

            'add column "AdrNrExtern"
            k = New DataColumn("AdrNrExtern", Type.GetType("System.String"))
            dtSubjekt.Columns.Add(k)

            'add column "SterbeDatum" von tSubjekt
            k = New DataColumn("SterbeDatum_Subjekt", Type.GetType("System.String"))
            dtSubjekt.Columns.Add(k)

            'add attributes from datatable Eigentum
            '
            For Each dc As DataColumn In dt.Columns
                k = New DataColumn
                k.DataType = dc.DataType
                k.ColumnName = dc.ColumnName
                dtSubjekt.Columns.Add(k)
            Next
            ' The interface query has no delivery column, so one is added to keep the later loop
            ' uniform.
            If m_UseDbSchnittstelle Then
                dtSubjekt.Columns.Add("Zustell_ID_Subjekt", Type.GetType("System.String"))
            End If

            'Load Relation objekt with unterobjekt for updating AnteilTeil.
            '
            s = "SELECT "
            s &= "oz.ID_UnterObjekt"
            s &= ", oz.AnteilZaehler"
            s &= ", oz.AnteilNenner"

            s &= " FROM " & schemaName & tableNameObjektZuordnung & " AS oz"
            ' Only direct sub-objects of the main object are loaded here; they drive the share
            ' correction below. An empty result may come back as Nothing, which the loop checks
            ' before use.
            s &= " WHERE oz.ID_UeberObjekt=" & SqlZahl(strObjektID_Hauptparzelle)
            s &= " ORDER BY oz.ID_UnterObjekt"
            dtOzT = DataLayer.GetData(s, Nothing, conn, pt, "", Nothing) 'Can return nothing (no data) if 'Objektzuordnung' is empty.

            Dim drEigentum As DataRow
            Dim drNewRow As DataRow
            Dim b As Boolean
            For Each drEigentum In dt.Rows
                fi = Format.ToString(drEigentum("ID_Subjekt"))
                b = True
                'Check if Eigentümer insertable
                '
                If Validation.IsDate(drEigentum("EigentumBIS")) Then
                    Dim d As Date = CDate(drEigentum("EigentumBIS"))
                    If d <= Date.Today Then b = False
                ElseIf Validation.IsDate(drEigentum("EigentumVON")) Then
                    If CDate(drEigentum("EigentumVON")) > Date.Today Then b = False
                End If

                If b Then
                    drNewRow = dtSubjekt.NewRow
                    drNewRow("AdrNrExtern") = fi
                    drNewRow("ID_Objekt") = drEigentum("ID_Objekt")
                    drNewRow("LaufNr_Eigentum") = drEigentum("LaufNr_Eigentum")
                    drNewRow("EigentumVON") = drEigentum("EigentumVON")
                    drNewRow("EigentumBIS") = drEigentum("EigentumBIS")
                    drNewRow("AnteilZaehler") = drEigentum("AnteilZaehler")
                    drNewRow("AnteilNenner") = drEigentum("AnteilNenner")
                    drNewRow("EigentumsArt") = drEigentum("EigentumsArt")
                    If m_UseDbSchnittstelle Then
                        drNewRow("Zustell_ID_Subjekt") = ""
                    Else
                        drNewRow("Zustell_ID_Subjekt") = drEigentum("Zustell_ID_Subjekt")
                    End If
                    drNewRow("SterbeDatum_Subjekt") = ""
                    s = "AdrNrExtern=" & fi
                    Dim adresses() As DataRow = m_dtExterneAdressen.Select(s)
                    If Not adresses Is Nothing Then
                        If adresses.Length Then
                            Dim drAdresse As DataRow = adresses(0)
                            ' The death date comes from the first loaded address row of that
                            ' subject; an unknown subject keeps an empty value.
                            drNewRow("SterbeDatum_Subjekt") = Format.ToString(drAdresse("SterbeDatum"))
                        End If
                    End If
                    dtSubjekt.Rows.Add(drNewRow)
                End If
            Next

            'Save data.
            If dtSubjekt Is Nothing Then Return "DataTable Eigentümer konnte nicht erstellt werden."
            ' Without any current owner, only Besitzer rows of the users IMPORT and SYSTEM are
            ' deleted for this parcel; rows of other users stay.
            If dtSubjekt.Rows.Count = 0 Then
                Dim cmd As String = "DELETE FROM Besitzer"
                cmd &= " WHERE ID='" & parzID.Replace("'", "''") & "'"
                cmd &= " AND BENUTZER IN ('IMPORT', 'SYSTEM')"
                Dim rs As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(cmd, m_ConnectGecko, pt)
                If rs.ErrorMessage.Length Then Return rs.ErrorMessage
            Else
                'Update of Grundstück MUST NOT delete all the Owners. Only delete, if insertable records exist.
                '
                Dim msg As String
                ' All owners of the parcel are deleted only here, where new ones are about to be
                ' written; if a later save fails, the owners saved before it remain.
                msg = Karteien.Grundeigentümer.Eigentümer.DeleteItems(parzID, m_ConnectGecko, "", False)
                If msg.Length Then Return msg

                Dim subjektIDGecko As String
                For Each dr As DataRow In dtSubjekt.Rows
                    fi = Format.ToString(dr("AdrNrExtern"))
                    ss = Format.ToString(dr("ID_Objekt"))
                    If fi.Length = 0 Then Continue For

                    'Bestehende Adresse suchen.
                    '
                    subjektIDGecko = Import.AdressIDGecko(fi, m_dtAdressReferenzen, "")
                    ' Owners whose subject has no gecko address, or several ("none"), are left out
                    ' because Besitzer needs a gecko address ID.
                    If subjektIDGecko.Length = 0 Then Continue For
                    If subjektIDGecko = "none" Then Continue For

                    'Zum Besitzer die Postadresse (Zustelladresse) einfügen.
                    '20.06.2018, Retrieve Zustell_ID_Subjekt from "ObjektEigentum"
                    'zusätzlich Schnittstellen Views mit Adresstyp für ZustellID
                    '
                    subjektID = ""
                    ' The interface looks up the delivery subject by object and ownership sequence
                    ' number; the base table carries it in the ownership row, where a delivery
                    ' subject equal to the owner counts as none.
                    If m_UseDbSchnittstelle Then  'inkl. access Tabellen
                        Dim laufNrEigentum As String = Format.ToString(dr("LaufNr_Eigentum"))
                        subjektID = ZustellIDSubjekt(ss, laufNrEigentum, fi)
                    Else
                        subjektID = Format.ToString(dr("Zustell_ID_Subjekt"))
                        If subjektID.Length Then
                            If subjektID = fi Then subjektID = ""
                        End If
                    End If

                    If subjektID.Length Then
                        ' A delivery subject writes a post address onto the owner's address.
                        ' Otherwise an existing post address is deleted, and a failed delete does
                        ' not stop the import.
                        SaveZustellSubjekt(subjektIDGecko, subjektID)
                    Else
                        'Delete Postadresse.
                        '
                        If Kontakte.HasPostAdresse(subjektIDGecko, m_ConnectGecko) Then
                            msg = Kontakte.Delete(subjektIDGecko, "P", "Postadresse", m_ConnectGecko)
                            If msg.Length Then msg = ""
                        End If
                    End If

                    'Insert Owner record
                    '
                    eigentumsART = Format.ToString(dr("EigentumsArt"))
                    Dim teilZ As Integer = 0
                    If Validation.IsInteger(dr("AnteilZaehler")) Then teilZ = CInt(dr("AnteilZaehler"))
                    Dim teilN As Integer = 0
                    If Validation.IsInteger(dr("AnteilNenner")) Then teilN = CInt(dr("AnteilNenner"))

                    'Korrektur Zähler für Anteile in Unterobjekt
                    If Not dtOzT Is Nothing Then
                        Dim filter As String = "ID_UnterObjekt=" & ss
                        Dim drOzT() As DataRow = dtOzT.Select(filter)
                        If drOzT.Length Then
                            Dim drKorr As DataRow = drOzT(0)
                            If Not teilN = 0 And _
                            Validation.IsInteger(drKorr("AnteilZaehler")) And _
                            Validation.IsInteger(drKorr("AnteilNenner")) Then
                                teilZ = CInt((CInt(drKorr("AnteilZaehler")) / teilN) * teilZ)
                                teilN = CInt(drKorr("AnteilNenner"))
                            End If
                        End If
                    End If
                    Dim itemE = New Karteien.Grundeigentümer.Eigentümer.Item
                    itemE.ParzelleID = parzID
                    itemE.EigentümerID = subjektIDGecko
                    '20.06.2018, Konvertieren des Codes Eigentumsart
                    itemE.EigentumsArt = Karteien.Grundeigentümer.GetEigentumsart("NEST", eigentumsART)
                    itemE.AnteilZähler = teilZ
                    itemE.AnteilNenner = teilN
                    msg = itemE.Save(m_BenutzerID, m_ConnectGecko)
                    If msg.Length Then Return msg
                Next
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Collects valid sub-objects in two levels. First the direct sub-objects of the main
        ''' object are read, leaving out the main object and inactive ones. Then the sub-objects of
        ''' those plus the main object are read, and any valid ID not already in the first result is
        ''' added.
        ''' </summary>
        Private Function GetUnterobjekte(strObjektID_Hauptparzelle As String, schemaName As String, tObjZuordnung As String, tObjekt As String, tParzelle As String) As List(Of String)
            Dim l As New List(Of String)
            Dim sql As String
            Dim conn As String
            Dim dt As DataTable
            Dim listOfID As List(Of String)

            dt = Nothing
            conn = m_ConnectNestObjekt1
            If m_UseNestReleaseAb2021 Then conn = m_ConnectNest

            listOfID = New List(Of String)
            listOfID.Add(strObjektID_Hauptparzelle)
            sql = GetSqlForObjekte(listOfID, False, schemaName, tObjZuordnung, tObjekt, tParzelle)
            If sql.Length Then
                'First get all unterobjekt
                dt = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)

                If Not dt Is Nothing Then
                    l = AddObjektID(dt, strObjektID_Hauptparzelle, Nothing)
                End If
            End If

            '4.22.000: New strasse and strasse from/to on gecko(Picklist)
            '   (Reason DB und anderes Verzeichnis im Unterobjekt ergeben keine differenz)
            '
            Dim dtNeu As DataTable
            If l.Count Then
                If dt Is Nothing Then Return l

                'Get all neubauobjekte
                listOfID = l
                If Not listOfID.Contains(strObjektID_Hauptparzelle) Then
                    listOfID.Add(strObjektID_Hauptparzelle)
                End If
                sql = GetSqlForObjekte(listOfID, False, schemaName, tObjZuordnung, tObjekt, tParzelle)
                If sql.Length Then
                    ' Because the main object is queried again, its direct sub-objects come back
                    ' as well. The Select against the first result keeps them from being added a
                    ' second time, and it also rejects IDs that appeared there as inactive.
                    dtNeu = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)

                    For Each dr As DataRow In dtNeu.Rows
                        Dim objID As String = Format.ToString(dr("ObjektID"))
                        Dim gültigVon As String = Format.ToString(dr("GueltigVon"))
                        Dim gültigBis As String = Format.ToString(dr("GueltigBis"))
                        Dim s As String = CheckObjektGültigkeit(objID, gültigVon, gültigBis)
                        If s.Length Then
                            Dim u As String = "ObjektID=" & s
                            Dim da() As DataRow = dt.Select(u)
                            If da.Length = 0 Then l.Add(s)
                        End If
                    Next
                End If
            End If

            Return l
        End Function

        ''' <summary>
        ''' Finds objects to which the main object is attached as a subject-dinglich sub-object.
        ''' Their parents come first, then the valid sub-objects of those parents. An empty first
        ''' result returns at once, because GetSqlForObjekte yields no query for an empty list.
        ''' </summary>
        Private Function GetUnterobjekteForSubjektDinglich(strObjektID_Hauptparzelle As String, schemaName As String, tObjZuordnung As String, tObjekt As String, tParzelle As String) As List(Of String)
            'Prüfen ob Subjektdingliche Unterparzelle(n) existieren.
            'Behandlung als erstes und/oder zweites Unterobjekt
            Dim sql As String
            Dim conn As String
            Dim dt As DataTable
            Dim l As New List(Of String)

            'First check: Subjektdingliches Objekt als erstes Unterobjekt
            '
            Dim objListe As New List(Of String)
            objListe.Add(strObjektID_Hauptparzelle)
            sql = GetSqlForObjekte(objListe, True, schemaName, tObjZuordnung, tObjekt, tParzelle)
            If sql.Length = 0 Then Return l

            conn = m_ConnectNestObjekt1
            If m_UseNestReleaseAb2021 Then conn = m_ConnectNest
            dt = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)
            If dt Is Nothing Then Return l
            l = AddObjektID(dt, strObjektID_Hauptparzelle, Nothing)

            'Second check: Subjektdingliches Objekt als zweites Unterobjekt
            '
            sql = GetSqlForObjekte(l, False, schemaName, tObjZuordnung, tObjekt, tParzelle)
            If sql.Length = 0 Then Return l

            Dim dt2 As DataTable = DataLayer.GetData(sql, Nothing, conn, pt, "", Nothing)
            If dt2 Is Nothing Then Return l
            ' Passing l as the existing list appends to that same list, so IDs found in the first
            ' step are not repeated.
            l = AddObjektID(dt2, strObjektID_Hauptparzelle, l)
            Return l
        End Function

        ''' <summary>
        ''' Get sql for all related objects for the gesamt parzelle.
        ''' </summary>
        ''' <param name="listOfObjektID"></param>
        ''' <param name="forSubjektDinglichesObjekt"></param>
        ''' <param name="schemaName"></param>
        ''' <param name="tObjZuordnung"></param>
        ''' <param name="tObjekt"></param>
        ''' <param name="tParzelle"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSqlForObjekte(listOfObjektID As List(Of String), forSubjektDinglichesObjekt As Boolean, schemaName As String, tObjZuordnung As String, tObjekt As String, tParzelle As String) As String
            ' With forSubjektDinglichesObjekt the query runs upward: it returns parent IDs for the
            ' given sub-objects with ZuordSubjDingl=1. Otherwise it returns the sub-objects of the
            ' given parents. In both cases the object-type filter applies to the sub-object joined
            ' through ID_UnterObjekt, and an empty list yields an empty string.
            Dim objIDs As String = ""
            For Each objID In listOfObjektID
                objIDs &= SqlZahl(objID) & ","
            Next
            If objIDs.Length = 0 Then Return ""
            ' The trailing comma is cut, e.g. "12,15," becomes "(12,15)"; a non-numeric ID ends up
            ' as NULL through SqlZahl.
            objIDs = "(" & objIDs.Substring(0, objIDs.Length - 1) & ")"

            Dim sql As String
            If m_UseDbSchnittstelle Then
                sql = "SELECT "
                If forSubjektDinglichesObjekt Then
                    sql &= "oz.ID_UeberObjekt As ObjektID"
                Else
                    sql &= "oz.ID_UnterObjekt As ObjektID"
                End If
                sql &= ", oz.GueltigVon"
                sql &= ", oz.GueltigBis"

                sql &= " FROM " & schemaName & tObjZuordnung & " AS oz"
                sql &= " INNER JOIN " & schemaName & tParzelle & " AS p"
                sql &= " ON (oz.ID_UnterObjekt=p.ID_Objekt)"

                sql &= " WHERE p.Objekttyp_Cd IN " & m_InRangeObjektTYP
                If forSubjektDinglichesObjekt Then
                    sql &= " AND oz.ID_UnterObjekt IN " & objIDs
                    sql &= " AND oz.ZuordSubjDingl=1"
                Else
                    sql &= " AND oz.ID_UeberObjekt IN " & objIDs
                End If

                sql &= " ORDER BY oz.ID_UnterObjekt"
            Else
                sql = "SELECT "
                If forSubjektDinglichesObjekt Then
                    sql &= "oz.ID_UeberObjekt As ObjektID"
                Else
                    sql &= "oz.ID_UnterObjekt As ObjektID"
                End If
                sql &= ", oz.GueltigVon"
                sql &= ", oz.GueltigBis"

                sql &= " FROM " & schemaName & tObjZuordnung & " AS oz"
                sql &= " INNER JOIN " & schemaName & tObjekt & " AS o"
                sql &= " ON (oz.ID_UnterObjekt=o.ID_Objekt)"

                sql &= " WHERE o.Objekttyp IN " & m_InRangeObjektTYP
                If forSubjektDinglichesObjekt Then
                    sql &= " AND oz.ID_UnterObjekt IN " & objIDs
                    sql &= " AND oz.ZuordSubjDingl=1"
                Else
                    sql &= " AND oz.ID_UeberObjekt IN " & objIDs
                End If
                If forSubjektDinglichesObjekt Then
                    sql &= " ORDER BY oz.ID_UeberObjekt"
                Else
                    sql &= " ORDER BY oz.ID_UnterObjekt"
                End If
            End If
            Return sql
        End Function

        ''' <summary>
        ''' Returns a list of object id for active objects.
        ''' </summary>
        ''' <param name="dtObjekte"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function AddObjektID(dtObjekte As DataTable, strObjektID_Hauptparzelle As String, Optional ByVal alVorhandeneObjektId As List(Of String) = Nothing) As List(Of String)
            ' Keeps IDs that pass CheckObjektGültigkeit and differ from the main object. With an
            ' existing list the new IDs are appended to that same list and checked against it,
            ' which also prevents repeats within this table.
            Dim l As New List(Of String)
            If Not alVorhandeneObjektId Is Nothing Then l = alVorhandeneObjektId

            Dim S1 As String
            Dim gültigVon As String
            Dim gültigBis As String
            Dim objektID As String
            For Each drN As DataRow In dtObjekte.Rows
                objektID = Format.ToString(drN("ObjektID"))
                gültigVon = Format.ToString(drN("GueltigVon"))
                gültigBis = Format.ToString(drN("GueltigBis"))
                S1 = CheckObjektGültigkeit(objektID, gültigVon, gültigBis)
                If S1.Length Then
                    If Not S1 = strObjektID_Hauptparzelle Then
                        If Not alVorhandeneObjektId Is Nothing Then
                            If alVorhandeneObjektId.IndexOf(S1) = -1 Then
                                l.Add(S1)
                            End If
                        Else
                            l.Add(S1)
                        End If
                    End If
                End If
            Next

            Return l
        End Function

        ''' <summary>
        ''' Returns the objekt_id or "" for invalid ojects,.
        ''' </summary>
        ''' <param name="objektID"></param>
        ''' <param name="gültigVon"></param>
        ''' <param name="gültigBis"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CheckObjektGültigkeit(objektID As String, gültigVon As String, gültigBis As String) As String
            ' An end date today or earlier makes the object invalid; the start date is only
            ' checked when there is no valid end date. Example: end tomorrow is kept, end today is
            ' dropped, no end but start tomorrow is dropped.
            If Validation.IsDate(gültigBis) Then
                If CDate(gültigBis) <= Date.Today Then
                    objektID = ""
                End If
            ElseIf Validation.IsDate(gültigVon) Then
                If CDate(gültigVon) > Date.Today Then
                    objektID = ""
                End If
            End If
            Return objektID
        End Function

        ''' <summary>
        ''' Add records into datatable dtCurrentEigentümer
        ''' </summary>
        ''' <param name="dt">datatable</param>
        ''' <param name="dtCurrentEigentümer">datatable</param>
        ''' <returns>datatable</returns>
        ''' <remarks></remarks>
        Private Function AddEigentümer(dt As DataTable, dtCurrentEigentümer As DataTable) As DataTable
            ' Appends the current ownerships of dt to dtCurrentEigentümer with the same validity
            ' rule as SaveRecordEigentümer. The target table must already have the columns set
            ' here, including SterbeDatum_Subjekt; the filled table is returned.
            Dim adresses() As DataRow
            Dim insertable As Boolean
            For Each dr As DataRow In dt.Rows
                Dim subjektID As String = Format.ToString(dr("ID_Subjekt"))
                insertable = True
                If Validation.IsDate(dr("EigentumBIS")) Then
                    Dim d As Date = CDate(dr("EigentumBIS"))
                    If d <= Date.Today Then insertable = False
                ElseIf Validation.IsDate(dr("EigentumVON")) Then
                    If CDate(dr("EigentumVON")) > Date.Today Then insertable = False
                End If

                If insertable Then
                    Dim drNewRow As DataRow = dtCurrentEigentümer.NewRow
                    drNewRow("AdrNrExtern") = subjektID
                    drNewRow("ID_Objekt") = dr("ID_Objekt")
                    drNewRow("EigentumVON") = dr("EigentumVON")
                    drNewRow("EigentumBIS") = dr("EigentumBIS")
                    drNewRow("AnteilZaehler") = dr("AnteilZaehler")
                    drNewRow("AnteilNenner") = dr("AnteilNenner")
                    drNewRow("LaufNr_Eigentum") = dr("LaufNr_Eigentum")
                    drNewRow("EigentumsArt") = dr("EigentumsArt")

                    drNewRow("SterbeDatum_Subjekt") = ""
                    Dim s As String = "AdrNrExtern=" & subjektID
                    adresses = Me.m_dtExterneAdressen.Select(s)
                    If Not adresses Is Nothing Then
                        If adresses.Length Then
                            Dim drAdresse As DataRow = adresses(0)
                            drNewRow("SterbeDatum_Subjekt") = Format.ToString(drAdresse("SterbeDatum"))
                        End If
                    End If

                    dtCurrentEigentümer.Rows.Add(drNewRow)
                End If
            Next
            Return dtCurrentEigentümer
        End Function

        ''' <summary>
        ''' Zustellpersonen subjekt_id (wenn anders als Eigentümer) anhand pObjektID, pLaufNrEigentum und pCurrentSubjektID suchen.
        ''' </summary>
        ''' <param name="pObjektID"></param>
        ''' <param name="pLaufNrEigentum"></param>
        ''' <param name="pCurrentSubjektID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ZustellIDSubjekt(pObjektID As String, pLaufNrEigentum As String, pCurrentSubjektID As String) As String
            'Im EigentumsExport die Subjektzustellidentifikation bestimmen,
            'wenn es eine Zustellung aus der Schnittstelle gibt und nicht gerade der Eigentümer zustellt
            Dim useOldFields As Boolean = False
            ' Whenever the current date is on or after firstReleaseDate, useOldFields becomes
            ' True, which leaves the validity columns out of the query and skips the date checks
            ' below.
            Dim dateToday As Date = Date.Today.Date
            Dim firstReleaseDate = New Date(2016, 2, 1)
            If dateToday >= firstReleaseDate Then
                useOldFields = True
            End If

            Dim zustellSubjektID As String = ""
            Dim abfrage As String = ""
            Dim schema As String = ""
            Dim tableName As String = viewName_Zustelladressen1
            ' The release-2021 view is read from the interface schema or the Objekt schema
            ' depending on m_UseDbSchnittstelle; otherwise the default view is read without a
            ' schema.
            If m_UseNestReleaseAb2021 Then
                tableName = "VR_EigZustell_talrodor"
                If m_UseDbSchnittstelle Then
                    schema = m_SchemaSchnittstelle
                Else
                    schema = m_SchemaObjekt
                End If
            End If

            abfrage = "SELECT "
            abfrage &= "t.Zustell_ID_Subjekt"
            If useOldFields = False Then
                abfrage &= ", t.GueltigVon"
                abfrage &= ", t.GueltigBis"
            End If

            abfrage &= " FROM " & schema & tableName & " AS t"
            abfrage &= " WHERE t.ID_Objekt=" & SqlZahl(pObjektID)
            abfrage &= " AND t.LaufNr_Eigentum=" & SqlZahl(pLaufNrEigentum)
            ' The highest sequence number comes first, and the loop takes the first acceptable
            ' row.
            abfrage &= " ORDER BY t.SequenzNr DESC"
            Dim conn As String = m_ConnectNestObjekt1
            If m_UseNestReleaseAb2021 Then conn = m_ConnectNest
            Dim dtZustellPerson As DataTable = DataLayer.GetData(abfrage, Nothing, conn, pt, "", Nothing)
            If Not dtZustellPerson Is Nothing Then
                For Each dr As DataRow In dtZustellPerson.Rows
                    Dim insertable As Boolean = True
                    If Not useOldFields Then
                        Dim gültigVon As String = Format.ToString(dr("GueltigVon"))
                        Dim gültigBis As String = Format.ToString(dr("GueltigBis"))
                        ' A start after today or an end before today rejects a row; unlike
                        ' CheckObjektGültigkeit, an end date of today still counts as valid here.
                        If Validation.IsDate(gültigVon) AndAlso CDate(gültigVon) > Date.Today Then
                            insertable = False
                        End If
                        If insertable AndAlso Validation.IsDate(gültigBis) AndAlso CDate(gültigBis) < Date.Today Then
                            insertable = False
                        End If
                    End If
                    If insertable Then
                        Dim s As String = Format.ToString(dr("Zustell_ID_Subjekt"))
                        ' A delivery subject equal to the owner is ignored, so an empty result
                        ' means the owner receives the mail itself.
                        If s.Length AndAlso Not s = pCurrentSubjektID Then
                            zustellSubjektID = s
                            Exit For
                        End If
                    End If
                Next
            End If

            Return zustellSubjektID
        End Function

        Private Function TableExists(pTableName As String, colName As String, connectString As String) As Boolean
            ' The column name is passed along, so the check also requires that column to exist in
            ' the table.
            Return DataLayer.DbTableExists(pTableName, connectString, pt, colName)
        End Function

        ''' <summary>
        ''' Returns the value as a numeric SQL literal, or NULL if it is not an integer number.
        ''' </summary>
        Private Shared Function SqlZahl(value As String) As String
            ' NumberStyles.Integer accepts surrounding blanks and a leading sign but no decimal
            ' point. Examples: " 42" gives "42", "007" gives "7", "-7" gives "-7", while "4.5" or
            ' "" give "NULL". The parsed value is written back, so only a plain number reaches the
            ' SQL text.
            Dim n As Decimal
            If Decimal.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                Return n.ToString(CultureInfo.InvariantCulture)
            End If
            Return "NULL"
        End Function

		''' <summary>
		''' Import records from external system 'Buchungen'.
		''' </summary>
		''' <remarks></remarks>
		Public Class BuchungenFIBU
			''' <summary>
			''' Path of the export file to read.
			''' </summary>
			Private m_ConnectFileExtern As String = ""
            Private m_ConnectGecko As String = ""

            ''' <summary>
            ''' Objekt wird von der Klasse gecko.lib.umsystem.BuchungenFIBU aufgerufen.
            ''' </summary>
            ''' <param name="pImportFile"></param>
            ''' <param name="connectStringGecko"></param>
            ''' <remarks></remarks>
            Friend Sub New(pImportFile As String, connectStringGecko As String)
                ' The file path and gecko connection are the only state; GetData reads them on
                ' every call.
                m_ConnectFileExtern = pImportFile
                m_ConnectGecko = connectStringGecko
            End Sub

            ''' <summary>
            ''' Fills pRückgabe.Buchungen from a .csb export and returns the same object. Errors are
            ''' reported in pRückgabe.ErrorMessage, and rows already added before an exception stay
            ''' in the table.
            ''' </summary>
            Friend Function GetData(pFallBereichID As String, pRückgabe As Umsystem.BuchungenFIBU.ImportResult) As Umsystem.BuchungenFIBU.ImportResult

                ' Only paths ending in ".csb" are read; the check is case-sensitive, so ".CSB"
                ' gets the unsupported-format message.
                If m_ConnectFileExtern.EndsWith(".csb") Then 'nest lieferte CBS-Datei(nicht die Beispieldatei). Also künstliche Zuordnung der Felder.
                    Try
                        Dim dt As DataTable = gecko.runtime.myBase.ReadFromTextFileToDataTable(m_ConnectFileExtern, False, ",", False, "'")
                        If dt Is Nothing Then
                            pRückgabe.ErrorMessage = "DataTable aus Datei " & m_ConnectFileExtern & " konnte nicht erstellt werden."
                            Return pRückgabe
                        End If

                        With dt
                            'Getestet nest CH:
                            .Columns(2).ColumnName = "DATUM"
                            .Columns(3).ColumnName = "KONTO"
                            .Columns(4).ColumnName = "GEGENKONTO"
                            .Columns(5).ColumnName = "BUCHTEXT"
                            .Columns(6).ColumnName = "BETRAG"
                            .Columns(8).ColumnName = "SH_CODE"        'Nicht verwendet
                            .Columns(9).ColumnName = "EBENE2"
                            .Columns(27).ColumnName = "EINZELKONTO"
                        End With

                        'Sort by EINZELKONTO
                        Dim s = "EBENE2='953000' AND EINZELKONTO<>'0'"
                        Dim dv As New DataView(dt)
                        dv.RowFilter = s
                        dv.Sort = "EINZELKONTO"
                        Dim oldKonto As String = ""
                        Dim subjektID As String = ""

                        'Update EINZELKONTO and EINZELNAMEN for export records '95' and subjekt or adresse_id
                        For Each dr As DataRow In dv.ToTable.Rows
                            Dim einzelkonto As String = Format.ToString(dr("EINZELKONTO"))
                            If einzelkonto.Length AndAlso Not einzelkonto = "0" Then
                                If Not einzelkonto = oldKonto Then
                                    ' The found subject is reused for the following rows of the
                                    ' same account; an empty result skips all of them.
                                    subjektID = Adresse.IdByDebitorenNr(einzelkonto, m_ConnectGecko)
                                End If
                                If subjektID.Length Then
                                    Dim s2 As String = ""
                                    Dim s1 As String = Format.ToString(dr("DATUM"))
                                    If Validation.IsDate(s1) Then s2 = CDate(s1).ToString("dd.MM.yyyy")
                                    Dim konto As String = Format.ToString(dr("KONTO"))
                                    Dim buchtext As String = Format.ToString(dr("BUCHTEXT"))
                                    Dim sh_code As String = Format.ToString(dr("SH_CODE"))
                                    Dim betrag As Double = 0
                                    s1 = Format.ToString(dr("BETRAG"))
                                    If Validation.IsDouble(s1) Then betrag = CDbl(s1)
                                    ' Amounts are negated for accounts starting with 3 on code "H"
                                    ' and for accounts starting with 4 on code "S". Example:
                                    ' account "3100", code "H", amount 250 gives -250.
                                    If konto.StartsWith("3") Then
                                        If sh_code = "H" Then betrag *= -1
                                    ElseIf konto.StartsWith("4") Then
                                        If sh_code = "S" Then betrag *= -1
                                    End If
                                    ' Rows without a valid date are skipped; the date is stored as
                                    ' dd.MM.yyyy.
                                    If s2.Length Then
                                        Dim nrow As DataRow = pRückgabe.Buchungen.NewRow
                                        nrow("Kostenart") = "WSH"
                                        nrow("Soll_Konto") = konto
                                        nrow("Einzelkonto") = einzelkonto
                                        nrow("Datum") = s2
                                        nrow("Betrag") = betrag.ToString

                                        ' Apostrophes are removed from the booking text.
                                        nrow("Buchungstext") = buchtext.Replace("'", "")

                                        pRückgabe.Buchungen.Rows.Add(nrow)
                                    End If
                                End If
                            End If

                            oldKonto = einzelkonto
                        Next


                    Catch ex As Exception
                        Dim msg As String = "Stelle sicher, dass Sie eine wohlformatierte Exportdatei verwenden."
                        msg &= Environment.NewLine & Environment.NewLine
                        msg &= "Fehlermeldung:" & Environment.NewLine & ex.Message
                        pRückgabe.ErrorMessage = msg
                    End Try
                Else
                    pRückgabe.ErrorMessage = "Exportieren Sie die Daten als csb-Datei. Andere Formate werden nicht unterstützt."
                End If
                Return pRückgabe
            End Function
        End Class
    End Class
End Namespace
