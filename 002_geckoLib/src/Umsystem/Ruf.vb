' Imports subjects, parcels and parcel ownership from spreadsheet or text exports into the gecko
' database. A constructor fixes which register to process, or none for a batch run. Start loads
' the shared lookup tables and the known address references, then handles each chosen register in
' turn: SetConfiguration reads its file and column mapping, the file becomes a DataTable, the rows
' are filtered and they go to UpdateAdressen, UpdateEigentümer or UpdateParzellen. Those call
' SaveRecordAdresse and SaveRecordParzelle for each row, which share the colName mapping, the
' split flags and the in-memory address reference table. Start must run first, because it fills
' the connection, the client parameters and the lookup tables that the savers read. Problems come
' back as non-empty message strings, and the run stops at the first message that reaches Start.
Namespace Umsystem

    Public Class Ruf

        ''' <summary>
        ''' True when the first constructor gets isBatch; Start then reads the connection string
        ''' from the configuration file instead of using the one passed in.
        ''' </summary>
        Private m_IsBatchJob As Boolean = False
        Private m_ConnectGecko As String = ""
        ''' <summary>
        ''' User ID handed to every Save and UpdateHerkunft call in this class.
        ''' </summary>
        Private m_BenutzerID As String = "IMPORT"
        ''' <summary>
        ''' Client parameters of group BAKO, loaded in Start. GetParzelleID and UpdateEigentümer
        ''' read BakoBfsNr and BakoParzelleIdExtend from it, so it must be loaded before any row is
        ''' processed.
        ''' </summary>
        Private m_geckoParamsBako As Karteien.Mandant.CurrentParameter
        Private m_xlsFileName As String = String.Empty
        Private m_xlsTableName1 As String = String.Empty
        ''' <summary>
        ''' Pairs of gecko address ID and external address number (columns ID and AdrNrExt).
        ''' SaveRecordAdresse looks subjects up here and appends a row for each address it creates,
        ''' so a later source row with the same external number in the same run updates that address
        ''' instead of creating a second one.
        ''' </summary>
        Private m_dtAdressReferenzen As DataTable
        ''' <summary>
        ''' Country and civil-status code tables loaded once in Start; SaveRecordAdresse maps source
        ''' codes to gecko codes through them with Vars.GetGeckoCode.
        ''' </summary>
        Private m_dtLändercodes As DataTable
        Private m_dtZivilstandcodes As DataTable


        ''' <summary>
        ''' Module, case and area passed to Import.SetRangeAdressID; the range filter is requested
        ''' only when the case ID is non-empty.
        ''' </summary>
        Private m_strModulID As String = ""
        Private m_strFallID As String = ""
        Private m_strFallBereichID As String = ""
        ''' <summary>
        ''' Used as the right side of an In expression in DataTable.Select, so it must already hold
        ''' a parenthesised value list.
        ''' </summary>
        Private m_InRangeSubjektID As String = ""
        Private m_InRangeAdressID As String = ""
        ''' <summary>
        ''' Parcel IDs from the ownership constructor; Start turns them into m_InRangeParzelleID to
        ''' filter the source rows.
        ''' </summary>
        Private m_ArrayParzelleID As List(Of String)
        ''' <summary>
        ''' Quoted list built in Start, e.g. ('12','O''1'), with single quotes doubled for the
        ''' Select filter.
        ''' </summary>
        Private m_InRangeParzelleID As String = ""
        ''' <summary>
        ''' When True, owners no longer listed in the source are deleted; otherwise they are set
        ''' inactive.
        ''' </summary>
        Private m_DeleteExistingEigentümer As Boolean = False
        ''' <summary>
        ''' Split flags set by SetConfiguration from the column mapping. They tell
        ''' SaveRecordParzelle and SaveRecordAdresse to pull postcode or house number out of a
        ''' combined field.
        ''' </summary>
        Private m_SplitPlzAndOrt_Parzelle As Boolean = False
        Private m_SplitStrasseAndNr_Parzelle As Boolean = False
        Private m_SplitPlzAndOrt_Adresse As Boolean = False

        ''' <summary>
        ''' Current register name. A constructor sets it, and the Start loop overwrites it with each
        ''' register before calling SetConfiguration, which tests this field for most of its
        ''' choices.
        ''' </summary>
        Private m_strRegister As String = String.Empty
        Private Const registerEIGENTUM = "eigentum"
        Private Const registerPARZELLE = "parzelle"
        Private Const registerEINWOHNER = "einwohner"
        Private Const registerADRESSE = "adresse"

        ''' <summary>
        ''' Source column names for the current register, filled by SetConfiguration from the
        ''' ObjektDef mapping; an empty entry means that column is not imported.
        ''' </summary>
        Private colName As colNames
        Private Structure colNames
            Public SubjektID As String
            Public SubjektName As String
            Public SubjektTitel As String
            Public SubjektVorname As String
            Public SubjektAnrede As String
            Public SubjektAdresszusatz As String
            Public SubjektStrasse As String
            Public SubjektStrassenNr As String
            Public SubjektPlz As String
            Public SubjektOrt As String
            Public SubjektAHVNrAlt As String
            Public SubjektAHVNrNeu1 As String
            Public SubjektZivilstand As String
            Public SubjektGebDatum As String
            Public SubjektNation As String
            Public SubjektHeimatort As String
            Public SubjektAnteil As String
            Public ObjektID As String
            Public ObjektStammParzelle As String
            Public ObjektGebNr As String
            Public ObjektKastasterwert As String
            Public ObjektStrasse As String
            Public ObjektStrassenNr As String
            Public ObjektOrt As String
        End Structure

        ''' <summary>
        ''' Outside batch mode this imports the resident register with the given connection. In
        ''' batch mode connection and register stay empty, so Start reads the connection from the
        ''' INI file and, without a file name, processes all four registers.
        ''' </summary>
        Public Sub New(ByVal isBatch As Boolean, ByVal connectStringGecko As String)
            m_IsBatchJob = isBatch
            If Not isBatch Then
                m_ConnectGecko = connectStringGecko
                m_strRegister = registerEINWOHNER
            End If
        End Sub

        ''' <summary>
        ''' Imports residents and addresses limited to the subject and address range that Start
        ''' fetches for this module, case and area.
        ''' </summary>
        Public Sub New(ByVal modulID As String, ByVal fallID As String, ByVal bereichID As String, ByVal connectStringGecko As String)
            m_strRegister = registerEINWOHNER
            m_strModulID = modulID
            m_strFallID = fallID
            m_strFallBereichID = bereichID
            m_ConnectGecko = connectStringGecko
        End Sub
        ''' <summary>
        ''' With boolUpdateEigentümer set, imports ownership limited to the listed parcels.
        ''' Otherwise it imports the parcel register, and the list is not kept, so every row is
        ''' used.
        ''' </summary>
        Public Sub New(ByVal listOfParzellenIDs As List(Of String), ByVal boolUpdateEigentümer As Boolean, ByVal boolDeleteExistingEigentümer As Boolean, ByVal connectStringGecko As String)
            If boolUpdateEigentümer Then
                m_strRegister = registerEIGENTUM
                m_DeleteExistingEigentümer = boolDeleteExistingEigentümer
                m_ArrayParzelleID = listOfParzellenIDs
            Else
                m_strRegister = registerPARZELLE
            End If
            m_ConnectGecko = connectStringGecko
        End Sub
        ''' <summary>
        ''' Returns an empty string on success, or the first error message from configuration, file
        ''' reading or saving.
        ''' </summary>
        Public Function Start(ByVal configFileGecko As String, fileNameToImport As String, Optional ByVal pIsFremdadressen As Boolean = False) As String
            Dim errTxt As String = ""

            If m_IsBatchJob Then
                ' Batch runs take the connection from key pConnect in section SYSTEM of the
                ' configuration file; an empty value ends the run before anything is loaded.
                m_ConnectGecko = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SYSTEM", "pConnect", "", configFileGecko)
                If m_ConnectGecko.Length = 0 Then
                    Return "Connection to gecko DB not defined."
                End If
            End If

            ' Loaded once per call and shared by every register processed below.
            m_geckoParamsBako = New gecko.lib.Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.BAKO, m_ConnectGecko, False)
            m_dtLändercodes = gecko.lib.Karteien.Land.ToQueryTableUmsysteme(m_ConnectGecko)
            m_dtZivilstandcodes = gecko.lib.Karteien.InternCode.LoadCodes("ZIVILSTAND", True, m_ConnectGecko, "", False)


            If Not m_strFallID.Length = 0 Then
                ' Import keeps the range in shared fields, so they are copied right after
                ' SetRangeAdressID and before any later Import call could change them.
                Import.SetRangeAdressID(m_strModulID, m_strFallID, m_strFallBereichID, m_ConnectGecko)
                m_InRangeSubjektID = Import.m_InRangeSubjektID
                m_InRangeAdressID = Import.m_InRangeAdressID
            End If
            ' Loaded for the address range when one was set; SaveRecordAdresse both reads this
            ' table and adds to it.
            m_dtAdressReferenzen = Import.GetAdressReferenzen(m_InRangeAdressID, m_ConnectGecko, "", False)

            ' Register choice, for example: with a file and Fremdadressen on a resident import,
            ' only adresse runs. With no file and register einwohner or adresse, both run, each
            ' with its own configured file. A batch run with no file keeps all four, in this
            ' order.
            Dim arrRegisters = {registerEINWOHNER, registerADRESSE, registerPARZELLE, registerEIGENTUM}
            If fileNameToImport.Length > 0 Then
                ReDim arrRegisters(0)
                If m_strRegister = registerEINWOHNER And pIsFremdadressen = True Then
                    arrRegisters(0) = registerADRESSE
                Else
                    arrRegisters(0) = m_strRegister
                End If
            ElseIf m_strRegister.Length <> 0 Then
                If m_strRegister = registerADRESSE Or m_strRegister = registerEINWOHNER Then
                    ReDim arrRegisters(1)
                    arrRegisters(0) = registerEINWOHNER
                    arrRegisters(1) = registerADRESSE
                Else
                    ReDim arrRegisters(0)
                    arrRegisters(0) = m_strRegister
                End If
            End If

            For e = 0 To arrRegisters.Length - 1
                m_strRegister = arrRegisters(e)
                ' m_strRegister is set first because SetConfiguration checks that field, not only
                ' its parameter, to pick keys and columns.
                errTxt = SetConfiguration(arrRegisters(e), configFileGecko, fileNameToImport)
                ' "99" means the INI names no source file for this register, so it is skipped
                ' without error.
                If errTxt = "99" Then
                    errTxt = ""
                    Continue For
                ElseIf errTxt.Length <> 0 Then
                    Exit For
                End If
                Dim objTable1 As DataTable = Nothing

                ' The file extension decides the reader: .txt and .csv go to the text reader,
                ' anything else opens as Excel with the configured table name.
                If m_xlsFileName.ToLower.EndsWith(".txt") Or m_xlsFileName.ToLower.EndsWith(".csv") Then
                    objTable1 = gecko.lib.Runtime.Umgebung.ReadFromTextFileToDataTable(m_xlsFileName, True, "", "")
                    If objTable1 Is Nothing Then
                        errTxt = "DataTable aus Textdatei konnte nicht erstellt werden."
                        Exit For
                    End If
                Else
                    Dim resultExcel1 As Import.ConnectExcel = Import.OpenExcelFile(m_xlsFileName, m_xlsTableName1, configFileGecko)
                    If resultExcel1.DataTable Is Nothing Then
                        errTxt = "DataTable " & m_xlsTableName1 & " konnte nicht erstellt werden."
                        Exit For
                    End If
                    objTable1 = resultExcel1.DataTable
                End If

                ' Row selection order: the subject range when set, else the parcel list when
                ' given, else every row of the table.
                Dim rows() As DataRow
                If m_InRangeSubjektID.Length <> 0 Then
                    Dim fltr1 = colName.SubjektID & " In " & m_InRangeSubjektID
                    rows = objTable1.Select(fltr1)
                ElseIf m_ArrayParzelleID IsNot Nothing Then
                    ' Blank entries are skipped. For the IDs 12 and O'1 the list becomes
                    ' ('12','O''1').
                    For i As Integer = 0 To m_ArrayParzelleID.Count - 1
                        Dim parzVar1 As String = gecko.lib.Runtime.Check.IsVar(m_ArrayParzelleID(i))
                        If parzVar1.Length <> 0 Then
                            m_InRangeParzelleID &= "'" & parzVar1.Replace("'", "''") & "',"
                        End If
                    Next
                    If m_InRangeParzelleID.Length <> 0 Then
                        m_InRangeParzelleID = m_InRangeParzelleID.Substring(0, m_InRangeParzelleID.Length - 1)
                        m_InRangeParzelleID = "(" & m_InRangeParzelleID & ")"
                    End If
                    Dim fltr1 = ""
                    ' With no usable parcel ID the filter stays empty, and Select with an empty
                    ' filter returns all rows.
                    If m_InRangeParzelleID.Length <> 0 Then
                        fltr1 = colName.ObjektID & " In " & m_InRangeParzelleID
                        ' When a Stammparzelle column is mapped, rows also match through their
                        ' parent parcel number.
                        If colName.ObjektStammParzelle.Length <> 0 Then
                            fltr1 &= " Or " & colName.ObjektStammParzelle & " In " & m_InRangeParzelleID
                        End If
                    End If
                    rows = objTable1.Select(fltr1)
                Else
                    rows = objTable1.Select()
                End If
                ' Resident and address rows share one handler; the registers differ only in the
                ' configured file and column mapping.
                If arrRegisters(e) = registerADRESSE Or arrRegisters(e) = registerEINWOHNER Then
                    errTxt = UpdateAdressen(rows)
                ElseIf arrRegisters(e) = registerEIGENTUM Then
                    errTxt = UpdateEigentümer(rows, objTable1)
                ElseIf arrRegisters(e) = registerPARZELLE Then
                    errTxt = UpdateParzellen(rows)
                End If

                ' The first failing register stops the loop, and its message is returned.
                If errTxt.Length <> 0 Then
                    Exit For
                End If
            Next

            Return errTxt
        End Function
        ''' <summary>
        ''' Returns "", "99" when no file is configured, or an error message. The keys default to
        ''' the eigentum set (pConnectExtData, pTableNameEigentum); einwohner uses the Subjekt keys
        ''' and subsection subjekt, adresse the Adresse keys, parzelle the Objekt keys and
        ''' subsection objekt.
        ''' </summary>
        Private Function SetConfiguration(ByVal register As String, ByVal configFileGecko As String, ByVal pFileToImport As String) As String

            Dim strKeyFileName As String = "pConnectExtData"
            Dim strKeyTableName As String = "pTableNameEigentum"
            Dim strSubsect As String = registerEIGENTUM
            If register = registerEINWOHNER Then
                strKeyFileName = "pConnectExtSubjekt"
                strKeyTableName = "pTableNameSubjekt"
                strSubsect = "subjekt"
            ElseIf m_strRegister = registerADRESSE Then
                strKeyFileName = "pConnectExtAdresse"
                strKeyTableName = "pTableNameAdresse"
                strSubsect = registerADRESSE
            ElseIf m_strRegister = registerPARZELLE Then
                strKeyFileName = "pConnectExtObjekt"
                strKeyTableName = "pTableNameObjekt"
                strSubsect = "objekt"
            End If

            Dim errTxt = ""
            ' Without a file argument, file and table name come from section BAKO. A missing file
            ' key yields "99", a missing table name is an error. With a file argument,
            ' m_xlsTableName1 keeps its previous value.
            If pFileToImport.Length = 0 Then
                m_xlsFileName = gecko.lib.Runtime.Umgebung.GetPrivateINIString("BAKO", strKeyFileName, "", configFileGecko)
                If m_xlsFileName.Length = 0 Then
                    Return "99"
                End If
                m_xlsTableName1 = gecko.lib.Runtime.Umgebung.GetPrivateINIString("BAKO", strKeyTableName, "", configFileGecko)
                If m_xlsTableName1.Length = 0 Then
                    errTxt = "[BAKO] " & strKeyTableName & "->TableName not defined."
                    Return errTxt
                End If
            Else
                m_xlsFileName = pFileToImport
            End If
            If Not gecko.lib.Runtime.Umgebung.FileExists(m_xlsFileName) Then
                errTxt = "Datei " & m_xlsFileName & " nicht gefunden."
                Return errTxt
            End If

            ' The mapping file comes from SYSTEM/pPathObjektDef, falling back to ObjektDef.xml in
            ' the application path.
            Dim objektDefFile = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SYSTEM", "pPathObjektDef", "", configFileGecko)
            If Not gecko.lib.Runtime.Umgebung.FileExists(objektDefFile) Then
                objektDefFile = gecko.lib.Runtime.Umgebung.MyAppPath & "ObjektDef.xml"
                If Not gecko.lib.Runtime.Umgebung.FileExists(objektDefFile) Then
                    objektDefFile = gecko.lib.Runtime.Umgebung.MyAppPath & "ObjektDef.xml"
                    If Not gecko.lib.Runtime.Umgebung.FileExists(objektDefFile) Then
                        errTxt = "Datei " & objektDefFile & " nicht gefunden."
                    End If
                End If
            End If
            ' Each register is a table in the XML, named by its subsection; its first row maps
            ' keys such as P_ID or S_NAME to source column names. Reading a key the XML lacks
            ' throws: for required keys this reaches the outer Catch and returns the exception
            ' message, while optional keys have their own Try and become empty.
            Try
                Dim ds As New DataSet
                ds.ReadXml(objektDefFile)
                Dim drSub1 As DataRow = ds.Tables(strSubsect).Rows(0)

                ' Ownership rows carry both parcel and subject columns, so eigentum fills both
                ' groups below.
                If m_strRegister = registerEIGENTUM Or m_strRegister = registerPARZELLE Then
                    colName.ObjektID = gecko.lib.Runtime.Check.IsVar(drSub1("P_ID"))
                    If colName.ObjektID.Length = 0 Then
                        Return "Spalte P_ID nicht definiert"
                    End If
                    colName.ObjektGebNr = gecko.lib.Runtime.Check.IsVar(drSub1("P_GEBNR"))
                    colName.ObjektStrasse = gecko.lib.Runtime.Check.IsVar(drSub1("P_STRASSE"))
                    colName.ObjektStrassenNr = gecko.lib.Runtime.Check.IsVar(drSub1("P_HAUSNR"))
                    colName.ObjektOrt = gecko.lib.Runtime.Check.IsVar(drSub1("P_ORT"))
                    ' SPLIT_ORT = "1" marks a parcel place column that holds postcode and place
                    ' together.
                    If gecko.lib.Runtime.Check.IsVar(drSub1("SPLIT_ORT")) = "1" Then
                        m_SplitPlzAndOrt_Parzelle = True
                    End If
                    ' With no house number column, SaveRecordParzelle takes the number from the
                    ' end of the street text.
                    If colName.ObjektStrassenNr.Length = 0 Then
                        m_SplitStrasseAndNr_Parzelle = True
                    End If
                    Try
                        colName.ObjektKastasterwert = gecko.lib.Runtime.Check.IsVar(drSub1("P_WERT"))
                    Catch
                        colName.ObjektKastasterwert = String.Empty
                    End Try
                    Try
                        colName.ObjektStammParzelle = gecko.lib.Runtime.Check.IsVar(drSub1("P_STAMMPARZ"))
                    Catch
                        colName.ObjektStammParzelle = String.Empty
                    End Try
                End If

                ' Subject ID, name and first name must be mapped; any of them empty ends
                ' configuration with a message.
                If m_strRegister = registerEIGENTUM Or m_strRegister = registerADRESSE Or m_strRegister = registerEINWOHNER Then
                    colName.SubjektID = gecko.lib.Runtime.Check.IsVar(drSub1("S_ID"))
                    If colName.SubjektID.Length = 0 Then
                        Return "Spalte S_ID nicht definiert"
                    End If
                    colName.SubjektName = gecko.lib.Runtime.Check.IsVar(drSub1("S_NAME"))
                    If colName.SubjektName.Length = 0 Then
                        Return "Spalte S_NAME nicht definiert"
                    End If
                    colName.SubjektVorname = gecko.lib.Runtime.Check.IsVar(drSub1("S_VORNAME"))
                    If colName.SubjektVorname.Length = 0 Then
                        Return "Spalte S_VORNAME nicht definiert"
                    End If
                    colName.SubjektTitel = gecko.lib.Runtime.Check.IsVar(drSub1("S_TITEL"))
                    colName.SubjektAnrede = gecko.lib.Runtime.Check.IsVar(drSub1("S_ANREDE"))
                    colName.SubjektStrasse = gecko.lib.Runtime.Check.IsVar(drSub1("S_STRASSE"))
                    colName.SubjektStrassenNr = gecko.lib.Runtime.Check.IsVar(drSub1("S_HAUSNR"))
                    colName.SubjektPlz = gecko.lib.Runtime.Check.IsVar(drSub1("S_PLZ"))
                    ' With no postcode column, SaveRecordAdresse takes the postcode from the start
                    ' of the place column.
                    If colName.SubjektPlz.Length = 0 Then
                        m_SplitPlzAndOrt_Adresse = True
                    End If
                    colName.SubjektOrt = gecko.lib.Runtime.Check.IsVar(drSub1("S_ORT"))
                    ' For ownership the personal data columns are cleared, so SaveRecordAdresse
                    ' leaves those fields alone; only the share column is read.
                    If m_strRegister = registerEIGENTUM Then
                        colName.SubjektAHVNrAlt = ""
                        colName.SubjektGebDatum = ""
                        colName.SubjektNation = ""
                        colName.SubjektHeimatort = ""
                        colName.SubjektAHVNrNeu1 = ""
                        colName.SubjektZivilstand = ""
                        Try
                            colName.SubjektAnteil = gecko.lib.Runtime.Check.IsVar(drSub1("S_ANTEIL"))
                        Catch
                            colName.SubjektAnteil = String.Empty
                        End Try
                    Else
                        ' AHV number and birth date keys must exist in the XML for residents and
                        ' addresses; the other personal keys are optional.
                        colName.SubjektAHVNrAlt = gecko.lib.Runtime.Check.IsVar(drSub1("S_AHVNR"))
                        colName.SubjektGebDatum = gecko.lib.Runtime.Check.IsVar(drSub1("S_GEBDATUM"))
                        Try
                            colName.SubjektNation = gecko.lib.Runtime.Check.IsVar(drSub1("S_NATION"))
                        Catch
                            colName.SubjektNation = String.Empty
                        End Try
                        Try
                            colName.SubjektHeimatort = gecko.lib.Runtime.Check.IsVar(drSub1("S_HEIMATORT"))
                        Catch
                            colName.SubjektHeimatort = String.Empty
                        End Try
                        Try
                            colName.SubjektAHVNrNeu1 = gecko.lib.Runtime.Check.IsVar(drSub1("S_AHVVERSNR"))
                        Catch
                            colName.SubjektAHVNrNeu1 = String.Empty
                        End Try
                        Try
                            colName.SubjektZivilstand = gecko.lib.Runtime.Check.IsVar(drSub1("S_ZIVILSTAND"))
                        Catch
                            colName.SubjektZivilstand = String.Empty
                        End Try
                    End If
                    Try
                        colName.SubjektAdresszusatz = gecko.lib.Runtime.Check.IsVar(drSub1("S_ADRZUSATZ"))
                    Catch
                        colName.SubjektAdresszusatz = String.Empty
                    End Try
                End If

                ds.Dispose()
                errTxt = String.Empty
            Catch ex As Exception
                errTxt = ex.Message.ToString
            End Try

            Return errTxt

        End Function

        ''' <summary>
        ''' Result of GetParzelleID. ErrMsg is set only when building an extended ID fails, and an
        ''' empty ParzelleID means the number was not usable.
        ''' </summary>
        Private Structure objParzelleTeile
            Public ErrMsg As String
            Public KatasterNr As String
            Public GrundbuchNr As String
            Public ParzelleID As String
        End Structure

        ''' <summary>
        ''' Rows without a subject ID are skipped; the first failed save ends the run with its
        ''' message.
        ''' </summary>
        Private Function UpdateAdressen(ByVal rows() As DataRow) As String
            Dim vAdressNrExtern As String
            Dim dataresult As Import.resultAdrSave

            For Each row As DataRow In rows
                vAdressNrExtern = gecko.lib.Runtime.Check.IsVar(row(colName.SubjektID))
                If vAdressNrExtern.Length = 0 Then
                    Continue For
                End If
                dataresult = SaveRecordAdresse(vAdressNrExtern, row)
                If dataresult.ErrMsg.Length <> 0 Then
                    Return dataresult.ErrMsg
                End If
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Runs in two passes: first it retires stored owners that the source no longer lists for a
        ''' parcel it contains, then it saves address, parcel and owner link for each filtered row.
        ''' </summary>
        Private Function UpdateEigentümer(ByVal rows() As DataRow, ByVal dtSource As DataTable) As String
            ' Each stored owner row gives the parcel (ID), the external address number (ADRNREXT)
            ' and the gecko address ID (ID2).
            Dim dt As DataTable = Karteien.Grundeigentümer.Eigentümer.GetEigentümer("", m_ConnectGecko, "")
            If dt IsNot Nothing Then
                Dim errTxt1 As String = ""
                For Each dr As DataRow In dt.Rows
                    Dim pParz2 = gecko.lib.Runtime.Check.IsVar(dr("ID"))
                    ' The first lookup ignores the subject, so only parcels found in the source
                    ' are checked; owners of parcels absent from the file keep their state.
                    Dim foundRows() As DataRow = FindRowParzelle(dtSource, pParz2, "")
                    If Not foundRows Is Nothing AndAlso foundRows.Length <> 0 Then
                        Dim adrNr1 = gecko.lib.Runtime.Check.IsVar(dr("ADRNREXT"))
                        ' The second lookup adds the subject. No match means this owner is no
                        ' longer listed for the parcel, so it is deleted or set inactive as
                        ' m_DeleteExistingEigentümer decides.
                        foundRows = FindRowParzelle(dtSource, pParz2, adrNr1)
                        If Not foundRows Is Nothing AndAlso foundRows.Length = 0 Then
                            Dim pAdrIdGecko As String = gecko.lib.Runtime.Check.IsVar(dr("ID2"))
                            If m_DeleteExistingEigentümer Then
                                errTxt1 = Karteien.Grundeigentümer.Eigentümer.DeleteItems(pParz2, m_ConnectGecko, pAdrIdGecko, False)
                            Else
                                errTxt1 = Karteien.Grundeigentümer.Eigentümer.SetInaktiv(pParz2, pAdrIdGecko, "", m_ConnectGecko)
                            End If
                            If errTxt1.Length <> 0 Then
                                Exit For
                            End If
                        End If
                    End If
                Next
                If errTxt1.Length <> 0 Then
                    Return errTxt1
                End If
            End If
            Dim vKatasterNr As String
            Dim vAdressNrExtern As String
            Dim objParzelleTeile As objParzelleTeile
            Dim parzID As String
            Dim parzID1 As String
            Dim parzIDstamm As String
            Dim dataresult As Import.resultAdrSave
            Dim adressID1 As String

            ' Second pass: every filtered row is saved as address, parcel and owner link.
            For Each row As DataRow In rows
                vAdressNrExtern = gecko.lib.Runtime.Check.IsVar(row(colName.SubjektID))
                vKatasterNr = gecko.lib.Runtime.Check.IsVar(row(colName.ObjektID))

                ' An error building the parcel ID aborts the import, while an unusable parcel
                ' number only skips the row.
                objParzelleTeile = GetParzelleID(vKatasterNr)
                If objParzelleTeile.ErrMsg.Length <> 0 Then
                    Return objParzelleTeile.ErrMsg
                End If
                If objParzelleTeile.ParzelleID.Length = 0 Then
                    Continue For
                End If
                parzID = objParzelleTeile.ParzelleID
                ' With extended IDs the cadastral number must be a long and the land register
                ' number an integer; otherwise the ID itself must be a long. An empty parzID skips
                ' the row further down.
                If m_geckoParamsBako.BakoParzelleIdExtend Then
                    If Not gecko.lib.Runtime.Check.IsLong(objParzelleTeile.KatasterNr) Then
                        parzID = ""
                    End If
                    If Not gecko.lib.Runtime.Check.IsInteger(objParzelleTeile.GrundbuchNr) Then
                        parzID = ""
                    End If
                Else
                    If Not gecko.lib.Runtime.Check.IsLong(parzID) Then
                        parzID = ""
                    End If
                End If

                parzID1 = ""
                parzIDstamm = ""
                ' The parent parcel is optional: an error or an invalid number leaves parzID1
                ' empty and the row goes on without it.
                If colName.ObjektStammParzelle.Length <> 0 Then
                    parzIDstamm = gecko.lib.Runtime.Check.IsVar(row(colName.ObjektStammParzelle))
                    objParzelleTeile = GetParzelleID(parzIDstamm)
                    If objParzelleTeile.ErrMsg.Length = 0 Then
                        parzID1 = objParzelleTeile.ParzelleID
                        If m_geckoParamsBako.BakoParzelleIdExtend Then
                            If Not gecko.lib.Runtime.Check.IsLong(objParzelleTeile.KatasterNr) Then
                                parzID1 = ""
                            End If
                        Else
                            If Not gecko.lib.Runtime.Check.IsLong(parzID1) Then
                                parzID1 = ""
                            End If
                        End If
                    End If
                End If

                If vAdressNrExtern.Length = 0 Or parzID.Length = 0 Then
                    Continue For
                End If
                ' A failed address save or an empty address ID skips the row instead of ending the
                ' import.
                dataresult = SaveRecordAdresse(vAdressNrExtern, row)
                If Not (dataresult.ErrMsg.Length = 0 And Not dataresult.AdressID.Length = 0) Then
                    Continue For
                End If
                adressID1 = dataresult.AdressID
                ' The parcel, and the parent parcel when it differs, are saved before the owner
                ' link so the link points to an existing parcel.
                Dim errTxt As String = SaveRecordParzelle(vKatasterNr, row)
                If errTxt.Length <> 0 Then
                    Return errTxt
                End If
                If Not parzID1.Length = 0 And Not parzID1 = parzID Then
                    errTxt = SaveRecordParzelle(parzIDstamm, row)
                    If errTxt.Length <> 0 Then
                        Return errTxt
                    End If
                End If

                If adressID1.Length = 0 Then
                    Continue For
                End If


                Dim itm As New Karteien.Grundeigentümer.Eigentümer.Item
                itm.ParzelleID = parzID
                itm.EigentümerID = adressID1

                ' Ownership type comes from the code RUF.
                itm.EigentumsArt = Karteien.Grundeigentümer.GetEigentumsart("RUF", "")
                ' Share parsing: "3/8" gives 3 and 8, a lone "4" gives 1/4. Other forms, such as
                ' three parts or non-numeric text, leave the share unset.
                If colName.SubjektAnteil.Length <> 0 Then
                    Dim anteil = gecko.lib.Runtime.Check.IsVar(row(colName.SubjektAnteil))
                    If anteil.Length <> 0 Then
                        Dim anteilValues() As String = anteil.Split("/"c)
                        If anteilValues.Length = 1 Then
                            If gecko.lib.Runtime.Check.IsNumeric(anteilValues(0)) Then
                                itm.AnteilZähler = 1
                                itm.AnteilNenner = CInt(anteilValues(0))
                            End If
                        ElseIf anteilValues.Length = 2 Then
                            If gecko.lib.Runtime.Check.IsNumeric(anteilValues(0)) And gecko.lib.Runtime.Check.IsNumeric(anteilValues(1)) Then
                                itm.AnteilZähler = CInt(anteilValues(0))
                                itm.AnteilNenner = CInt(anteilValues(1))
                            End If
                        End If
                    End If
                End If
                errTxt = itm.Save(m_BenutzerID, m_ConnectGecko)
                If errTxt.Length <> 0 Then
                    Return errTxt
                End If

                ' The owner is also linked to a different parent parcel, but that entry carries
                ' neither ownership type nor share.
                If Not parzID1.Length = 0 And Not parzID1 = parzID Then
                    itm = New Karteien.Grundeigentümer.Eigentümer.Item
                    itm.ParzelleID = parzID1
                    itm.EigentümerID = adressID1
                    errTxt = itm.Save(m_BenutzerID, m_ConnectGecko)
                    If errTxt.Length <> 0 Then
                        Return errTxt
                    End If
                End If
            Next
            Return String.Empty
        End Function
        ''' <summary>
        ''' Rows without a parcel number are skipped; the first failed save ends the run with its
        ''' message.
        ''' </summary>
        Private Function UpdateParzellen(ByVal rows() As DataRow) As String
            Dim er1 As String

            Dim vKatasterNr As String

            For Each row As DataRow In rows
                vKatasterNr = gecko.lib.Runtime.Check.IsVar(row(colName.ObjektID))
                If vKatasterNr.Length = 0 Then
                    Continue For
                End If
                er1 = SaveRecordParzelle(vKatasterNr, row)
                If er1.Length <> 0 Then
                    Return er1
                End If
            Next
            Return String.Empty
        End Function

#Region "Save"
        ''' <summary>
        ''' Returns the message and the gecko address ID. AdressID is filled even when the save
        ''' fails, and an exception ends up as the message, not thrown.
        ''' </summary>
        Private Function SaveRecordAdresse(ByVal vAdressNrExtern As String, ByVal dr As DataRow) As Import.resultAdrSave
            Dim dataResult As Import.resultAdrSave
            Dim errTxt = ""
            dataResult.ErrMsg = ""
            dataResult.AdressID = ""

            Dim strAdressID As String = ""
            Dim pNewAdress As Boolean = False

            ' The lookup gives "none" when the external number occurs more than once, an empty
            ' string when it is unknown, and otherwise the gecko ID.
            strAdressID = Import.AdressIDGecko(vAdressNrExtern,
                                               m_dtAdressReferenzen,
                                               "")
            If strAdressID = "none" Then
                dataResult.ErrMsg = "Subjekt " & vAdressNrExtern & " doppelt vorhanden."
                Return dataResult
            End If
            Dim nameIsSet As Boolean

            Try

                Dim adrItem = New Karteien.Adresse.Item
                ' A stored address is loaded first, so fields this method does not set keep their
                ' stored values.
                If Not strAdressID.Length = 0 Then
                    Dim adrItem1 = Karteien.Adresse.GetItem(strAdressID, m_ConnectGecko)
                    If Not adrItem1 Is Nothing Then
                        adrItem = adrItem1
                        strAdressID = adrItem.ID
                    End If
                End If
                ' A new address gets a fresh ID and a reference row at once, so repeats of the
                ' same external number in this run find it.
                If strAdressID.Length = 0 Then
                    strAdressID = gecko.lib.Data.Db.GetNewID
                    pNewAdress = True
                    Dim newRowZBez = m_dtAdressReferenzen.NewRow
                    newRowZBez("ID") = strAdressID
                    newRowZBez("AdrNrExt") = vAdressNrExtern
                    m_dtAdressReferenzen.Rows.Add(newRowZBez)
                End If
                adrItem.ID = strAdressID
                adrItem.AdressNrFremd = vAdressNrExtern

                nameIsSet = False

                Dim vTitel = String.Empty
                If colName.SubjektTitel.Length <> 0 Then
                    vTitel = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektTitel))
                End If

                Dim vAnrede As String = String.Empty
                If colName.SubjektAnrede.Length <> 0 Then
                    Dim anrede1 = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektAnrede))
                    ' "Herr und Frau" counts as "Herr"; only salutations starting with Frau or
                    ' Herr mark a person. Other rows set only FullName and Suchbegriff from the
                    ' name column and ignore first names.
                    If anrede1.ToLower = "herr und frau" Then
                        anrede1 = "Herr"
                    End If
                    If anrede1.ToLower.StartsWith("frau") Or anrede1.ToLower.StartsWith("herr") Then
                        nameIsSet = True
                        If vTitel.Length = 0 Then
                            ' With no title from its own column, "Frau Dr. med." gives Anrede
                            ' "Frau" and Titel "Dr. med."; this relies on the four-letter
                            ' salutation followed by one space.
                            Dim TitelFrau As String() = anrede1.Split(" "c)
                            If TitelFrau.Length > 1 Then
                                vAnrede = anrede1.Substring(0, 4)
                                vTitel = anrede1.Substring(5)
                            Else
                                vAnrede = anrede1
                            End If
                        Else
                            vAnrede = anrede1
                        End If
                    End If
                End If

                Dim vName = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektName))
                Dim vVorname = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektVorname))
                Dim vRufname = ""

                ' Several first names are separated by line feeds and the first one becomes the
                ' Rufname: "Anna" then "Maria" gives Rufname "Anna".
                If vVorname.Length <> 0 Then
                    Dim txtIsMoreNames As String = vVorname.Replace(vbLf, "#")
                    Dim vor As String() = txtIsMoreNames.Split("#"c)
                    If vor.Length <> 0 Then
                        vRufname = vor(0)
                    Else
                        vRufname = vVorname
                    End If
                End If

                ' Type and mailing flag are set only on creation, so updates keep the stored
                ' values.
                If pNewAdress Then
                    adrItem.TYP = "S"
                    adrItem.Versand = True
                End If

                ' For Vorname "Anna" and Name "Muster": FullName "Anna Muster", Suchbegriff
                ' "Muster Anna".
                If nameIsSet Then
                    adrItem.Anrede = vAnrede
                    If vTitel.Length <> 0 Then
                        adrItem.Titel = vTitel
                    End If
                    adrItem.Vornamen = vVorname
                    adrItem.Rufname = vRufname
                    adrItem.Nachname = vName
                    adrItem.FullName = vRufname & " " & vName
                    adrItem.Suchbegriff = vName & " " & vRufname
                Else
                    adrItem.FullName = vName
                    adrItem.Suchbegriff = vName
                End If

                If colName.SubjektAdresszusatz.Length <> 0 Then
                    Dim vZusatz = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektAdresszusatz))
                    adrItem.Zusatz1 = vZusatz
                End If
                ' Street and number are joined with a space, "Hauptstrasse" and "5" giving
                ' "Hauptstrasse 5"; without street text the number is not used.
                If colName.SubjektStrasse.Length <> 0 Then
                    Dim vStrasse = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektStrasse))

                    If vStrasse.Length <> 0 Then
                        adrItem.Strasse = vStrasse
                        If colName.SubjektStrassenNr.Length <> 0 Then
                            Dim vStrNr = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektStrassenNr))
                            If vStrNr.Length <> 0 Then
                                adrItem.Strasse = vStrasse & " " & vStrNr
                            End If
                        End If
                    End If
                End If
                ' The postcode column is applied before the place, so a postcode split out of the
                ' place column overwrites it.
                If colName.SubjektPlz.Length <> 0 Then
                    Dim vPlz = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektPlz))
                    If vPlz.Length <> 0 Then
                        adrItem.PLZ = vPlz
                    End If
                End If
                If colName.SubjektOrt.Length <> 0 Then
                    Dim vOrt = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektOrt))
                    If vOrt.Length <> 0 Then
                        ' Example: "8000 St. Gallen" gives PLZ "8000" and Ort "St. Gallen". All
                        ' after the first word becomes Ort.
                        If m_SplitPlzAndOrt_Adresse Then
                            Dim vPlzOrt() As String = vOrt.Split({" "c}, 2)
                            If vPlzOrt.Length > 1 Then
                                adrItem.PLZ = vPlzOrt(0).Trim
                                adrItem.Ort = vPlzOrt(1).Trim
                            Else
                                adrItem.Ort = vOrt
                            End If
                        Else
                            adrItem.Ort = vOrt
                        End If
                    End If
                End If
                If colName.SubjektAHVNrAlt.Length <> 0 Then
                    Dim ahv = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektAHVNrAlt))
                    If ahv.Length <> 0 Then
                        adrItem.AhvNr = ahv
                    End If
                End If
                If colName.SubjektAHVNrNeu1.Length <> 0 Then
                    Dim ahv = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektAHVNrNeu1))
                    If ahv.Length <> 0 Then
                        adrItem.AhvNr_Neu = ahv
                    End If
                End If
                ' The source code is mapped through the civil-status table, and an unmapped code
                ' leaves the stored value unchanged.
                If colName.SubjektZivilstand.Length <> 0 Then
                    Dim intCode = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektZivilstand))
                    If intCode.Length <> 0 Then
                        Dim codeCd1 = Vars.GetGeckoCode(intCode, m_dtZivilstandcodes, Vars.InternCodeCd.Standard)
                        If codeCd1.Length <> 0 Then
                            adrItem.Zivilstand = codeCd1
                        End If
                    End If
                End If
                If colName.SubjektGebDatum.Length <> 0 Then
                    Dim vDatumGeb = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektGebDatum))
                    If vDatumGeb.Length <> 0 Then
                        adrItem.Geburtsdatum = gecko.lib.Runtime.gFormat.FormatDate(vDatumGeb, "")
                    End If
                End If
                If colName.SubjektHeimatort.Length <> 0 Then
                    Dim vHeimatort = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektHeimatort))
                    If vHeimatort.Length <> 0 Then
                        ' The first three places of origin, separated by line breaks, fill
                        ' Heimatort1 to Heimatort3.
                        vHeimatort = vHeimatort.Replace(vbLf, "#")
                        Dim heimat1() As String = vHeimatort.Split("#"c)
                        If heimat1.Length = 0 Then
                            adrItem.Heimatort1 = vHeimatort
                        ElseIf heimat1.Length = 1 Then
                            adrItem.Heimatort1 = heimat1(0)
                        ElseIf heimat1.Length = 2 Then
                            adrItem.Heimatort1 = heimat1(0)
                            adrItem.Heimatort2 = heimat1(1)
                        Else
                            adrItem.Heimatort1 = heimat1(0)
                            adrItem.Heimatort2 = heimat1(1)
                            adrItem.Heimatort3 = heimat1(2)
                        End If
                    End If
                End If

                ' The flags tell Save whether to insert or update the record.
                If pNewAdress Then
                    adrItem.RecordAdd = True
                Else
                    adrItem.RecordUpdate = True
                End If

                ' Nationality is written only after a successful save, because UpdateHerkunft
                ' needs the address ID, and only when the source code maps to a gecko country
                ' code.
                errTxt = adrItem.Save(m_BenutzerID, m_ConnectGecko)
                If errTxt.Length = 0 Then
                    Dim herkunftItem = New Karteien.Adresse.Item.ClassHerkunft

                    If colName.SubjektNation.Length <> 0 Then
                        Dim strValue = gecko.lib.Runtime.Check.IsVar(dr(colName.SubjektNation))
                        If strValue.Length <> 0 Then
                            Dim codeCd2 = Vars.GetGeckoCode(strValue, m_dtLändercodes, Vars.InternCodeCd.Standard)
                            If codeCd2.Length <> 0 Then
                                herkunftItem.Nationalität = codeCd2
                            End If
                        End If
                    End If

                    If herkunftItem.Nationalität.Length <> 0 Then
                        errTxt = adrItem.UpdateHerkunft(adrItem.ID,
                                                        herkunftItem,
                                                        m_BenutzerID,
                                                        m_ConnectGecko)
                    End If
                End If

            Catch exc As Exception
                errTxt = exc.Message.ToString
            End Try

            dataResult.ErrMsg = errTxt
            dataResult.AdressID = strAdressID
            Return dataResult

        End Function
        ''' <summary>
        ''' Returns "" on success, including rows whose parcel number is unusable, which are not
        ''' saved; otherwise the error text.
        ''' </summary>
        Private Function SaveRecordParzelle(ByVal katasterNr As String, ByVal dr As DataRow) As String
            Dim errTxt As String = ""
            Dim vString As String
            Dim vArray() As String
            Dim elemts As Integer

            Try
                Dim parzTeile = GetParzelleID(katasterNr)
                If parzTeile.ErrMsg.Length <> 0 Then
                    Return parzTeile.ErrMsg
                End If
                If parzTeile.ParzelleID.Length = 0 Then
                    Return ""
                End If
                Dim pNewRec As Boolean = False
                Dim parzItem As New Karteien.Parzelle.Item
                Dim Items As New Karteien.Parzelle.Items
                ' Exactly one stored match updates that parcel; zero or several matches create a
                ' new item with Status "1".
                Dim pWhere = "ID='" & parzTeile.ParzelleID.Replace("'", "''") & "'"
                Items.Read(pWhere, False, "ID", m_ConnectGecko)
                If Items.List.Count = 1 Then
                    parzItem = Items.List(0)
                    pNewRec = False
                Else
                    pNewRec = True
                End If
                parzItem.ID = parzTeile.ParzelleID
                ' CLng cannot fail on bad text here, because GetParzelleID only returns a
                ' non-empty ID after IsLong accepted KatasterNr.
                parzItem.KatasterNr = CLng(parzTeile.KatasterNr)
                parzItem.GrundbuchNr = parzTeile.GrundbuchNr
                If pNewRec Then
                    parzItem.Status = "1"
                End If

                If colName.ObjektStrasse.Length <> 0 Then
                    vString = gecko.lib.Runtime.Check.IsVar(dr(colName.ObjektStrasse))
                    If vString.Length <> 0 Then
                        ' Only the first line of a multi-line street is kept.
                        vString = vString.Replace(vbLf, "#")
                        vArray = vString.Split("#"c)
                        If vArray.Length = 0 Then
                            parzItem.Strasse = gecko.lib.Runtime.Check.IsVar(dr(colName.ObjektStrasse))
                        Else
                            parzItem.Strasse = vArray(0)
                        End If
                        ' The last word counts as the house number when it starts with a digit: in
                        ' "Bahnhofstrasse 12a", "12a" becomes HausNr and the street keeps the text
                        ' before it.
                        If m_SplitStrasseAndNr_Parzelle Then
                            vArray = parzItem.Strasse.Split(" "c)
                            If vArray.Length <> 0 Then
                                elemts = vArray.Length
                                vString = vArray(elemts - 1)
                                If vString.Length <> 0 Then
                                    vString = vString.Substring(0, 1)
                                    If gecko.lib.Runtime.Check.IsNumeric(vString) Then
                                        parzItem.Strasse = parzItem.Strasse.Substring(0, parzItem.Strasse.Length - vArray(elemts - 1).Length)
                                        parzItem.HausNr = vArray(elemts - 1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' A mapped house number column overrides any number split from the street.
                If colName.ObjektStrassenNr.Length <> 0 Then
                    vString = gecko.lib.Runtime.Check.IsVar(dr(colName.ObjektStrassenNr))
                    If vString.Length <> 0 Then
                        parzItem.HausNr = vString
                    End If
                End If
                If colName.ObjektOrt.Length <> 0 Then
                    vString = gecko.lib.Runtime.Check.IsVar(dr(colName.ObjektOrt))
                    If vString.Length <> 0 Then
                        ' For parcels, the first word is dropped and all after it is stored as
                        ' Ort.
                        If m_SplitPlzAndOrt_Parzelle Then
                            Dim vPlzOrt() As String = vString.Split({" "c}, 2)
                            If vPlzOrt.Length > 1 Then
                                Dim vPLZ As String = vPlzOrt(0)
                                parzItem.Ort = vPlzOrt(1).Trim
                            Else
                                parzItem.Ort = vString
                            End If
                        Else
                            parzItem.Ort = vString
                        End If
                    End If
                End If
                ' Non-numeric values are not stored.
                If colName.ObjektKastasterwert.Length <> 0 Then
                    vString = gecko.lib.Runtime.Check.IsVar(dr(colName.ObjektKastasterwert))
                    If gecko.lib.Runtime.Check.IsNumeric(vString) Then
                        parzItem.Katasterwert = vString
                    End If
                End If
                ' Parcels without an object type get "10", and existing types are kept.
                If parzItem.Objektart.Length = 0 Then
                    parzItem.Objektart = "10"
                End If
                errTxt = parzItem.Save(Karteien.Parzelle.Item.FremdsystemID.Ruf,
                                       m_BenutzerID,
                                       m_ConnectGecko)
            Catch ex As Exception
                errTxt = ex.Message.ToString
            End Try
            Return errTxt
        End Function

        ''' <summary>
        ''' Splits a source parcel number into cadastral and land register parts and builds the
        ''' gecko parcel ID. Without extended IDs the ID is the input itself, provided it passes the
        ''' numeric check.
        ''' </summary>
        Private Function GetParzelleID(ByVal pKatasterNr As String) As objParzelleTeile
            Dim parzTeile As objParzelleTeile
            parzTeile.ErrMsg = ""
            parzTeile.KatasterNr = "0"
            parzTeile.GrundbuchNr = "0"
            parzTeile.ParzelleID = pKatasterNr

            ' For BFS number 1032 a trailing L picks land register 314, otherwise 312: "125L"
            ' gives KatasterNr "125" and GrundbuchNr "314". Elsewhere GrundbuchNr is "0".
            If m_geckoParamsBako.BakoBfsNr = "1032" Then

                If pKatasterNr.ToUpper.EndsWith("L") Then
                    parzTeile.KatasterNr = pKatasterNr.Substring(0, pKatasterNr.Length - 1)
                    parzTeile.GrundbuchNr = "314"
                Else
                    parzTeile.KatasterNr = pKatasterNr
                    parzTeile.GrundbuchNr = "312"
                End If
            Else
                parzTeile.KatasterNr = pKatasterNr
                parzTeile.GrundbuchNr = "0"
            End If

            ' A cadastral part that is not a long clears the ID, so callers skip the row: "A12"
            ' gives an empty ParzelleID.
            If Not gecko.lib.Runtime.Check.IsLong(parzTeile.KatasterNr) Or
                    Not gecko.lib.Runtime.Check.IsInteger(parzTeile.GrundbuchNr) Then
                parzTeile.ParzelleID = ""
            Else
                If m_geckoParamsBako.BakoParzelleIdExtend Then
                    Dim parzellenID = New Karteien.Parzelle.ConfigID
                    ' With extended IDs, ConfigID.Concat builds the ID from both parts and the
                    ' client parameters; a reported error goes to ErrMsg and leaves the raw ID in
                    ' ParzelleID.
                    Dim idParts As Karteien.Parzelle.ConfigID.Parts = parzellenID.Concat(parzTeile.KatasterNr, parzTeile.GrundbuchNr, m_geckoParamsBako)
                    If idParts.HasError Then
                        parzTeile.ErrMsg = idParts.ErrMessage
                    Else
                        parzTeile.ParzelleID = idParts.ParzelleID
                    End If
                End If
            End If
            Return parzTeile
        End Function

        ''' <summary>
        ''' Searches the source for a parcel, first in the parcel column and then in the parent
        ''' parcel column, returning the first matches found. A subject ID narrows the search to
        ''' that subject's rows.
        ''' </summary>
        Private Function FindRowParzelle(ByVal dtSource As DataTable, ByVal pParzelleID As String, Optional ByVal pSubjektID As String = "") As DataRow()

            Dim foundRows() As DataRow = {Nothing}

            Dim colNames() As String = {colName.ObjektID, colName.ObjektStammParzelle}
            Dim fltr As String
            For i As Integer = 0 To colNames.Length - 1
                If colNames(i).Length = 0 Then
                    Continue For
                End If
                ' Values are quoted with single quotes doubled so IDs containing apostrophes still
                ' filter correctly.
                fltr = colNames(i) & "='" & pParzelleID.Replace("'", "''") & "'"
                If pSubjektID.Length <> 0 Then
                    fltr &= " And " & colName.SubjektID & "='" & pSubjektID.Replace("'", "''") & "'"
                End If

                foundRows = dtSource.Select(fltr)
                If foundRows.Length <> 0 Then
                    Exit For
                End If
            Next
            Return foundRows
        End Function

#End Region
    End Class

End Namespace
