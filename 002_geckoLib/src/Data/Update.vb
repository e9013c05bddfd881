Namespace Data
    ''' <summary>
    ''' Brings an existing database up to the current schema. Every public step returns an empty
    ''' string on success and otherwise a German message naming the table and field. Callers test
    ''' the message length rather than catching exceptions. A step that fails stops at that point,
    ''' and the changes it made before failing stay in place, because nothing in this class wraps
    ''' the steps in a transaction.
    ''' </summary>
    Public Class Update

        ''' <summary>
        ''' Connection string handed unchanged to every Db call of the instance methods. The Shared
        ''' methods never read it and work only with their own connectString parameter.
        ''' </summary>
        Private m_connectString As String = ""
        ''' <summary>
        ''' Table list used by every TableExists and DbTableCreate call of this instance. It is
        ''' either supplied by the caller through pTableSchema or read once in the constructor. It
        ''' stays Nothing for Oracle and XML connections, and also when that read reports an error
        ''' or returns no table.
        ''' </summary>
        Private m_tableSchema As DataTable = Nothing

        ''' <summary>
        ''' Passing a table list through pTableSchema avoids a second schema read when several
        ''' instances work on the same database. With an Oracle or XML connection string, only the
        ''' connection string is stored and no table list is loaded.
        ''' </summary>
        Public Sub New(connectString As String, Optional pTableSchema As DataTable = Nothing)
            ' The connection string is stored before the Oracle and XML exit below. Instances for
            ' those connections therefore still run their steps with it; they only lack the
            ' preloaded table list.
            m_connectString = connectString

            ' Oracle and XML connections leave the constructor here, before any table list is
            ' read. m_tableSchema is then Nothing for the whole life of the instance.
            If (Runtime.Check.IsOracle(connectString)) Or (Runtime.Check.IsXml(connectString)) Then
                Exit Sub
            End If

            ' The caller's DataTable is stored by reference, so this instance and the caller share
            ' the same object. Any later change the caller makes to that table is seen by the
            ' TableExists calls of this instance.
            m_tableSchema = pTableSchema

            ' The schema is read only when the caller supplied none. A caller-supplied list is
            ' used as it is, even if it is empty.
            If m_tableSchema Is Nothing Then
                ' True is passed as given. The result object carries both an error message and a
                ' table list, and both have to be checked before the list can be used.
                Dim tables As DbSchema.Result = DbSchema.GetTables(connectString, True)

                ' A failed schema read is not reported from the constructor. The instance keeps
                ' m_tableSchema = Nothing, and later TableExists calls receive Nothing.
                If tables.ErrorMessage.Length = 0 And Not tables.Tabelle Is Nothing Then
                    ' No method of this class reads the schema again. This list reflects the
                    ' database at construction time, apart from whatever DbTableCreate does with
                    ' the list it is given.
                    m_tableSchema = tables.Tabelle
                End If
            End If
        End Sub

        ''' <summary>
        ''' Eintrag SYSTEM in Tabelle Mandant mit neuer Versionsnummer updaten.
        ''' </summary>
        ''' <param name="newVersionsNr">Versionsnummer</param>
        ''' <returns>Fehlermeldung</returns>
        Public Function SetNewVersion(newVersionsNr As String) As String
            ' Writes the version into the Mandant row with ID 'SYSTEM' and MODUL 'ALLE'. It
            ' inserts that row when the select finds none and updates it otherwise, so a database
            ' without the row gets one on the first call. The return value is the message of the
            ' single insert or update, and an empty string means it succeeded.
            Dim rows As ArrayList
            ' lInsertNew starts False, so only the two checks below can switch the statement from
            ' UPDATE to INSERT.
            Dim lInsertNew As Boolean = False
            Dim msg As String
            Dim f As String

            ' FELD1 is fetched only to test whether the row exists. Its value is never read
            ' afterwards.
            f = "Select FELD1 From Mandant"
            f = f & " Where ID='SYSTEM' And MODUL='ALLE'"
            ' LoadDataArray gives an ArrayList of rows or Nothing. Only Nothing and Count are
            ' looked at here.
            rows = Db.LoadDataArray(f, m_connectString)

            ' A Nothing result from LoadDataArray is handled like an empty result. Both lead to an
            ' INSERT, so a failed select also ends in an insert attempt.
            If rows Is Nothing Then
                lInsertNew = True
            ElseIf rows.Count = 0 Then
                lInsertNew = True
            End If

            ' Both branches build into the same variable f, so exactly one statement, INSERT or
            ' UPDATE, is sent below.
            If lInsertNew Then
                f = "INSERT INTO Mandant"
                ' Apostrophes in the version are doubled for the SQL literal. For example, a value
                ' 8'2 is sent as '8''2' and stored as 8'2. The same doubling appears wherever this
                ' class puts a runtime value into SQL.
                f = f & " (ID, MODUL, FELD1) Values ('SYSTEM','ALLE','" & Replace(newVersionsNr, "'", "''") & "')"
            Else
                ' The UPDATE repeats the select's ID and MODUL filter, so it touches exactly the
                ' rows the select found. If several rows match, each of them gets the new version.
                f = "UPDATE Mandant"
                f = f & " Set FELD1='" & Replace(newVersionsNr, "'", "''") & "'"
                f = f & " Where ID='SYSTEM'"
                f = f & " And MODUL='ALLE'"
            End If

            ' The message of this one statement is passed through unchanged. There is no retry and
            ' no fallback to the other statement form, so a failed INSERT is reported as the
            ' INSERT's own message.
            msg = Data.Db.DbsExecuteNoneQuery(f, m_connectString)

            Return msg
        End Function

        ''' <summary>
        ''' Beinhaltet alle Datenbank-Vorbehalte, die momentan beachtet werden.
        ''' </summary>
        ''' <returns></returns>
        Public Function SharedTabellen() As String
            ' The steps run in a fixed order and the first non-empty message ends the method. The
            ' steps after a failing one are not run at all. The steps before it have already
            ' changed the database and stay changed, so a second call after fixing the cause
            ' starts again from the top. It relies on the existence checks to pass over whatever
            ' is already done.
            Dim msg As String = UpdateTablesSecurity()

            ' The security step comes first. A failure in it returns before Adresse, v_land or any
            ' later table is touched.
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTableAdresse also handles AdrGruppe, so both Adresse and AdrGruppe are settled
            ' before v_land is looked at.
            msg = UpdateTableAdresse()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' v_land is only ever created here. An existing v_land gets no field check and is left
            ' as it is.
            If Not Db.TableExists("v_land", m_connectString, m_tableSchema) Then
                ' DbTableCreate gets the same table list as the existence check just before it, so
                ' both work from one view of the schema.
                msg = Db.DbTableCreate("v_land", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            ' v_plz is only extended, never created. A database without v_plz passes this step
            ' with no change.
            If Db.TableExists("v_plz", m_connectString, m_tableSchema) Then
                ' ORTSNAME_LANG is Text 30. DeleteUnusedTablesAndFields removes NAME_ORT from
                ' v_plz, a different field, so the two methods do not undo each other on this
                ' table.
                If Not Db.DbFieldExists("v_plz", "ORTSNAME_LANG", m_connectString) Then
                    If Not Db.DbFieldAdd("v_plz", "ORTSNAME_LANG", "Text", 30, m_connectString) Then Return "Tabelle v_plz: Feld ORTSNAME_LANG konnte nicht erstellt werden."
                End If
            End If

            ' A later Faktura block in this method writes KORE in Stamm using TYP and KONTO. None
            ' of those three columns is added to Stamm by this step or anywhere else in this
            ' class.
            msg = UpdateTableStamm()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTablesObjekte is public and may already have run on its own. Its per-field
            ' checks make this second pass add only what is still missing.
            msg = UpdateTablesObjekte()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' Organisation returns at once without Org_Organe, and Controlling and Handbuch only
            ' check their tables. On databases without these modules, these calls cost no more
            ' than existence checks.
            msg = UpdateTableOrganisation()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTableControlling checks cfCockpitData and cfCockpitZeile separately, so either
            ' may be present without the other.
            msg = UpdateTableControlling()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' Portal_Handbuch is only extended by this step. A database without it passes with no
            ' change.
            msg = UpdateTableHandbuch()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTableBau works on PenKopf. Version82 tests PenKopf again to decide on
            ' DokVorlage, DokVerteiler, the Traktanden tables and Baurecht, so those depend on
            ' PenKopf existing, not on this step.
            msg = UpdateTableBau()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' Pendenz and PendenzAdr are separate steps. PendenzAdr is extended even on a database
            ' that has no Pendenz.
            msg = UpdateTablePendenz()
            If msg.Length <> 0 Then
                Return msg
            End If

            msg = UpdateTablePendenzAdr()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTableSozialhilfe stops early when sh_Dossier is missing, and again when
            ' sh_FibuImport is missing. An empty result therefore does not mean that every sh_
            ' table was handled.
            msg = UpdateTableSozialhilfe()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' UpdateTableAnlagen creates InventarHist and InventarDok whenever Inventar exists.
            ' DeleteUnusedTablesAndFields drops several other Inventar tables, but neither of
            ' these two.
            msg = UpdateTableAnlagen()
            If msg.Length <> 0 Then
                Return msg
            End If

            ' Like SollStdDt below, Portal_Areas is created when missing. Only a table that
            ' already existed is checked for DEFAREA, so a table created in this run is not
            ' checked for it until the next run.
            If Not Db.TableExists("Portal_Areas", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("Portal_Areas", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                If Not Db.DbFieldExists("Portal_Areas", "DEFAREA", m_connectString) Then
                    ' DEFAREA is Text 1. The fill value below is a single character and fits
                    ' exactly.
                    If Not Db.DbFieldAdd("Portal_Areas", "DEFAREA", "Text", 1, m_connectString) Then Return "Tabelle Portal_Areas: Feld DEFAREA konnte nicht erstellt werden."

                    ' This fill sits inside the block that adds DEFAREA. It therefore runs only in
                    ' the run that creates the column, and a later run never overwrites values set
                    ' since. A newly created Portal_Areas table gets no fill because it has no
                    ' rows yet. KPunkt, AkteFlow, QmsPendenz, Faktura, ParzMutation, PenEins,
                    ' Baurecht, GwrZuweisung, Wohnung, InventarKlasse, Org_Organe, Org_Mitglieder
                    ' and cfCockpitZeile follow the same rule.
                    Dim f As String = "Update Portal_Areas"
                    ' '0' is quoted as text, matching the Text type of DEFAREA rather than a
                    ' numeric column.
                    f = f & " Set DEFAREA='0'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' MyInternCode is only extended. This class never creates it, so a database without it
            ' skips every field below.
            If Db.TableExists("MyInternCode", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("MyInternCode", "INFO", m_connectString) Then
                    ' INFO is a Memo added with size argument 0. Integer, SmallInt, Double and
                    ' Blob adds in this class also pass 0, while Text adds pass the column length.
                    If Not Db.DbFieldAdd("MyInternCode", "INFO", "Memo", 0, m_connectString) Then Return "Tabelle MyInternCode: Feld INFO konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "OPTION5", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "OPTION5", "Text", 255, m_connectString) Then Return "Tabelle MyInternCode: Feld OPTION5 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "OPTION6", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "OPTION6", "Text", 255, m_connectString) Then Return "Tabelle MyInternCode: Feld OPTION6 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "URL_TRAILER", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "URL_TRAILER", "Text", 255, m_connectString) Then Return "Tabelle MyInternCode: Feld URL_TRAILER konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "BILD_NAME", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "BILD_NAME", "Text", 255, m_connectString) Then Return "Tabelle MyInternCode: Feld BILD_NAME konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "BILD_CONTENTSIZE", m_connectString) Then
                    ' BILD_CONTENTSIZE is an Integer beside the Blob BILD_CONTENT. Portal_Users
                    ' uses the same pairing of an Integer CONTENTSIZE next to a Blob CONTENT.
                    If Not Db.DbFieldAdd("MyInternCode", "BILD_CONTENTSIZE", "Integer", 0, m_connectString) Then Return "Tabelle MyInternCode: Feld BILD_CONTENTSIZE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "BILD_CONTENT", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "BILD_CONTENT", "Blob", 0, m_connectString) Then Return "Tabelle MyInternCode: Feld BILD_CONTENT konnte nicht erstellt werden."
                End If
                ' The loop adds LABEL_INFO1 to LABEL_INFO6, each as Text 30. A missing number in
                ' the middle is filled in, and numbers that already exist are left alone.
                Dim n As Integer = 1
                Do While n <= 6
                    ' The field name is built anew from n for the test, the add and the message.
                    ' With n = 3, all three use LABEL_INFO3, so the name checked and the name
                    ' added always match.
                    If Not Db.DbFieldExists("MyInternCode", "LABEL_INFO" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd("MyInternCode", "LABEL_INFO" & n.ToString, "Text", 30,
                                             m_connectString) _
                        Then _
                        Return "Tabelle MyInternCode: Feld LABEL_INFO" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    n = n + 1
                Loop

                ' SWOT_MATRIX and SWOT_PUNKTE come after the LABEL_INFO loop. A failure inside the
                ' loop returns first, and both stay missing until a later run.
                If Not Db.DbFieldExists("MyInternCode", "SWOT_MATRIX", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "SWOT_MATRIX", "SmallInt", 0, m_connectString) Then Return "Tabelle MyInternCode: Feld SWOT_MATRIX konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("MyInternCode", "SWOT_PUNKTE", m_connectString) Then
                    If Not Db.DbFieldAdd("MyInternCode", "SWOT_PUNKTE", "SmallInt", 0, m_connectString) Then Return "Tabelle MyInternCode: Feld SWOT_PUNKTE konnte nicht erstellt werden."
                End If
            End If

            ' KPunkt is only extended and never created in this class. Without KPunkt, this whole
            ' block, including the Prozess create, is skipped.
            If Db.TableExists("KPunkt", m_connectString, m_tableSchema) Then
                ' Single-line If statements are chained here by line continuations. The Return
                ' runs only when the field is missing and the add also reports failure. A present
                ' field skips the add without any message. The same form is used for the other
                ' one-statement checks in this method.
                If Not Db.DbFieldExists("KPunkt", "KPUNKTVOR", m_connectString) Then _
                    If Not Db.DbFieldAdd("KPunkt", "KPUNKTVOR", "Text", 20, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld KPUNKTVOR konnte nicht erstellt werden."

                ' PROZESS_ID is Text 20, the same width as KPUNKTVOR, KPUNKT_ID_TOP and
                ' KALENDER_ID in this table.
                If Not Db.DbFieldExists("KPunkt", "PROZESS_ID", m_connectString) Then _
                    If Not Db.DbFieldAdd("KPunkt", "PROZESS_ID", "Text", 20, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld PROZESS_ID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("KPunkt", "NOTIZ", m_connectString) Then _
                    If Not Db.DbFieldAdd("KPunkt", "NOTIZ", "Memo", 0, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld NOTIZ konnte nicht erstellt werden."

                If Not Db.DbFieldExists("KPunkt", "DLZ", m_connectString) Then _
                    If Not Db.DbFieldAdd("KPunkt", "DLZ", "Integer", 0, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld DLZ konnte nicht erstellt werden."

                ' KPUNKT_ID_TOP uses the block form instead of the one-line form because its add
                ' is followed by a fill.
                If Not Db.DbFieldExists("KPunkt", "KPUNKT_ID_TOP", m_connectString) Then
                    ' When the add fails, the method returns before the fill. No UPDATE is
                    ' therefore ever sent for a KPUNKT_ID_TOP column that was not created.
                    If Not Db.DbFieldAdd("KPunkt", "KPUNKT_ID_TOP", "Text", 20, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld KPUNKT_ID_TOP konnte nicht erstellt werden."

                    ' Every existing KPunkt row gets '-' as its KPUNKT_ID_TOP starting value. This
                    ' happens only in the run that adds the column.
                    Dim f As String = "Update KPunkt"
                    f = f & " Set KPUNKT_ID_TOP='-'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
                ' KALENDER_ID is checked after the KPUNKT_ID_TOP fill. A failed fill returns first
                ' and leaves KALENDER_ID for a later run.
                If Not Db.DbFieldExists("KPunkt", "KALENDER_ID", m_connectString) Then _
                    If Not Db.DbFieldAdd("KPunkt", "KALENDER_ID", "Text", 20, m_connectString) _
                    Then Return "Tabelle KPunkt: Feld KALENDER_ID konnte nicht erstellt werden."

                ' Prozess is created only for databases that already have KPunkt. Without KPunkt,
                ' neither the KPunkt columns nor Prozess are touched.
                If Not Db.TableExists("Prozess", m_connectString, m_tableSchema) Then
                    ' Prozess is also in the table list of ResizeDocumentType, which sets its
                    ' CONTENTTYPE to 255 when that method is called.
                    msg = Db.DbTableCreate("Prozess", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' Verfahren is only extended and is never created in this class. Each of its five
            ' fields is checked on its own.
            If Db.TableExists("Verfahren", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Verfahren", "VIEWORDER", m_connectString) Then _
                    If Not Db.DbFieldAdd("Verfahren", "VIEWORDER", "Text", 3, m_connectString) _
                    Then Return "Tabelle Verfahren: Feld VIEWORDER konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Verfahren", "DATUM", m_connectString) Then _
                    If Not Db.DbFieldAdd("Verfahren", "DATUM", "Text", 10, m_connectString) _
                    Then Return "Tabelle Verfahren: Feld DATUM konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Verfahren", "DATSORT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Verfahren", "DATSORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle Verfahren: Feld DATSORT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Verfahren", "STATUS", m_connectString) Then _
                    If Not Db.DbFieldAdd("Verfahren", "STATUS", "Text", 1, m_connectString) _
                    Then Return "Tabelle Verfahren: Feld STATUS konnte nicht erstellt werden."

                ' DAUER is added here as Integer. ChangeFeldTypVerfahrenDAUER separately converts
                ' an existing DAUER when IsFieldTypeInt32 reports another type.
                If Not Db.DbFieldExists("Verfahren", "DAUER", m_connectString) Then _
                    If Not Db.DbFieldAdd("Verfahren", "DAUER", "Integer", 0, m_connectString) _
                    Then Return "Tabelle Verfahren: Feld DAUER konnte nicht erstellt werden."
            End If

            ' Bereich gets five columns, and none of them receives a fill statement.
            If Db.TableExists("Bereich", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Bereich", "KONTO4", m_connectString) Then _
                    If Not Db.DbFieldAdd("Bereich", "KONTO4", "Text", 20, m_connectString) _
                    Then Return "Tabelle Bereich: Feld KONTO4 konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Bereich", "FRISTVERN", m_connectString) Then _
                    If Not Db.DbFieldAdd("Bereich", "FRISTVERN", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle Bereich: Feld FRISTVERN konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Bereich", "SOLLTAGE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Bereich", "SOLLTAGE", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle Bereich: Feld SOLLTAGE konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Bereich", "BEZPRINT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Bereich", "BEZPRINT", "Text", 255, m_connectString) _
                    Then Return "Tabelle Bereich: Feld BEZPRINT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Bereich", "OPTIONEN", m_connectString) Then _
                    If Not Db.DbFieldAdd("Bereich", "OPTIONEN", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle Bereich: Feld OPTIONEN konnte nicht erstellt werden."
            End If

            ' SollStdDt is created when missing. Otherwise DATUMBIS is added to the existing
            ' table, so a newly created table is not checked for DATUMBIS in the same run.
            If Not Db.TableExists("SollStdDt", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("SollStdDt", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                ' DATUMBIS is Text 10. This is the same width this class uses for DATUM, DATSORT
                ' and the other Text 10 columns.
                If Not Db.DbFieldExists("SollStdDt", "DATUMBIS", m_connectString) Then _
                    If Not Db.DbFieldAdd("SollStdDt", "DATUMBIS", "Text", 10, m_connectString) _
                    Then Return "Tabelle SollStdDt: Feld DATUMBIS konnte nicht erstellt werden."
            End If

            If Db.TableExists("AkteFlow", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("AkteFlow", "STATUS", m_connectString) Then
                    ' STATUS here is Text 1, so the fill value 'X' below is exactly one character.
                    If Not Db.DbFieldAdd("AkteFlow", "STATUS", "Text", 1, m_connectString) Then Return "Tabelle AkteFlow: Feld STATUS konnte nicht erstellt werden."

                    ' Every existing AkteFlow row gets STATUS 'X', but only in the run that adds
                    ' the column.
                    Dim f As String = "Update AkteFlow"
                    f = f & " Set STATUS='X'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' QmsPendenz gets the longest field list in this method. Each check stands alone, so a
            ' run that failed on one field picks up at that field the next time.
            If Db.TableExists("QmsPendenz", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("QmsPendenz", "MODUL", m_connectString) Then _
                    If Not Db.DbFieldAdd("QmsPendenz", "MODUL", "Text", 20, m_connectString) _
                    Then Return "Tabelle QmsPendenz: Feld MODUL konnte nicht erstellt werden."

                ' MODUL is filled in the run that adds FRTAGE, not in the run that adds MODUL. A
                ' database that already has FRTAGE keeps whatever MODUL holds, even if MODUL
                ' itself was only just added.
                If Not Db.DbFieldExists("QmsPendenz", "FRTAGE", m_connectString) Then
                    If Not Db.DbFieldAdd("QmsPendenz", "FRTAGE", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle QmsPendenz: Feld FRTAGE konnte nicht erstellt werden."

                    ' Rows with EMPFANG equal to 'Bauamt' get 'BAKO', and the next statement gives
                    ' every other row 'PEKO'. Rows whose EMPFANG is Null match neither = nor <>
                    ' under SQL comparison rules, so they keep their MODUL value.
                    Dim f As String = "Update QmsPendenz"
                    ' The two fills touch disjoint rows, EMPFANG equal to 'Bauamt' and EMPFANG not
                    ' equal to it. Swapping the two statements would give the same final values.
                    f = f & " Set MODUL='BAKO'"
                    f = f & " Where EMPFANG='Bauamt'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg

                    f = "Update QmsPendenz"
                    f = f & " Set MODUL='PEKO'"
                    f = f & " Where EMPFANG<>'Bauamt'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.DbFieldExists("QmsPendenz", "KPUNKT", m_connectString) Then _
                    If Not Db.DbFieldAdd("QmsPendenz", "KPUNKT", "Text", 20, m_connectString) _
                    Then Return "Tabelle QmsPendenz: Feld KPUNKT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("QmsPendenz", "AREAID", m_connectString) Then _
                    If Not Db.DbFieldAdd("QmsPendenz", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle QmsPendenz: Feld AREAID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("QmsPendenz", "INFOAN", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "INFOAN", "Text", 20, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld INFOAN konnte nicht erstellt werden."

                ' OLENTRYID is Text 255 here, as in Adresse, so both tables hold values of the
                ' same length.
                If Not Db.DbFieldExists("QmsPendenz", "OLENTRYID", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "OLENTRYID", "Text", 255, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld OLENTRYID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("QmsPendenz", "CreatedBy", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "CreatedBy", "Text", 40, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld CreatedBy konnte nicht erstellt werden."

                ' WICHTIGKEIT starts as 'Normal' in every existing row, but only in the run that
                ' adds the column.
                If Not Db.DbFieldExists("QmsPendenz", "WICHTIGKEIT", m_connectString) Then
                    ' WICHTIGKEIT is Text 20, which leaves room for the six-character fill
                    ' 'Normal'.
                    If Not Db.DbFieldAdd("QmsPendenz", "WICHTIGKEIT", "Text", 20, m_connectString) _
                    Then Return "Tabelle QmsPendenz: Feld WICHTIGKEIT konnte nicht erstellt werden."

                    Dim f As String = "UPDATE QmsPendenz"
                    f = f & " SET WICHTIGKEIT='Normal'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.DbFieldExists("QmsPendenz", "MOREINFO", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "MOREINFO", "Memo", 3000, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld MOREINFO konnte nicht erstellt werden."

                ' TASKNO is an Integer column and gets no fill statement.
                If Not Db.DbFieldExists("QmsPendenz", "TASKNO", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "TASKNO", "Integer", 0, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld TASKNO konnte nicht erstellt werden."

                If Not Db.DbFieldExists("QmsPendenz", "RELATED_ID", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "RELATED_ID", "Text", 40, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld RELATED_ID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("QmsPendenz", "KONTAKTPERSON", m_connectString) Then _
                   If Not Db.DbFieldAdd("QmsPendenz", "KONTAKTPERSON", "Text", 100, m_connectString) _
                   Then Return "Tabelle QmsPendenz: Feld KONTAKTPERSON konnte nicht erstellt werden."
            End If

            ' BuchRechnung, Faktura, ZeitKarte, Stunden, SollStd, Meldung, Notiz and MailVersand
            ' are each tested on their own, so any subset of them may be present.
            If Db.TableExists("BuchRechnung", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("BuchRechnung", "STATUS", m_connectString) Then _
                    If Not Db.DbFieldAdd("BuchRechnung", "STATUS", "Text", 1, m_connectString) _
                    Then Return "Tabelle BuchRechnung: Feld STATUS konnte nicht erstellt werden."

                If Not Db.DbFieldExists("BuchRechnung", "ANLASSNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("BuchRechnung", "ANLASSNR", "Text", 10, m_connectString) _
                    Then Return "Tabelle BuchRechnung: Feld ANLASSNR konnte nicht erstellt werden."

                If Not Db.DbFieldExists("BuchRechnung", "KUNDE", m_connectString) Then _
                    If Not Db.DbFieldAdd("BuchRechnung", "KUNDE", "Text", 255, m_connectString) _
                    Then Return "Tabelle BuchRechnung: Feld KUNDE konnte nicht erstellt werden."
            End If

            ' Faktura.POS is not touched here. Only ResizeFakturaPOS widens and prefixes it, and
            ' only when it is called directly.
            If Db.TableExists("Faktura", m_connectString, m_tableSchema) Then
                ' TAXID is Text 20 in Faktura, as in Stamm, where UpdateTableStamm adds it.
                If Not Db.DbFieldExists("Faktura", "TAXID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Faktura", "TAXID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Faktura: Feld TAXID konnte nicht erstellt werden."

                ' ZNR is Text 2 in Faktura, while Portal_Handbuch gets ZNR as Text 3. The same
                ' name has a different width in each table.
                If Not Db.DbFieldExists("Faktura", "ZNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("Faktura", "ZNR", "Text", 2, m_connectString) _
                    Then Return "Tabelle Faktura: Feld ZNR konnte nicht erstellt werden."

                ' The VERRECHNET add is followed by two fills, one on Faktura and one on Stamm,
                ' and both run only in the run that adds the column. The Stamm update is not
                ' guarded by a TableExists check. If it fails, its message is returned and the
                ' rest of this method is skipped.
                If Not Db.DbFieldExists("Faktura", "VERRECHNET", m_connectString) Then
                    ' VERRECHNET is SmallInt, so the fill below writes the number 0 unquoted.
                    If Not Db.DbFieldAdd("Faktura", "VERRECHNET", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle Faktura: Feld VERRECHNET konnte nicht erstellt werden."

                    Dim f As String = "UPDATE Faktura"
                    f = f & " Set VERRECHNET=0"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg

                    ' Stamm rows of TYP 'Z' get KORE = 'T', except those whose KONTO is '-' or
                    ' '--'. Rows with KONTO Null are also left out, because Not In never matches
                    ' Null.
                    f = "UPDATE Stamm"
                    ' KORE, TYP and KONTO must already exist in Stamm for this statement. None of
                    ' the three is added to Stamm anywhere in this class.
                    f = f & " Set KORE='T'"
                    f = f & " Where TYP='Z'"
                    f = f & " And KONTO Not In ('--', '-')"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.DbFieldExists("Faktura", "PROJEKT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Faktura", "PROJEKT", "Text", 20, m_connectString) _
                    Then Return "Tabelle Faktura: Feld PROJEKT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Faktura", "FIBUKTO", m_connectString) Then _
                    If Not Db.DbFieldAdd("Faktura", "FIBUKTO", "Text", 20, m_connectString) _
                    Then Return "Tabelle Faktura: Feld FIBUKTO konnte nicht erstellt werden."
            End If

            ' ZeitKarte gets only ZEITART, Text 20, with no fill.
            If Db.TableExists("ZeitKarte", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("ZeitKarte", "ZEITART", m_connectString) Then _
                    If Not Db.DbFieldAdd("ZeitKarte", "ZEITART", "Text", 20, m_connectString) _
                    Then Return "Tabelle ZeitKarte: Feld ZEITART konnte nicht erstellt werden."
            End If

            If Db.TableExists("Stunden", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Stunden", "GEACCOUNT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Stunden", "GEACCOUNT", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stunden: Feld GEACCOUNT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Stunden", "PROJEKT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Stunden", "PROJEKT", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stunden: Feld PROJEKT konnte nicht erstellt werden."

                ' LOHNBUCH is SmallInt and gets no fill. It is the last Stunden column before the
                ' dependent tables.
                If Not Db.DbFieldExists("Stunden", "LOHNBUCH", m_connectString) Then _
                    If Not Db.DbFieldAdd("Stunden", "LOHNBUCH", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle Stunden: Feld LOHNBUCH konnte nicht erstellt werden."

                ' StdJahresWerte, StdMonatsWerte and StdZugriff are created only for databases
                ' that have Stunden.
                If Not Db.TableExists("StdJahresWerte", m_connectString, m_tableSchema) Then
                    ' The three Std tables are created in a fixed order. A failure on one returns,
                    ' and the later ones are created on a following run.
                    msg = Db.DbTableCreate("StdJahresWerte", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.TableExists("StdMonatsWerte", m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate("StdMonatsWerte", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.TableExists("StdZugriff", m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate("StdZugriff", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            If Db.TableExists("SollStd", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("SollStd", "AREAID", m_connectString) Then _
                    If Not Db.DbFieldAdd("SollStd", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle SollStd: Feld AREAID konnte nicht erstellt werden."

                ' PZMINMITTAG and PZMAXSTD are Double, so a value with a fraction such as 0.5 is
                ' stored without rounding to a whole number.
                If Not Db.DbFieldExists("SollStd", "PZMINMITTAG", m_connectString) Then _
                    If Not Db.DbFieldAdd("SollStd", "PZMINMITTAG", "Double", 0, m_connectString) _
                    Then Return "Tabelle SollStd: Feld PZMINMITTAG konnte nicht erstellt werden."

                If Not Db.DbFieldExists("SollStd", "PZMAXSTD", m_connectString) Then _
                    If Not Db.DbFieldAdd("SollStd", "PZMAXSTD", "Double", 0, m_connectString) _
                    Then Return "Tabelle SollStd: Feld PZMAXSTD konnte nicht erstellt werden."
            End If

            If Db.TableExists("Meldung", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Meldung", "VORSCHLAG", m_connectString) Then _
                    If Not Db.DbFieldAdd("Meldung", "VORSCHLAG", "Memo", 0, m_connectString) _
                    Then Return "Tabelle Meldung: Feld VORSCHLAG konnte nicht erstellt werden."
            End If

            ' Notiz gets AREAID Text 20 and ItemID Text 40, the widths this class uses for AREAID
            ' and for 40-character ID columns elsewhere.
            If Db.TableExists("Notiz", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Notiz", "AREAID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Notiz", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Notiz: Feld AREAID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Notiz", "ItemID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Notiz", "ItemID", "Text", 40, m_connectString) _
                    Then Return "Tabelle Notiz: Feld ItemID konnte nicht erstellt werden."
            End If

            If Db.TableExists("MailVersand", m_connectString, m_tableSchema) Then
                ' ADRESSID_HW is Text 40 and is the last field added in SharedTabellen.
                If Not Db.DbFieldExists("MailVersand", "ADRESSID_HW", m_connectString) Then _
                    If Not Db.DbFieldAdd("MailVersand", "ADRESSID_HW", "Text", 40, m_connectString) _
                    Then Return "Tabelle MailVersand: Feld ADRESSID_HW konnte nicht erstellt werden."
            End If

            ' Reaching this line means every step above returned an empty message. Callers test
            ' the length, so String.Empty and "" are treated alike.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Beinhaltet alle Datenbank-Vorbehalte, die momentan beachtet werden.
        ''' </summary>
        ''' <returns></returns>
        Public Function Version82() As String
            ' Second set of schema steps, independent of SharedTabellen. It has the same contract:
            ' an empty string on success, and on failure the first message, with the earlier
            ' changes of this call kept. Several new tables here are created only when a related
            ' table already exists, such as PenKopf or Pendenz, PenPos, Parzelle or the area
            ' checked through Karteien.Bereich.IsExisting.
            Dim msg As String
            ' TableName is reused by each block, so any message built from it names the table of
            ' the block currently running.
            Dim TableName As String

            ' An existing KeyPlan gets VERANTW and URL, while DeleteUnusedTablesAndFields removes
            ' GEBID and GEBNR from it. The two methods touch different fields and can run in
            ' either order.
            TableName = "KeyPlan"
            If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                If Not Db.DbFieldExists(TableName, "VERANTW", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "VERANTW", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld VERANTW konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "URL", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "URL", "Text", 150, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld URL konnte nicht erstellt werden."
                End If
            End If

            ' KeyPlanGebRel has no field checks. It is only ever created here, never extended.
            TableName = "KeyPlanGebRel"
            If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            ' KeyNr gets STATUS as Text 20, while Verfahren, AkteFlow and BuchRechnung get STATUS
            ' as Text 1.
            TableName = "KeyNr"
            If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                If Not Db.DbFieldExists(TableName, "STATUS", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STATUS", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STATUS konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "FACHNR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "FACHNR", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld FACHNR konnte nicht erstellt werden."
                End If
            End If

            ' An existing KeyInhaber is checked for ID like any other field. A KeyInhaber created
            ' in this run is not checked for ID until the next run.
            TableName = "KeyInhaber"
            If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                If Not Db.DbFieldExists(TableName, "DEPOT", m_connectString) Then
                    ' DEPOT is the only Double column of KeyInhaber. The other three fields are
                    ' Text.
                    If Not Db.DbFieldAdd(TableName, "DEPOT", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DEPOT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "BEZ", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BEZ", "Text", 50, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BEZ konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "ID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "PERSONTYP", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "PERSONTYP", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld PERSONTYP konnte nicht erstellt werden."
                End If
            End If

            ' FibuBuchung is either created or extended. The MONAT backfill below lies on the
            ' extend path only, so a newly created table never goes through it.
            TableName = "FibuBuchung"
            If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                If Not Db.DbFieldExists(TableName, "GEBEREICH", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBEREICH", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBEREICH konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GENR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GENR", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GENR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEZNR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEZNR", "Text", 2, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEZNR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "MONAT", m_connectString) Then
                    ' MONAT is Text 2. Whatever the backfill writes into it has to fit two
                    ' characters.
                    If Not Db.DbFieldAdd(TableName, "MONAT", "Text", 2, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld MONAT konnte nicht erstellt werden."

                    ' The backfill runs only in the run that adds MONAT. It reads every
                    ' FibuBuchung row once, with BUCHDT, MONAT and ID, before it writes anything.
                    Dim mySql As String = "Select BUCHDT, MONAT, ID From FibuBuchung"
                    ' ConnectionType.Missing is passed as the third argument. A Nothing result
                    ' skips the backfill without a message, while MONAT stays added.
                    Dim daten As DataTable = Db.GetDataTable(mySql, m_connectString, Db.ConnectionType.Missing)
                    If Not daten Is Nothing Then
                        ' The loop walks a DataTable read before any update, so the updates sent
                        ' inside it do not change which rows are visited.
                        For Each row As DataRow In daten.Rows
                            Dim id, monat As String
                            ' IsVar turns each cell into a String. The ID value is kept for the
                            ' WHERE clause of this row's update.
                            id = Runtime.Check.IsVar(row("ID"))
                            monat = Runtime.Check.IsVar(row("MONAT"))

                            ' Rows that already carry a MONAT value are skipped. The check
                            ' compares length after Runtime.Check.IsVar, so a value of Null counts
                            ' as empty only as far as IsVar turns it into an empty string.
                            If monat.Length = 0 Then
                                Dim datum As String = Runtime.Check.IsVar(row("BUCHDT"))

                                ' Rows whose BUCHDT does not pass Runtime.Check.IsDate keep an
                                ' empty MONAT. The value from Runtime.Extrakt.Datum with "m" has
                                ' to fit the two-character column added above.
                                If Runtime.Check.IsDate(datum) Then
                                    ' The value from Extrakt.Datum is written unchanged, apart
                                    ' from the doubling of any apostrophe when the statement is
                                    ' built.
                                    monat = Runtime.Extrakt.Datum(datum, "m")

                                    mySql = "Update FibuBuchung"
                                    mySql = mySql & " Set MONAT='" & Replace(monat, "'", "''") & "'"
                                    ' Each row is updated by its ID. If several rows share an ID,
                                    ' all of them get the MONAT of whichever of them is processed
                                    ' last.
                                    mySql = mySql & " Where ID='" & Replace(id, "'", "''") & "'"
                                    msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                                    ' The first failed update returns its message. The rows after
                                    ' it keep an empty MONAT, and because the column now exists, a
                                    ' later run will not start this backfill again.
                                    If msg.Length <> 0 Then Return msg
                                End If
                            End If
                        Next
                    End If
                End If
                ' DOSSIER_ID comes after the MONAT block. When a backfill update fails, this and
                ' the later fields wait for the next run, and the backfill itself does not start
                ' again.
                If Not Db.DbFieldExists(TableName, "DOSSIER_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DOSSIER_ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DOSSIER_ID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "MENGE", m_connectString) Then
                    ' MENGE is Single, a 32-bit floating point type. It is the only Single column
                    ' added anywhere in this class.
                    If Not Db.DbFieldAdd(TableName, "MENGE", "Single", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld MENGE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEBID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "BUDGET_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BUDGET_ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BUDGET_ID konnte nicht erstellt werden."
                End If
            End If

            'ParzMutation
            TableName = "ParzMutation"
            ' An existing ParzMutation gets its new columns. When ParzMutation is missing, it is
            ' created only if Parzelle exists, so databases without Parzelle never get it.
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                ' DATSORT is Text 10 here, the same width as DATSORT in Verfahren.
                If Not Db.DbFieldExists(TableName, "DATSORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DATSORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DATSORT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "QUELLE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "QUELLE", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld QUELLE konnte nicht erstellt werden."

                    ' Every existing ParzMutation row gets QUELLE 'A', but only in the run that
                    ' adds QUELLE.
                    Dim f As String = "Update ParzMutation"
                    f = f & " Set QUELLE='A'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
            ElseIf Db.TableExists("Parzelle", m_connectString, m_tableSchema) Then
                If Not Db.TableExists("ParzMutation", m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate("ParzMutation", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' ENTSCHEID, BAUBEGINN and BAUENDE are added to BauPRO here, and
            ' DeleteUnusedTablesAndFields removes the same three fields from BauPRO. Which state
            ' remains depends on which of the two methods runs last.
            TableName = "BauPRO"
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                ' BSMONAT is Text 2, the same width as the MONAT columns in FibuBuchung,
                ' PendenzPflege and sh_FibuImport.
                If Not Db.DbFieldExists(TableName, "BSMONAT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BSMONAT", "Text", 2, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BSMONAT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "BDATEXP", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BDATEXP", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BDATEXP konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "EPROID", m_connectString) Then
                    ' EPROID is Text 9 in BauPRO, while UpdateTablesObjekte adds EPROID to
                    ' Gebaeude as Integer.
                    If Not Db.DbFieldAdd(TableName, "EPROID", "Text", 9, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld EPROID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "ENTSCHEID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ENTSCHEID", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ENTSCHEID konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "BAUBEGINN", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BAUBEGINN", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BAUBEGINN konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "BAUENDE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BAUENDE", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BAUENDE konnte nicht erstellt werden."
                End If
                ' BAUDAUER and the six WHG and GEB columns after it are SmallInt, so they hold
                ' whole numbers only.
                If Not Db.DbFieldExists(TableName, "BAUDAUER", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BAUDAUER", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BAUDAUER konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WHGNT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WHGNT", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WHGNT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WHGNF", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WHGNF", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WHGNF konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEBMWT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBMWT", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBMWT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEBMWF", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBMWF", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBMWF konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "GEBOWT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBOWT", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBOWT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEBOWF", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBOWF", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBOWF konnte nicht erstellt werden."
                End If

                ' PPLAUS is the last BauPRO field here. WORKDONE is added to BauPRO by
                ' UpdateTableBaustatistik, not by this method.
                If Not Db.DbFieldExists(TableName, "PPLAUS", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "PPLAUS", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld PPLAUS konnte nicht erstellt werden."
                End If
            End If

            ' BauEST gets only ADATEXP, Text 10. The table itself is never created in this class.
            TableName = "BauEST"
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "ADATEXP", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ADATEXP", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ADATEXP konnte nicht erstellt werden."
                End If
            End If

            ' DokVorlage and DokVerteiler are created when either PenKopf or Pendenz exists.
            ' DeleteUnusedTablesAndFields drops DOCNAME from DokVorlage afterwards.
            If Db.TableExists("PenKopf", m_connectString, m_tableSchema) Or
               Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then

                ' DokVorlage is also in the table list of ResizeDocumentType, which sets its
                ' CONTENTTYPE to 255 when called.
                TableName = "DokVorlage"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "DokVerteiler"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' PenPosFolge depends on PenPos only. PendenzPosFolge further down depends on Pendenz.
            If Db.TableExists("PenPos", m_connectString, m_tableSchema) Then
                If Not Db.TableExists("PenPosFolge", m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate("PenPosFolge", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If
            If Db.TableExists("PenEins", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("PenEins", "STNAHME", m_connectString) Then
                    If Not Db.DbFieldAdd("PenEins", "STNAHME", "Text", 1, m_connectString) _
                    Then Return "Tabelle PenEins: Feld STNAHME konnte nicht erstellt werden."

                    Dim f As String = "Update PenEins"
                    f = f & " Set STNAHME='0'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If

                ' AUSGANG is Text 20 in both PenEins and PenVern, and each table is checked on its
                ' own.
                If Not Db.DbFieldExists("PenEins", "AUSGANG", m_connectString) Then
                    If Not Db.DbFieldAdd("PenEins", "AUSGANG", "Text", 20, m_connectString) _
                    Then Return "Tabelle PenEins: Feld AUSGANG konnte nicht erstellt werden."
                End If
            End If

            If Db.TableExists("PenVern", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("PenVern", "AUSGANG", m_connectString) Then
                    If Not Db.DbFieldAdd("PenVern", "AUSGANG", "Text", 20, m_connectString) _
                    Then Return "Tabelle PenVern: Feld AUSGANG konnte nicht erstellt werden."
                End If
            End If

            If Db.TableExists("PenAufl", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("PenAufl", "NOTIZ_LANG", m_connectString) Then
                    If Not Db.DbFieldAdd("PenAufl", "NOTIZ_LANG", "Memo", 0, m_connectString) _
                    Then Return "Tabelle PenAufl: Feld NOTIZ_LANG konnte nicht erstellt werden."
                End If
            End If

            ' All Pendenz* tables below are created only for databases that have Pendenz.
            ' PendenzPflege also gets MONAT when it already existed.
            If Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then
                ' The Pendenz tables below are created one after the other. The first failure
                ' returns, and the rest are created on a later run.
                TableName = "PendenzStatus"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "PendenzPosFolge"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "PendenzParz"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "PendenzParzMut"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "PendenzRecht"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "PendenzPflege"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                Else
                    ' MONAT in PendenzPflege is Text 2, like MONAT in FibuBuchung, but no backfill
                    ' runs for it.
                    If Not Db.DbFieldExists(TableName, "MONAT", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "MONAT", "Text", 2, m_connectString) _
                        Then Return "Tabelle PendenzPflege: Feld MONAT konnte nicht erstellt werden."
                    End If
                End If

                TableName = "PendenzPflegeStufen"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' The Grab tables depend on the result of Karteien.Bereich.IsExisting for "FR" and
            ' "PEKO", not on a table check.
            If Karteien.Bereich.IsExisting("FR", "PEKO", m_connectString) Then
                ' Grab is created or extended only inside this block. When IsExisting returns
                ' False for these arguments, neither Grab nor GrabKonzession is touched.
                TableName = "Grab"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                Else
                    If Not Db.DbFieldExists(TableName, "KODTOP", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "KODTOP", "Text", 100, m_connectString) _
                        Then Return "Tabelle Grab: Feld KODTOP konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "KODBOTTOM", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "KODBOTTOM", "Text", 100, m_connectString) _
                        Then Return "Tabelle Grab: Feld KODBOTTOM konnte nicht erstellt werden."
                    End If

                    ' GRABNRALT is Text 255, while KODTOP and KODBOTTOM are Text 100 and QUADRANT
                    ' is Text 20.
                    If Not Db.DbFieldExists(TableName, "GRABNRALT", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GRABNRALT", "Text", 255, m_connectString) _
                        Then Return "Tabelle Grab: Feld GRABNRALT konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "QUADRANT", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "QUADRANT", "Text", 20, m_connectString) _
                        Then Return "Tabelle Grab: Feld QUADRANT konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "BESTELLTBEI", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "BESTELLTBEI", "Text", 50, m_connectString) _
                        Then Return "Tabelle Grab: Feld BESTELLTBEI konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "BESTELLTAM", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "BESTELLTAM", "Text", 50, m_connectString) _
                        Then Return "Tabelle Grab: Feld BESTELLTAM konnte nicht erstellt werden."
                    End If
                End If

                TableName = "GrabKonzession"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' This uses the same PenKopf or Pendenz condition as the DokVorlage block above. Or
            ' does not short-circuit in Visual Basic, so both TableExists calls run each time.
            If Db.TableExists("PenKopf", m_connectString, m_tableSchema) Or
               Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then
                TableName = "TraktandenPos"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                ' TraktandenKopf is created or gets BEREICH, while TraktandenPos is only ever
                ' created.
                TableName = "TraktandenKopf"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                Else
                    If Not Db.DbFieldExists(TableName, "BEREICH", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "BEREICH", "Text", 20, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld BEREICH konnte nicht erstellt werden."
                    End If
                End If
            End If

            ' PendenzVern has its own Pendenz block after the Traktanden tables, apart from the
            ' other Pendenz tables above.
            If Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then
                TableName = "PendenzVern"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' Baurecht is created when Pendenz or PenKopf exists. Only an already existing
            ' Baurecht without MODUL gets MODUL and the fill. A new table gets neither in this
            ' run.
            If Db.TableExists("Pendenz", m_connectString, m_tableSchema) Or Db.TableExists("PenKopf", m_connectString, m_tableSchema) Then
                TableName = "Baurecht"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                ElseIf Not Db.DbFieldExists(TableName, "MODUL", m_connectString) Then
                    ' MODUL is Text 20, which holds the four-character fill 'BAKO'.
                    If Not Db.DbFieldAdd(TableName, "MODUL", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld MODUL konnte nicht erstellt werden."

                    ' Every existing Baurecht row gets MODUL 'BAKO', in the run that adds MODUL.
                    Dim f As String = "UPDATE " & TableName
                    f = f & " SET MODUL='BAKO'"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            ' Reaching here means every step of Version82 returned an empty message. "" and
            ' String.Empty pass the callers' length test alike.
            Return ""
        End Function

        Public Function Version83() As String
            Return ""
        End Function

        ''' <summary>
        ''' Löscht alle nicht mehr benötigten Tabellen, die früher eine wichtige Rolle gespielt haben.
        ''' </summary>
        Public Function DeleteUnusedTablesAndFields() As String
            ' Drops obsolete tables first and then obsolete fields, stopping at the first failure.
            ' A table is deleted only when TableExists reports it. Fields are deleted without a
            ' field-existence check, so a repeated run gets past a field that is already gone only
            ' if DbFieldDelete returns True for it.
            Dim i As Integer

            ' The whole list is checked on every run, and tables not present are skipped without a
            ' message. The first table that fails to delete ends the method, and the tables after
            ' it in the list stay.
            For Each item As String In {"AkteKopie", "MeldungStd", "PendenzKopie", "PenVersand",
                                        "ParzGebäude",
                                        "Org_Personen", "ProjKosten", "Portal_HandbuchDok", "StdSaldo", "Funktion", "EwkMutation", "TEMP_Zugriff",
                                        "InventarTeile", "InventarTeileTermin", "InventarPlanung", "InventarBudget", "InventarKontakte", "InventarSchaden", "InventarZugriff", "InventarFiles"}
                ' DbTableDelete is not given the table list. The list held by this instance is
                ' therefore not updated by a delete made here.
                If Db.TableExists(item, m_connectString, m_tableSchema) Then
                    If Not Db.DbTableDelete(item, m_connectString) Then Return "Tabelle '" & item & "' konnte nicht gelöscht werden."
                End If
            Next

            ' The fields of one table are deleted one after the other. A failure leaves the
            ' earlier fields of that table already deleted and the later ones still present.
            If Db.TableExists("Gebaeude", m_connectString, m_tableSchema) Then
                ' GSTR, GEINR, GPLZ, GPLZZ and GBAUMONAT leave Gebaeude. UpdateTablesObjekte adds
                ' other G columns to this table but none of these five.
                For Each item As String In {"GSTR", "GEINR", "GPLZ", "GPLZZ", "GBAUMONAT"}
                    If Not Db.DbFieldDelete("Gebaeude", item, m_connectString) Then Return "Tabelle 'Gebaeude' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("KeyPlan", m_connectString, m_tableSchema) Then
                For Each item As String In {"GEBID", "GEBNR"}
                    If Not Db.DbFieldDelete("KeyPlan", item, m_connectString) Then Return "Tabelle 'KeyPlan' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("Zugriff", m_connectString, m_tableSchema) Then
                ' Zugriff loses four fields in list order. A failure on RECVIEW, for example,
                ' leaves RECDEL deleted and RECEDIT and BEREICH in place.
                For Each item As String In {"RECDEL", "RECVIEW", "RECEDIT", "BEREICH"}
                    If Not Db.DbFieldDelete("Zugriff", item, m_connectString) Then Return "Tabelle 'Zugriff' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("v_plz", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldDelete("v_plz", "NAME_ORT", m_connectString) Then Return "Tabelle 'v_plz' Feld NAME_ORT konnte nicht gelöscht werden."
            End If

            If Db.TableExists("Parzelle", m_connectString, m_tableSchema) Then
                ' Parzelle loses GEBNR here. UpdateTablesObjekte never adds GEBNR to Parzelle, so
                ' the two do not conflict.
                If Not Db.DbFieldDelete("Parzelle", "GEBNR", m_connectString) Then Return "Tabelle 'Parzelle' Feld GEBNR konnte nicht gelöscht werden."
            End If

            If Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then
                ' ORGEINHEIT is the only field removed from Pendenz. UpdateTablePendenz adds other
                ' fields to the same table.
                If Not Db.DbFieldDelete("Pendenz", "ORGEINHEIT", m_connectString) Then Return "Tabelle 'Pendenz' Feld ORGEINHEIT konnte nicht gelöscht werden."
            End If

            If Db.TableExists("PenKopf", m_connectString, m_tableSchema) Then
                ' PenKopf loses NVST and the three ANSCHLGEB fields. The BEZ and BEZ2 rebuilds in
                ' this class work on other PenKopf columns.
                For Each item As String In {"NVST", "ANSCHLGEB", "ANSCHLGEB1", "ANSCHLGEB2"}
                    If Not Db.DbFieldDelete("PenKopf", item, m_connectString) Then Return "Tabelle 'PenKopf' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("PenPos", m_connectString, m_tableSchema) Then
                ' PenPos and PendenzPos lose the same four fields, and each list runs only when
                ' its own table exists.
                For Each item As String In {"KPUNKTNACH", "FRTAGE", "FRIST", "FRISTSORT"}
                    If Not Db.DbFieldDelete("PenPos", item, m_connectString) Then Return "Tabelle 'PenPos' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("PendenzPos", m_connectString, m_tableSchema) Then
                For Each item As String In {"KPUNKTNACH", "FRTAGE", "FRIST", "FRISTSORT"}
                    If Not Db.DbFieldDelete("PendenzPos", item, m_connectString) Then Return "Tabelle 'PendenzPos' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("PendenzAdr", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldDelete("PendenzAdr", "PARZNR", m_connectString) Then Return "Tabelle 'PendenzAdr' Feld PARZNR konnte nicht gelöscht werden."
            End If

            If Db.TableExists("InventarBuch", m_connectString, m_tableSchema) Then
                ' DEBITOR is removed from InventarBuch here and from ProjBuchung just below.
                ' UpdateTableAnlagen adds ADRESSID and REFID to InventarBuch, not DEBITOR.
                If Not Db.DbFieldDelete("InventarBuch", "DEBITOR", m_connectString) Then Return "Tabelle 'InventarBuch' Feld DEBITOR konnte nicht gelöscht werden."
            End If
            If Db.TableExists("ProjBuchung", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldDelete("ProjBuchung", "DEBITOR", m_connectString) Then Return "Tabelle 'ProjBuchung' Feld DEBITOR konnte nicht gelöscht werden."
            End If
            If Db.TableExists("DokVorlage", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldDelete("DokVorlage", "DOCNAME", m_connectString) Then Return "Tabelle 'DokVorlage' Feld DOCNAME konnte nicht gelöscht werden."
            End If
            ' URL and VIEWORDER are added to Stamm by UpdateTableStamm and deleted here. Whichever
            ' method runs last decides whether Stamm has them.
            If Db.TableExists("Stamm", m_connectString, m_tableSchema) Then
                ' Eight fields leave Stamm. ZNR goes from Stamm here, while Faktura and
                ' Portal_Handbuch keep their own ZNR columns.
                For Each item As String In {"AKTIV", "AMPEL1", "AMPEL2", "AMPEL3", "StartNutzung", "ZNR", "URL", "VIEWORDER"}
                    If Not Db.DbFieldDelete("Stamm", item, m_connectString) Then Return "Tabelle 'Stamm' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If
            If Db.TableExists("BauPRO", m_connectString, m_tableSchema) Then
                ' Besides the three Version82 fields, PROJZNR, PROJJAHR, PARZELLE and GRUNDBUCH
                ' are removed. None of these four is added to BauPRO in this class.
                For Each item As String In {"ENTSCHEID", "BAUBEGINN", "BAUENDE", "PROJZNR", "PROJJAHR", "PARZELLE", "GRUNDBUCH"}
                    If Not Db.DbFieldDelete("BauPRO", item, m_connectString) Then Return "Tabelle 'BauPRO' Feld " & item & " konnte nicht gelöscht werden."
                Next
                ' This covers ANZWHG0 to ANZWHG5 (six fields). The message does not name the
                ' number of the field that failed.
                For i = 0 To 5
                    If Not Db.DbFieldDelete("BauPRO", "ANZWHG" & i.ToString, m_connectString) Then Return "Tabelle 'BauPRO' Feld ANZWHG konnte nicht gelöscht werden."
                Next
                ' This covers KOSTEN0 to KOSTEN4 (five fields).
                For i = 0 To 4
                    If Not Db.DbFieldDelete("BauPRO", "KOSTEN" & i.ToString, m_connectString) Then Return "Tabelle 'BauPRO' Feld KOSTEN konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("sh_FibuImport", m_connectString, m_tableSchema) Then
                ' The list form is used even for the single field HKTO. UpdateTableSozialhilfe
                ' adds TYP, KLIENTENKONTO_FREMD, MONAT and FIBU_ID to sh_FibuImport, not HKTO.
                For Each item As String In {"HKTO"}
                    If Not Db.DbFieldDelete("sh_FibuImport", item, m_connectString) Then Return "Tabelle 'sh_FibuImport' Feld " & item & " konnte nicht gelöscht werden."
                Next
            End If

            If Db.TableExists("Objekt", m_connectString, m_tableSchema) Then
                ' SCHLIESSPLAN goes first. A failure there returns before any GRUPPE field of
                ' Objekt is touched.
                If Not Db.DbFieldDelete("Objekt", "SCHLIESSPLAN", m_connectString) Then Return "Tabelle 'Objekt' Feld SCHLIESSPLAN konnte nicht gelöscht werden."
                ' This covers GRUPPE1 to GRUPPE6 on Objekt. Stamm still gets GRUPPE4 and GRUPPE5
                ' from UpdateTableStamm, since that is a different table.
                For i = 1 To 6
                    ' This message names the field number, for example GRUPPE3 when i is 3, unlike
                    ' the ANZWHG and KOSTEN messages above.
                    If Not Db.DbFieldDelete("Objekt", "GRUPPE" & i.ToString, m_connectString) Then Return "Tabelle 'Objekt' Feld GRUPPE" & i.ToString & " konnte nicht gelöscht werden."
                Next
            End If

            Dim tbl As String
            tbl = "Adresse"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                ' Adresse loses VERWANDT, a field UpdateTableAdresse never adds, so the two
                ' methods do not undo each other here.
                If Not Db.DbFieldDelete(tbl, "VERWANDT", m_connectString) Then Return "Tabelle '" & tbl & "' Feld VERWANDT konnte nicht gelöscht werden."
            End If
            tbl = "AdrKontakt"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                ' AdrKontakt has two single deletes instead of a list. The message of each names
                ' the field that failed.
                If Not Db.DbFieldDelete(tbl, "ANREDEZEILE", m_connectString) Then Return "Tabelle '" & tbl & "' Feld ANREDEZEILE konnte nicht gelöscht werden."
                If Not Db.DbFieldDelete(tbl, "ADRESSE", m_connectString) Then Return "Tabelle '" & tbl & "' Feld ADRESSE konnte nicht gelöscht werden."
            End If

            tbl = "sh_Personen"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                ' sh_Personen loses two fields, while UpdateTableSozialhilfe adds AUF_PLZ_ID and
                ' B_SEPERATE_UNTERSTUETZUNG to the same table.
                If Not Db.DbFieldDelete(tbl, "IN_CH_SEIT", m_connectString) Then Return "Tabelle '" & tbl & "' Feld IN_CH_SEIT konnte nicht gelöscht werden."
                If Not Db.DbFieldDelete(tbl, "ALLEIN_IM_HH", m_connectString) Then Return "Tabelle '" & tbl & "' Feld ALLEIN_IM_HH konnte nicht gelöscht werden."
            End If
            tbl = "Portal_Events"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                ' PERSONEN_ANWESEND is the only field removed from Portal_Events.
                If Not Db.DbFieldDelete(tbl, "PERSONEN_ANWESEND", m_connectString) Then Return "Tabelle '" & tbl & "' Feld PERSONEN_ANWESEND konnte nicht gelöscht werden."
            End If


            tbl = "Inventar"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                Dim msg1 As String
                For Each item As String In {"VERANTW", "SANIERUNG", "BWK", "LSNR"}
                    ' DbFieldDeleteX reports through a message string instead of a Boolean. A
                    ' non-empty message ends the method, and its text is appended after the table
                    ' and field name.
                    msg1 = Db.DbFieldDeleteX(tbl, item, m_connectString)
                    If msg1.Length <> 0 Then Return "Tabelle '" & tbl & "' Feld " & item & ": " & msg1
                Next
            End If

            tbl = "Jumbo"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                Dim msg1 As String
                ' Jumbo uses the same DbFieldDeleteX form as Inventar, so its failures also carry
                ' the text Db reports.
                For Each item As String In {"ACCNO", "PRACTID", "OFFICEID", "RAUM_ID"}
                    msg1 = Db.DbFieldDeleteX(tbl, item, m_connectString)
                    If msg1.Length <> 0 Then Return "Tabelle '" & tbl & "' Feld " & item & ": " & msg1
                Next
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Adds user and role columns and creates the role and access tables. Portal_UserRoles,
        ''' ZugriffDokument and Portal_UserAccounts are created even when Portal_Users does not
        ''' exist.
        ''' </summary>
        Private Function UpdateTablesSecurity() As String
            ' msg is assigned only by the DbTableCreate calls at the end. The field adds report
            ' through their Boolean result instead.
            Dim msg As String

            ' Portal_Users is extended only when present and is never created in this class.
            If Db.TableExists("Portal_Users", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Portal_Users", "CONTENTTYPE", m_connectString) Then
                    If Not Db.DbFieldAdd("Portal_Users", "CONTENTTYPE", "Text", 50, m_connectString) _
                    Then Return "Tabelle Portal_Users: Feld CONTENTTYPE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Portal_Users", "CONTENTSIZE", m_connectString) Then
                    If Not Db.DbFieldAdd("Portal_Users", "CONTENTSIZE", "Integer", 0, m_connectString) _
                    Then Return "Tabelle Portal_Users: Feld CONTENTSIZE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Portal_Users", "CONTENT", m_connectString) Then
                    ' CONTENT is a Blob, with CONTENTTYPE Text 50 and CONTENTSIZE Integer beside
                    ' it. ResizeDocumentType later sets CONTENTTYPE of Portal_Users to 255 when it
                    ' is called.
                    If Not Db.DbFieldAdd("Portal_Users", "CONTENT", "Blob", 0, m_connectString) _
                    Then Return "Tabelle Portal_Users: Feld CONTENT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Portal_Users", "RoleID", m_connectString) Then
                    ' RoleID, Text 40, is added before Portal_UserRoles is created below, so the
                    ' column can exist before that table does.
                    If Not Db.DbFieldAdd("Portal_Users", "RoleID", "Text", 40, m_connectString) _
                    Then Return "Tabelle Portal_Users: Feld RoleID konnte nicht erstellt werden."
                End If
                ' The four date and request columns below are checked only in the run that adds
                ' ApplicationName. A database that already has ApplicationName skips these checks
                ' entirely.
                If Not Db.DbFieldExists("Portal_Users", "ApplicationName", m_connectString) Then
                    If Not Db.DbFieldAdd("Portal_Users", "ApplicationName", "Text", 50, m_connectString) _
                    Then Return "Tabelle Portal_Users: Feld ApplicationName konnte nicht erstellt werden."

                    If Not Db.DbFieldExists("Portal_Users", "CreationDate ", m_connectString) Then
                        If Not Db.DbFieldAdd("Portal_Users", "CreationDate ", "Date", 0, m_connectString) _
                        Then Return "Tabelle Portal_Users: Feld CreationDate  konnte nicht erstellt werden."
                    End If

                    If Not Db.DbFieldExists("Portal_Users", "LastLoginDate", m_connectString) Then
                        If Not Db.DbFieldAdd("Portal_Users", "LastLoginDate", "Date", 0, m_connectString) _
                        Then Return "Tabelle Portal_Users: Feld LastLoginDate konnte nicht erstellt werden."
                    End If

                    If Not Db.DbFieldExists("Portal_Users", "LastActivityDate", m_connectString) Then
                        If Not Db.DbFieldAdd("Portal_Users", "LastActivityDate", "Date", 0, m_connectString) _
                        Then Return "Tabelle Portal_Users: Feld LastActivityDate konnte nicht erstellt werden."
                    End If

                    If Not Db.DbFieldExists("Portal_Users", "LastRequest ", m_connectString) Then
                        If Not Db.DbFieldAdd("Portal_Users", "LastRequest ", "Text", 255, m_connectString) _
                        Then Return "Tabelle Portal_Users: Feld LastRequest  konnte nicht erstellt werden."
                    End If
                End If
            End If

            ' Portal_UserRoles, ZugriffDokument and Portal_UserAccounts are created in this order.
            ' A failure on one returns before the next is tried.
            If Not Db.TableExists("Portal_UserRoles", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("Portal_UserRoles", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            If Not Db.TableExists("ZugriffDokument", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("ZugriffDokument", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            If Not Db.TableExists("Portal_UserAccounts", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("Portal_UserAccounts", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Public so that it can also be called on its own, apart from SharedTabellen. A missing
        ''' Adresse table is created. An existing one gets every missing field, then VORNAME is
        ''' widened and AdrGruppe is handled in every case.
        ''' </summary>
        Public Function UpdateTableAdresse() As String
            Dim msg As String = ""

            If Not Db.TableExists("Adresse", m_connectString, m_tableSchema) Then
                ' A newly created Adresse gets none of the field checks in this run. They run
                ' against it on the next call.
                msg = Db.DbTableCreate("Adresse", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                ' AHVNR is Text 16, the same width as VERSICHERTENNR further down.
                If Not Db.DbFieldExists("Adresse", "AHVNR", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "AHVNR", "Text", 16, m_connectString) _
                    Then Return "Tabelle Adresse: Feld AHVNR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "GEBDATUM", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "GEBDATUM", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld GEBDATUM konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "AREAID", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld AREAID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "TITEL", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "TITEL", "Text", 30, m_connectString) _
                    Then Return "Tabelle Adresse: Feld TITEL konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "LAND", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "LAND", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld LAND konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "NATION", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "NATION", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld NATION konnte nicht erstellt werden."
                End If
                ' HEIMATORT1 to HEIMATORT3 are written out one by one, each as Text 50, instead of
                ' looped like INFO3 to INFO5.
                If Not Db.DbFieldExists("Adresse", "HEIMATORT1", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "HEIMATORT1", "Text", 50, m_connectString) _
                    Then Return "Tabelle Adresse: Feld HEIMATORT1 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "HEIMATORT2", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "HEIMATORT2", "Text", 50, m_connectString) _
                    Then Return "Tabelle Adresse: Feld HEIMATORT2 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "HEIMATORT3", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "HEIMATORT3", "Text", 50, m_connectString) _
                    Then Return "Tabelle Adresse: Feld HEIMATORT3 konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("Adresse", "REFID", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "REFID", "Text", 40, m_connectString) _
                    Then Return "Tabelle Adresse: Feld REFID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "FUNKTION", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "FUNKTION", "Text", 50, m_connectString) _
                    Then Return "Tabelle Adresse: Feld FUNKTION konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "POSTFACH", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "POSTFACH", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld POSTFACH konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "USEPFADR", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "USEPFADR", "Text", 2, m_connectString) _
                    Then Return "Tabelle Adresse: Feld USEPFADR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "PFPLZ", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "PFPLZ", "Text", 15, m_connectString) _
                    Then Return "Tabelle Adresse: Feld PFPLZ konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "PFORT", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "PFORT", "Text", 30, m_connectString) _
                    Then Return "Tabelle Adresse: Feld PFORT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "RUFNAME", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "RUFNAME", "Text", 30, m_connectString) _
                    Then Return "Tabelle Adresse: Feld RUFNAME konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "KONTO", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "KONTO", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld KONTO konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "TODESDATUM", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "TODESDATUM", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld TODESDATUM konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "ZIVILSTAND", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "ZIVILSTAND", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld ZIVILSTAND konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "VERSICHERTENNR", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "VERSICHERTENNR", "Text", 16, m_connectString) _
                    Then Return "Tabelle Adresse: Feld VERSICHERTENNR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "KONFESSION", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "KONFESSION", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld KONFESSION konnte nicht erstellt werden."
                End If
                ' VORNAME is widened to 100 whenever its reported size is below 100. A size of 0
                ' also passes this test, so a resize is attempted when the size cannot be read.
                If Db.FieldSize("Adresse", "VORNAME", m_connectString) < 100 Then
                    ' DbFieldResize reports through a Boolean. A failed resize stops the method
                    ' before AUFENTHALTSSTATUS and the later fields.
                    If Not Db.DbFieldResize("Adresse", "VORNAME", 100, m_connectString) _
                    Then Return "Tabelle Adresse: Feldlänge VORNAME konnte nicht erhöht werden."
                End If
                If Not Db.DbFieldExists("Adresse", "AUFENTHALTSSTATUS", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "AUFENTHALTSSTATUS", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld AUFENTHALTSSTATUS konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "GESCHLECHT", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "GESCHLECHT", "Text", 1, m_connectString) _
                    Then Return "Tabelle Adresse: Feld GESCHLECHT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "ADRNREXT2", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "ADRNREXT2", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld ADRNREXT2 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "IN_GEMEINDE", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "IN_GEMEINDE", "Text", 1, m_connectString) _
                    Then Return "Tabelle Adresse: Feld IN_GEMEINDE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "IN_GEMEINDE_SEIT", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "IN_GEMEINDE_SEIT", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld IN_GEMEINDE_SEIT konnte nicht erstellt werden."
                End If
                ' BUERGER_GEMEINDE_ID and ZUZUG_GEM_GEMEINDE_ID are Text 5, and ZUZUG_KANT_KANTON
                ' further down is Text 3.
                If Not Db.DbFieldExists("Adresse", "BUERGER_GEMEINDE_ID", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "BUERGER_GEMEINDE_ID", "Text", 5, m_connectString) _
                    Then Return "Tabelle Adresse: Feld BUERGER_GEMEINDE_ID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "ZUZUG_GEM_GEMEINDE_ID", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "ZUZUG_GEM_GEMEINDE_ID", "Text", 5, m_connectString) _
                    Then Return "Tabelle Adresse: Feld ZUZUG_GEM_GEMEINDE_ID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "ZUZUG_GEM_GEMEINDE_LAND", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "ZUZUG_GEM_GEMEINDE_LAND", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld ZUZUG_GEM_GEMEINDE_LAND konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "IM_KANTON", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "IM_KANTON", "Text", 1, m_connectString) _
                    Then Return "Tabelle Adresse: Feld IM_KANTON konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "IM_KANTON_SEIT", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "IM_KANTON_SEIT", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld IM_KANTON_SEIT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "ZUZUG_KANT_KANTON", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "ZUZUG_KANT_KANTON", "Text", 3, m_connectString) _
                    Then Return "Tabelle Adresse: Feld ZUZUG_KANT_KANTON konnte nicht erstellt werden."
                End If
                ' IN_CH_SEIT is added to Adresse here, while DeleteUnusedTablesAndFields removes a
                ' field of the same name only from sh_Personen.
                If Not Db.DbFieldExists("Adresse", "IN_CH_SEIT", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "IN_CH_SEIT", "Text", 10, m_connectString) _
                    Then Return "Tabelle Adresse: Feld IN_CH_SEIT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "OLENTRYID", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "OLENTRYID", "Text", 255, m_connectString) _
                    Then Return "Tabelle Adresse: Feld OLENTRYID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "NOTIZ", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "NOTIZ", "Memo", 0, m_connectString) _
                    Then Return "Tabelle Adresse: Feld NOTIZ konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "INSTITUTION", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "INSTITUTION", "Text", 255, m_connectString) _
                    Then Return "Tabelle Adresse: Feld INSTITUTION konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "KENNUNG", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "KENNUNG", "Text", 2, m_connectString) _
                    Then Return "Tabelle Adresse: Feld KENNUNG konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "STEINKOMMEN", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "STEINKOMMEN", "Double", 0, m_connectString) _
                    Then Return "Tabelle Adresse: Feld STEINKOMMEN konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "STVERMOEGEN", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "STVERMOEGEN", "Double", 0, m_connectString) _
                    Then Return "Tabelle Adresse: Feld STVERMOEGEN konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Adresse", "MERKMALE", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "MERKMALE", "Text", 255, m_connectString) _
                    Then Return "Tabelle Adresse: Feld MERKMALE konnte nicht erstellt werden."
                End If

                ' This adds INFO3, INFO4 and INFO5 as Text 100. INFO1 and INFO2 are not handled
                ' here.
                Dim n As Integer
                n = 3

                Do While n <= 5
                    If Not Db.DbFieldExists("Adresse", "INFO" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd("Adresse", "INFO" & n.ToString, "Text", 100, m_connectString) _
                        Then Return "Tabelle Adresse: Feld INFO" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    n = n + 1
                Loop

                ' This adds DATUM1 to DATUM3 as Text 10.
                n = 1
                ' The same n is reused after being reset to 1 above. The loop checks DATUM1,
                ' DATUM2 and DATUM3 and ends when n reaches 4.
                Do While n <= 3
                    If Not Db.DbFieldExists("Adresse", "DATUM" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd("Adresse", "DATUM" & n.ToString, "Text", 10, m_connectString) _
                        Then Return "Tabelle Adresse: Feld DATUM" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    n = n + 1
                Loop

                If Not Db.DbFieldExists("Adresse", "RABATTGRUPPE", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "RABATTGRUPPE", "Text", 20, m_connectString) _
                    Then Return "Tabelle Adresse: Feld RABATTGRUPPE konnte nicht erstellt werden."
                End If
                ' AUSWEISNR is the last field. Every field above it is checked first on each run.
                If Not Db.DbFieldExists("Adresse", "AUSWEISNR", m_connectString) Then
                    If Not Db.DbFieldAdd("Adresse", "AUSWEISNR", "Text", 30, m_connectString) _
                    Then Return "Tabelle Adresse: Feld AUSWEISNR konnte nicht erstellt werden."
                End If
            End If

            ' The AdrGruppe step runs both after a new Adresse has been created and after fields
            ' have been added to an existing one.
            msg = UpdateTableAdresseGruppe()
            ' A failure in AdrGruppe is returned as it is. All Adresse changes made above are
            ' already in place by then.
            If msg.Length <> 0 Then Return msg

            Return String.Empty
        End Function

        ''' <summary>
        ''' Creates AdrGruppe, or adds GRUPPE, GULTIGVON and GULTIGBIS to an existing one. A newly
        ''' created table is not checked for these fields in the same run.
        ''' </summary>
        Private Function UpdateTableAdresseGruppe() As String
            If Not Db.TableExists("AdrGruppe", m_connectString, m_tableSchema) Then
                Dim msg As String = Db.DbTableCreate("AdrGruppe", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            Else
                ' GRUPPE is Text 20, and GULTIGVON and GULTIGBIS are Text 10, the same widths
                ' Org_Organe uses for its GULTIGVON and GULTIGBIS.
                If Not Db.DbFieldExists("AdrGruppe", "GRUPPE", m_connectString) Then
                    If Not Db.DbFieldAdd("AdrGruppe", "GRUPPE", "Text", 20, m_connectString) _
                    Then Return "Tabelle AdrGruppe: Feld GRUPPE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("AdrGruppe", "GULTIGVON", m_connectString) Then
                    If Not Db.DbFieldAdd("AdrGruppe", "GULTIGVON", "Text", 10, m_connectString) _
                    Then Return "Tabelle AdrGruppe: Feld GULTIGVON konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("AdrGruppe", "GULTIGBIS", m_connectString) Then
                    If Not Db.DbFieldAdd("AdrGruppe", "GULTIGBIS", "Text", 10, m_connectString) _
                    Then Return "Tabelle AdrGruppe: Feld GULTIGBIS konnte nicht erstellt werden."
                End If
            End If

            Return ""
        End Function

        ''' <summary>
        ''' The Stamm fields are added only when Stamm exists. StammMonat and StammWoche are
        ''' created, and StammJahr gets its fields, only when StammJahr exists as well.
        ''' </summary>
        Private Function UpdateTableStamm() As String
            If Db.TableExists("Stamm", m_connectString, m_tableSchema) Then
                ' NOTIZ is Text 255 in Stamm, while KPunkt and Adresse get NOTIZ as Memo.
                If Not Db.DbFieldExists("Stamm", "NOTIZ", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "NOTIZ", "Text", 255, m_connectString) _
                    Then Return "Tabelle Stamm: Feld NOTIZ konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "TAXID", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "TAXID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld TAXID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "URL", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "URL", "Text", 150, m_connectString) _
                    Then Return "Tabelle Stamm: Feld URL konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "LOHNKTO", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "LOHNKTO", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld LOHNKTO konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "PERSNR", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "PERSNR", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld PERSNR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "PROJEKT", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "PROJEKT", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld PROJEKT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "KATEGORIE", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "KATEGORIE", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld KATEGORIE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "GRUPPE4", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "GRUPPE4", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld GRUPPE4 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "GRUPPE5", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "GRUPPE5", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld GRUPPE5 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "AREAID", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Stamm: Feld AREAID konnte nicht erstellt werden."
                End If
                ' INFO is a Memo in Stamm, as in MyInternCode.
                If Not Db.DbFieldExists("Stamm", "INFO", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "INFO", "Memo", 0, m_connectString) _
                    Then Return "Tabelle Stamm: Feld INFO konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Stamm", "VIEWORDER", m_connectString) Then
                    If Not Db.DbFieldAdd("Stamm", "VIEWORDER", "Text", 3, m_connectString) _
                    Then Return "Tabelle Stamm: Feld VIEWORDER konnte nicht erstellt werden."
                End If

                ' StammJahr controls both its own fields and two tables. StammMonat is created
                ' before the StammJahr field adds, so a failure there leaves the fields for the
                ' next run.
                If Db.TableExists("StammJahr", m_connectString, m_tableSchema) Then
                    Dim msg As String

                    If Not Db.TableExists("StammMonat", m_connectString, m_tableSchema) Then
                        msg = Db.DbTableCreate("StammMonat", m_connectString, m_tableSchema)
                        If msg.Length <> 0 Then Return msg
                    End If

                    If Not Db.DbFieldExists("StammJahr", "FERIENSTD", m_connectString) Then
                        If Not Db.DbFieldAdd("StammJahr", "FERIENSTD", "Double", 0, m_connectString) _
                        Then Return "Tabelle StammJahr: Feld FERIENSTD konnte nicht erstellt werden."
                    End If

                    If Not Db.DbFieldExists("StammJahr", "AREAID", m_connectString) Then
                        If Not Db.DbFieldAdd("StammJahr", "AREAID", "Text", 20, m_connectString) _
                        Then Return "Tabelle StammJahr: Feld AREAID konnte nicht erstellt werden."
                    End If

                    ' StammWoche is created last. A failed FERIENSTD or AREAID add returns before
                    ' it is tried.
                    If Not Db.TableExists("StammWoche", m_connectString, m_tableSchema) Then
                        msg = Db.DbTableCreate("StammWoche", m_connectString, m_tableSchema)
                        If msg.Length <> 0 Then Return msg
                    End If
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Public so it can be called apart from SharedTabellen. It handles Parzelle, Gebaeude,
        ''' GebEingang, Wohnung, Strasse and Besitzer, each only if present, and creates their
        ''' dependent tables only inside the block of the table they depend on.
        ''' </summary>
        Public Function UpdateTablesObjekte() As String
            ' msg receives only the messages of DbTableCreate, DbFieldChange and the fills. Field
            ' adds and resizes report through Booleans.
            Dim msg As String

            Dim TableName As String = "Parzelle"
            ' Parzelle is only extended here. Version82 creates ParzMutation only when Parzelle
            ' exists.
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "KATASTERWERT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "KATASTERWERT", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld KATASTERWERT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GESTPLAN", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GESTPLAN", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GESTPLAN konnte nicht erstellt werden."
                End If
                ' NOTIZ, INFO1, INFO2 and INFO3 are all added as Text 255.
                For Each item As String In {"NOTIZ", "INFO1", "INFO2", "INFO3"}
                    If Not Db.DbFieldExists(TableName, item, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, item, "Text", 255, m_connectString) _
                        Then Return "Tabelle " + TableName + ": Feld " + item + " konnte nicht erstellt werden."
                    End If
                Next
                If Not Db.DbFieldExists(TableName, "ART", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ART", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ART konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "EGRID", m_connectString) Then
                    ' EGRID is Text 14, the same width as GEGRID in Gebaeude.
                    If Not Db.DbFieldAdd(TableName, "EGRID", "Text", 14, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld EGRID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "ZUORDNUNG", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ZUORDNUNG", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ZUORDNUNG konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "BAURECHTE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "BAURECHTE", "Text", 255, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld BAURECHTE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "STANDORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STANDORT", "Text", 20, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STANDORT konnte nicht erstellt werden."
                End If
                ' KOORDN and KOORDE are Double, the same type GKODE and GKODN in Gebaeude are
                ' brought to below.
                If Not Db.DbFieldExists(TableName, "KOORDN", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "KOORDN", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld KOORDN konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "KOORDE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "KOORDE", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld KOORDE konnte nicht erstellt werden."
                End If
            End If

            TableName = "Gebaeude"

            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "GEXPORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEXPORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEXPORT konnte nicht erstellt werden."
                End If

                ' GKODX and GKODY are Text 6, while GKODE and GKODN are numeric.
                If Not Db.DbFieldExists(TableName, "GKODX", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GKODX", "Text", 6, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GKODX konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GKODY", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GKODY", "Text", 6, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GKODY konnte nicht erstellt werden."
                End If
                ' An existing GKODE stored as Single is changed to Double, the type a newly added
                ' column gets. A value such as 2683456.78 stored as Single rounds to 2683456.75,
                ' while Double keeps it.
                If Not Db.DbFieldExists(TableName, "GKODE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GKODE", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GKODE konnte nicht erstellt werden."
                Else
                    ' IsFieldTypeSingle is asked only when the column exists. A GKODE that is
                    ' already Double makes the test false, and nothing changes.
                    If Db.IsFieldTypeSingle(TableName, "GKODE", m_connectString) Then
                        ' DbFieldChange returns a message instead of a Boolean, so its text is
                        ' passed straight up.
                        msg = Db.DbFieldChange(TableName, "GKODE", Db.DbType.dbDouble, m_connectString)
                        If msg.Length <> 0 Then Return msg
                    End If
                End If
                If Not Db.DbFieldExists(TableName, "GKODN", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GKODN", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GKODN konnte nicht erstellt werden."
                Else
                    If Db.IsFieldTypeSingle(TableName, "GKODN", m_connectString) Then
                        msg = Db.DbFieldChange(TableName, "GKODN", Db.DbType.dbDouble, m_connectString)
                        If msg.Length <> 0 Then Return msg
                    End If
                End If

                If Not Db.DbFieldExists(TableName, "GDENR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GDENR", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GDENR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEGRID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEGRID", "Text", 14, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEGRID konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "GANZDOM", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GANZDOM", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GANZDOM konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GBAGID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GBAGID", "Text", 15, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GBAGID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GBAUM", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GBAUM", "Text", 2, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GBAUM konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "EPROID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "EPROID", "Integer", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld EPROID konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "GVOL", m_connectString) Then
                    ' GVOL here and GEBF below are BigInt, the only 64-bit integer columns added
                    ' in this class.
                    If Not Db.DbFieldAdd(TableName, "GVOL", "BigInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GVOL konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GVOLNORM", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GVOLNORM", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GVOLNORM konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GVOLSCE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GVOLSCE", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GVOLSCE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GSCHUTZZR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GSCHUTZZR", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GSCHUTZZR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GEBF", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GEBF", "BigInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GEBF konnte nicht erstellt werden."
                End If

                ' Each pass adds ten fields with the suffix n, for example GWAERZ1 and GHEN1, and
                ' the second pass adds the same ten with suffix 2. That makes twenty fields in
                ' all.
                For n As Integer = 1 To 2
                    ' GWAERZ, GHEN, GWAERZW and GENW are Text 4, GHEIZ and GWW are SmallInt, and
                    ' the two GWAERDAT fields are Text 10.
                    If Not Db.DbFieldExists(TableName, "GWAERZ" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERZ" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERZ" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GHEN" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GHEN" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GHEN" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWAERZW" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERZW" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERZW" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GENW" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GENW" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GENW" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GHEIZ" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GHEIZ" & n.ToString, "SmallInt", 0, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GHEIZ" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWW" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWW" & n.ToString, "SmallInt", 0, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWW" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWAERSCEH" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERSCEH" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERSCEH" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWAERDATH" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERDATH" & n.ToString, "Text", 10, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERDATH" & n.ToString & "konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWAERSCEW" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERSCEW" & n.ToString, "Text", 4, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERSCEW" & n.ToString & " konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "GWAERDATW" & n.ToString, m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GWAERDATW" & n.ToString, "Text", 10, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GWAERDATW" & n.ToString & "konnte nicht erstellt werden."
                    End If
                Next
                ' OBJEKT_ID, Text 40, is also added to Strasse and to PendenzAdr.
                If Not Db.DbFieldExists(TableName, "OBJEKT_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "OBJEKT_ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld OBJEKT_ID konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "GKSCE", m_connectString) Then
                    ' GKSCE is the last Gebaeude field before the dependent tables. A failure here
                    ' keeps GebKataster and GwrZuweisung from being created in this run.
                    If Not Db.DbFieldAdd(TableName, "GKSCE", "Text", 3, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GKSCE konnte nicht erstellt werden."
                End If

                ' TableName is reassigned inside the Gebaeude block, so GebKataster and
                ' GwrZuweisung are created only for databases that have Gebaeude.
                TableName = "GebKataster"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If

                TableName = "GwrZuweisung"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                Else
                    ' GEBID is Text 40 here, the same width as GEBID in FibuBuchung, Inventar and
                    ' Portal_Handbuch.
                    If Not Db.DbFieldExists(TableName, "GEBID", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "GEBID", "Text", 40, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld GEBID konnte nicht erstellt werden."
                    End If

                    If Not Db.DbFieldExists(TableName, "SORTWHG", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "SORTWHG", "SmallInt", 0, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld SORTWHG konnte nicht erstellt werden."
                    End If
                    If Not Db.DbFieldExists(TableName, "KENNUNG", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "KENNUNG", "Text", 1, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld KENNUNG konnte nicht erstellt werden."

                        ' Every existing GwrZuweisung row gets KENNUNG '0', but only in the run
                        ' that adds KENNUNG.
                        Dim f As String = "UPDATE " & TableName
                        f = f & " SET KENNUNG='0'"
                        msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                        If msg.Length <> 0 Then Return msg
                    End If
                    If Not Db.DbFieldExists(TableName, "NOTIZ", m_connectString) Then
                        If Not Db.DbFieldAdd(TableName, "NOTIZ", "Text", 255, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feld NOTIZ konnte nicht erstellt werden."
                    End If
                End If
            End If

            TableName = "GebEingang"
            ' GebEingang is only extended and has no dependent tables.
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "DEXPORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DEXPORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DEXPORT konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "DSTAT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DSTAT", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DSTAT konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "GDENR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GDENR", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GDENR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "DSTRANR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DSTRANR", "Text", 12, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DSTRANR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "DBADID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DBADID", "Text", 15, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DBADID konnte nicht erstellt werden."
                End If
                ' DKODE and DKODN are added as Double directly. Unlike GKODE and GKODN in
                ' Gebaeude, an existing column gets no Single check.
                If Not Db.DbFieldExists(TableName, "DKODE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DKODE", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DKODE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "DKODN", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DKODN", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DKODN konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "DSTRID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "DSTRID", "Text", 9, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld DSTRID konnte nicht erstellt werden."
                Else
                    ' An existing DSTRID shorter than 9 is widened to 9. A reported size of 0 also
                    ' triggers the resize.
                    If Db.FieldSize(TableName, "DSTRID", m_connectString) < 9 Then
                        ' DSTRID is resized to 9 only when its size is below 9. A DSTRID wider
                        ' than 9 makes the test false and keeps its size.
                        If Not Db.DbFieldResize(TableName, "DSTRID", 9, m_connectString) _
                        Then Return "Tabelle " & TableName & ": Feldlänge DSTRID konnte nicht erhöht werden."
                    End If
                End If

                If Not Db.DbFieldExists(TableName, "EGAID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "EGAID", "Text", 9, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld EGAID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "STRID_BISHER", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STRID_BISHER", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STRID_BISHER konnte nicht erstellt werden."
                End If
            End If

            TableName = "Wohnung"
            ' Wohnung is only extended. Its AMTLWHGNR fill reads WHGNR, which this class never
            ' adds.
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "WEXPORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WEXPORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WEXPORT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WABBJ", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WABBJ", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WABBJ konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "WBAUJ", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WBAUJ", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WBAUJ konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "GDENR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "GDENR", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld GDENR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WBAWID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WBAWID", "Text", 15, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WBAWID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "AMTLWHGNR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "AMTLWHGNR", "Text", 12, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld AMTLWHGNR konnte nicht erstellt werden."

                    ' AMTLWHGNR starts as a copy of WHGNR in every existing row, in the run that
                    ' adds it. This needs WHGNR in Wohnung, and its values have to fit the 12
                    ' characters of AMTLWHGNR.
                    Dim f As String = "UPDATE " & TableName
                    f = f & " Set AMTLWHGNR=WHGNR"
                    msg = Db.DbsExecuteNoneQuery(f, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
                If Not Db.DbFieldExists(TableName, "KOSTENMIETE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "KOSTENMIETE", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld KOSTENMIETE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "NETTOMIETZINS", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "NETTOMIETZINS", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld NETTOMIETZINS konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "VWERT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "VWERT", "Double", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld VWERT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WSTWKNR", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WSTWKNR", "SmallInt", 0, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WSTWKNR konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WNARTSCE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WNARTSCE", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WNARTSCE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "WNARTDAT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "WNARTDAT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld WNARTDAT konnte nicht erstellt werden."
                End If
            End If

            TableName = "Strasse"
            ' Strasse is only extended and has no dependent tables.
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(TableName, "STREXPORT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STREXPORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STREXPORT konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists(TableName, "SPLZNAME", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "SPLZNAME", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld SPLZNAME konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "STRSPRACHE", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STRSPRACHE", "Text", 4, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STRSPRACHE konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "OBJEKT_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "OBJEKT_ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld OBJEKT_ID konnte nicht erstellt werden."
                End If

                ' ESTRID_ALT is Text 7 and ESTRSX_ALT is Text 2, both added before ESID, which is
                ' Text 9.
                If Not Db.DbFieldExists(TableName, "ESTRID_ALT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ESTRID_ALT", "Text", 7, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ESTRID_ALT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "ESTRSX_ALT", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ESTRSX_ALT", "Text", 2, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ESTRSX_ALT konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "ESID", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "ESID", "Text", 9, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld ESID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(TableName, "STROFFIZIEL", m_connectString) Then
                    If Not Db.DbFieldAdd(TableName, "STROFFIZIEL", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld STROFFIZIEL konnte nicht erstellt werden."
                End If
            End If

            TableName = "Besitzer"
            If Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                ' SORTBIS uses the chained one-line If form, unlike the other checks in this
                ' method.
                If Not Db.DbFieldExists(TableName, "SORTBIS", m_connectString) Then _
                    If Not Db.DbFieldAdd(TableName, "SORTBIS", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & TableName & ": Feld SORTBIS konnte nicht erstellt werden."

                ' ParzRechte is created only for databases that have Besitzer.
                TableName = "ParzRechte"
                If Not Db.TableExists(TableName, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(TableName, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Adds fields to Portal_Handbuch only. A missing Portal_Handbuch is not created here, and
        ''' the method then changes nothing.
        ''' </summary>
        Private Function UpdateTableHandbuch() As String
            ' All twenty-one fields use the chained one-line If. Each is tested alone, so a
            ' failure at one field leaves the later ones for the next run.
            If Db.TableExists("Portal_Handbuch", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Portal_Handbuch", "AREAID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "AREAID", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld AREAID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "REFID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "REFID", "Text", 40, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld REFID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "FRIST", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "FRIST", "Text", 10, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld FRIST konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "FRISTSORT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "FRISTSORT", "Text", 10, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld FRISTSORT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "STUFE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "STUFE", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld STUFE konnte nicht erstellt werden."

                ' CONTENTTYPE is added as Text 50. ResizeDocumentType sets it to 255 for
                ' Portal_Handbuch when that method is called.
                If Not Db.DbFieldExists("Portal_Handbuch", "CONTENTTYPE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "CONTENTTYPE", "Text", 50, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld CONTENTTYPE konnte nicht erstellt werden."

                ' CONTENTSIZE is Double here, while Portal_Users gets an Integer CONTENTSIZE.
                If Not Db.DbFieldExists("Portal_Handbuch", "CONTENTSIZE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "CONTENTSIZE", "Double", 0, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld CONTENTSIZE konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "CONTENT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "CONTENT", "Blob", 0, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld CONTENT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "KATEGORIE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "KATEGORIE", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld KATEGORIE konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "REGORT", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "REGORT", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld REGORT konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "PUBLISH", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "PUBLISH", "Text", 1, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld PUBLISH konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "PUBLICVIEW", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "PUBLICVIEW", "Text", 1, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld PUBLICVIEW konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "NOTIZ", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "NOTIZ", "Text", 255, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld NOTIZ konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "ABLAUF", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "ABLAUF", "Text", 10, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld ABLAUF konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "ANLAGE", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "ANLAGE", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld ANLAGE konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "ZNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "ZNR", "Text", 3, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld ZNR konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "GEBID", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "GEBID", "Text", 40, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld GEBID konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "GEBNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "GEBNR", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld GEBNR konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "WHGNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "WHGNR", "Text", 3, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld WHGNR konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "REGNR", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "REGNR", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld REGNR konnte nicht erstellt werden."

                If Not Db.DbFieldExists("Portal_Handbuch", "STATUS", m_connectString) Then _
                    If Not Db.DbFieldAdd("Portal_Handbuch", "STATUS", "Text", 20, m_connectString) _
                    Then Return "Tabelle Portal_Handbuch: Feld STATUS konnte nicht erstellt werden."
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' When Inventar is missing, the method ends at once. InventarBuch, InventarHist,
        ''' InventarDok and InventarKlasse are then not touched either, even if some of them exist.
        ''' </summary>
        Private Function UpdateTableAnlagen() As String
            Dim msg As String = ""
            Dim mySql As String = ""

            If Not Db.TableExists("Inventar", m_connectString, m_tableSchema) Then
                ' The empty string counts as success in SharedTabellen, so a database without
                ' Inventar passes this step unchanged.
                Return ""
            End If

            If Not Db.DbFieldExists("Inventar", "BEITRAG", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "BEITRAG", "Double", 0, m_connectString) _
                Then Return "Tabelle Inventar: Feld BEITRAG konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "INSTALLATION", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "INSTALLATION", "Double", 0, m_connectString) _
                Then Return "Tabelle Inventar: Feld INSTALLATION konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("Inventar", "ABGJAHR", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "ABGJAHR", "Text", 4, m_connectString) _
                Then Return "Tabelle Inventar: Feld ABGJAHR konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "NOTIZ", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "NOTIZ", "Text", 255, m_connectString) _
                Then Return "Tabelle Inventar: Feld NOTIZ konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("Inventar", "GEBID", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "GEBID", "Text", 40, m_connectString) _
                Then Return "Tabelle Inventar: Feld GEBID konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "GEBNR", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "GEBNR", "Text", 20, m_connectString) _
                Then Return "Tabelle Inventar: Feld GEBNR konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "PARZNR", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "PARZNR", "Text", 20, m_connectString) _
                Then Return "Tabelle Inventar: Feld PARZNR konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "HAUPTGRUPPE", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "HAUPTGRUPPE", "Text", 20, m_connectString) _
                Then Return "Tabelle Inventar: Feld HAUPTGRUPPE konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "REFANLAGE", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "REFANLAGE", "Text", 20, m_connectString) _
                Then Return "Tabelle Inventar: Feld REFANLAGE konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Inventar", "REFZNR", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "REFZNR", "Text", 3, m_connectString) _
                Then Return "Tabelle Inventar: Feld REFZNR konnte nicht erstellt werden."
            End If
            ' InventarID is the last Inventar column. InventarBuch is handled only after every
            ' Inventar field above has succeeded.
            If Not Db.DbFieldExists("Inventar", "InventarID", m_connectString) Then
                If Not Db.DbFieldAdd("Inventar", "InventarID", "Text", 40, m_connectString) _
                Then Return "Tabelle Inventar: Feld InventarID konnte nicht erstellt werden."
            End If

            If Db.TableExists("InventarBuch", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("InventarBuch", "ADRESSID", m_connectString) Then
                    If Not Db.DbFieldAdd("InventarBuch", "ADRESSID", "Text", 40, m_connectString) _
                    Then Return "Tabelle InventarBuch: Feld ADRESSID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("InventarBuch", "REFID", m_connectString) Then
                    If Not Db.DbFieldAdd("InventarBuch", "REFID", "Text", 40, m_connectString) _
                    Then Return "Tabelle InventarBuch: Feld REFID konnte nicht erstellt werden."
                End If
            End If

            ' InventarHist and InventarDok need only Inventar. InventarDok is also in the table
            ' list of ResizeDocumentType.
            If Not Db.TableExists("InventarHist", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("InventarHist", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            If Not Db.TableExists("InventarDok", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("InventarDok", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            ' InventarKlasse is only extended. Its NDAUERHRM2 fill reads NDAUER, which this class
            ' never adds.
            If Db.TableExists("InventarKlasse", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("InventarKlasse", "NDAUERHRM2", m_connectString) Then
                    If Not Db.DbFieldAdd("InventarKlasse", "NDAUERHRM2", "Integer", 0, m_connectString) _
                    Then Return "Tabelle InventarKlasse: Feld NDAUERHRM2 konnte nicht erstellt werden."

                    ' NDAUERHRM2 starts with the NDAUER value of each row, in the run that adds
                    ' it. This needs NDAUER in InventarKlasse.
                    mySql = "UPDATE InventarKlasse"
                    mySql = mySql & " SET NDAUERHRM2=NDAUER"
                    msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.DbFieldExists("InventarKlasse", "KATEGORIE", m_connectString) Then
                    If Not Db.DbFieldAdd("InventarKlasse", "KATEGORIE", "Text", 20, m_connectString) _
                    Then Return "Tabelle InventarKlasse: Feld KATEGORIE konnte nicht erstellt werden."
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' When Org_Organe is missing, the method ends at once, and Org_Rollen and Org_Mitglieder
        ''' are not touched either.
        ''' </summary>
        Private Function UpdateTableOrganisation() As String
            Dim msg As String
            Dim mySql As String

            If Not Db.TableExists("Org_Organe", m_connectString, m_tableSchema) Then
                Return ""
            End If

            ' GULTIGVON is tested before and apart from GULTIGBIS. A database that already has
            ' GULTIGBIS skips the fill, even when GULTIGVON was just added.
            If Not Db.DbFieldExists("Org_Organe", "GULTIGVON", m_connectString) Then
                If Not Db.DbFieldAdd("Org_Organe", "GULTIGVON", "Text", 10, m_connectString) _
                Then Return "Tabelle Org_Organe: Feld GULTIGVON konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Org_Organe", "GULTIGBIS", m_connectString) Then
                If Not Db.DbFieldAdd("Org_Organe", "GULTIGBIS", "Text", 10, m_connectString) _
                Then Return "Tabelle Org_Organe: Feld GULTIGBIS konnte nicht erstellt werden."

                ' The fill is tied to the add of GULTIGBIS. It sets both columns to '-' in every
                ' row, so any GULTIGVON values already present are replaced as well.
                mySql = "UPDATE Org_Organe"
                mySql = mySql & " SET GULTIGVON='-', GULTIGBIS='-'"
                msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                If msg.Length <> 0 Then Return msg
            End If

            ' Org_Rollen gets only ANSATZ2, while Org_Mitglieder below gets both ANSATZ1 and
            ' ANSATZ2.
            If Db.TableExists("Org_Rollen", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Org_Rollen", "ANSATZ2", m_connectString) Then
                    If Not Db.DbFieldAdd("Org_Rollen", "ANSATZ2", "Double", 0, m_connectString) _
                    Then Return "Tabelle Org_Rollen: Feld ANSATZ2 konnte nicht erstellt werden."
                End If

                ' Org_RolleAnsatz is created only for databases that have Org_Rollen.
                If Not Db.TableExists("Org_RolleAnsatz", m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate("Org_RolleAnsatz", m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            If Db.TableExists("Org_Mitglieder", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("Org_Mitglieder", "ANSATZ1", m_connectString) Then
                    If Not Db.DbFieldAdd("Org_Mitglieder", "ANSATZ1", "Double", 0, m_connectString) _
                    Then Return "Tabelle Org_Mitglieder: Feld ANSATZ1 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("Org_Mitglieder", "ANSATZ2", m_connectString) Then
                    If Not Db.DbFieldAdd("Org_Mitglieder", "ANSATZ2", "Double", 0, m_connectString) _
                    Then Return "Tabelle Org_Mitglieder: Feld ANSATZ2 konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("Org_Mitglieder", "INTERN", m_connectString) Then
                    If Not Db.DbFieldAdd("Org_Mitglieder", "INTERN", "SmallInt", 0, m_connectString) _
                     Then Return "Tabelle Org_Mitglieder: Feld INTERN konnte nicht erstellt werden."

                    ' Every existing Org_Mitglieder row gets INTERN 0, in the run that adds the
                    ' column.
                    mySql = "UPDATE Org_Mitglieder"
                    ' INTERN is SmallInt, so the fill writes the number 0 unquoted.
                    mySql = mySql & " SET INTERN=0"
                    msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                    If msg.Length <> 0 Then Return msg
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Extends cfCockpitData and cfCockpitZeile, each only when present, and creates neither.
        ''' Unlike several other helpers, it does not return early when the first table is missing.
        ''' </summary>
        Private Function UpdateTableControlling() As String
            Dim msg As String
            Dim mySql As String

            If Db.TableExists("cfCockpitData", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("cfCockpitData", "GEMEINDE", m_connectString) Then
                    ' GEMEINDE comes before the twelve month columns. A failure on it returns
                    ' before MONAT01 is checked.
                    If Not Db.DbFieldAdd("cfCockpitData", "GEMEINDE", "Text", 20, m_connectString) _
                    Then Return "Tabelle cfCockpitData: Feld GEMEINDE konnte nicht erstellt werden."
                End If

                ' PadLeft makes two-digit names, so 3 becomes MONAT03 and 12 stays MONAT12. There
                ' are twelve Double columns, MONAT01 to MONAT12.
                For n As Integer = 1 To 12
                    ' PadLeft(2, "0"c) is applied in the test, the add and the message alike, so
                    ' all three use the same name, for example MONAT07.
                    If Not Db.DbFieldExists("cfCockpitData", "MONAT" & n.ToString.PadLeft(2, "0"c), m_connectString) Then
                        If Not Db.DbFieldAdd("cfCockpitData", "MONAT" & n.ToString.PadLeft(2, "0"c), "Double", 0, m_connectString) _
                        Then Return "Tabelle cfCockpitData: Feld MONAT" & n.ToString.PadLeft(2, "0"c) & " konnte nicht erstellt werden."
                    End If
                Next
            End If

            If Db.TableExists("cfCockpitZeile", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("cfCockpitZeile", "ART", m_connectString) Then
                    If Not Db.DbFieldAdd("cfCockpitZeile", "ART", "Text", 1, m_connectString) _
                    Then Return "Tabelle cfCockpitZeile: Feld ART konnte nicht erstellt werden."

                    ' Every existing cfCockpitZeile row gets ART '0', in the run that adds ART.
                    ' NOPRINT below follows the same rule.
                    mySql = "Update cfCockpitZeile"
                    mySql = mySql & " Set ART='0'"
                    msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If

                If Not Db.DbFieldExists("cfCockpitZeile", "BERECHNUNG", m_connectString) Then
                    ' BERECHNUNG is a Memo and gets no fill, unlike ART and NOPRINT around it.
                    If Not Db.DbFieldAdd("cfCockpitZeile", "BERECHNUNG", "Memo", 0, m_connectString) _
                    Then Return "Tabelle cfCockpitZeile: Feld BERECHNUNG konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("cfCockpitZeile", "NOPRINT", m_connectString) Then
                    If Not Db.DbFieldAdd("cfCockpitZeile", "NOPRINT", "Text", 1, m_connectString) _
                    Then Return "Tabelle cfCockpitZeile: Feld NOPRINT konnte nicht erstellt werden."

                    mySql = "Update cfCockpitZeile"
                    mySql = mySql & " Set NOPRINT='0'"
                    msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)

                    If msg.Length <> 0 Then Return msg
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' When PenKopf is missing, the method returns an empty string without doing anything.
        ''' </summary>
        Private Function UpdateTableBau() As String
            If Not Db.TableExists("PenKopf", m_connectString, m_tableSchema) Then
                Return ""
            End If

            If Not Db.DbFieldExists("PenKopf", "GEMEINDE", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "GEMEINDE", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld GEMEINDE konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "RECHNR", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "RECHNR", "Text", 30, m_connectString) _
                Then Return "Tabelle PenKopf: Feld RECHNR konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "REGORT", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "REGORT", "Text", 50, m_connectString) _
                Then Return "Tabelle PenKopf: Feld REGORT konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("PenKopf", "PROZESS", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "PROZESS", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld PROZESS konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "KTR", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "KTR", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld KTR konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("PenKopf", "PARZSTR1", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "PARZSTR1", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld PARZSTR1 konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "REFID", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "REFID", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld REFID konnte nicht erstellt werden."
            End If

            ' BAUBEGINN and BAUENDE are added to PenKopf here and to BauPRO in Version82.
            ' DeleteUnusedTablesAndFields removes them only from BauPRO.
            If Not Db.DbFieldExists("PenKopf", "BAUBEGINN", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "BAUBEGINN", "Text", 10, m_connectString) _
                Then Return "Tabelle PenKopf: Feld BAUBEGINN konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "BAUENDE", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "BAUENDE", "Text", 10, m_connectString) _
                Then Return "Tabelle PenKopf: Feld BAUENDE konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "REGNRHRM", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "REGNRHRM", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld REGNRHRM konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("PenKopf", "ZONE3", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "ZONE3", "Text", 30, m_connectString) _
                Then Return "Tabelle PenKopf: Feld ZONE3 konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("PenKopf", "KONTO", m_connectString) Then
                If Not Db.DbFieldAdd("PenKopf", "KONTO", "Text", 20, m_connectString) _
                Then Return "Tabelle PenKopf: Feld KONTO konnte nicht erstellt werden."
            End If

            Return ""
        End Function

        ''' <summary>
        ''' When Pendenz is missing, the method returns an empty string without doing anything.
        ''' Otherwise it adds INFO11 to INFO16 as Text 255 among the other fields.
        ''' </summary>
        Private Function UpdateTablePendenz() As String
            If Not Db.TableExists("Pendenz", m_connectString, m_tableSchema) Then
                Return ""
            End If

            ' PARZSTR1 and REGNRHRM have the same type and width, Text 20, as in PenKopf.
            If Not Db.DbFieldExists("Pendenz", "PARZSTR1", m_connectString) Then
                If Not Db.DbFieldAdd("Pendenz", "PARZSTR1", "Text", 20, m_connectString) _
                Then Return "Tabelle Pendenz: Feld PARZSTR1 konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists("Pendenz", "REGNRHRM", m_connectString) Then
                If Not Db.DbFieldAdd("Pendenz", "REGNRHRM", "Text", 20, m_connectString) _
                Then Return "Tabelle Pendenz: Feld REGNRHRM konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists("Pendenz", "ZEIT1", m_connectString) Then
                If Not Db.DbFieldAdd("Pendenz", "ZEIT1", "Text", 5, m_connectString) _
                Then Return "Tabelle Pendenz: Feld ZEIT1 konnte nicht erstellt werden."
            End If

            ' The list gives INFO11 to INFO16, six fields. fld is the one name used for the test,
            ' the add and the message.
            For Each fld As String In {"INFO11", "INFO12", "INFO13", "INFO14", "INFO15", "INFO16"}
                If Not Db.DbFieldExists("Pendenz", fld, m_connectString) Then
                    If Not Db.DbFieldAdd("Pendenz", fld, "Text", 255, m_connectString) _
                    Then Return "Tabelle Pendenz: Feld " & fld & " konnte nicht erstellt werden."
                End If
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Adds fields only to an existing PendenzAdr. DeleteUnusedTablesAndFields drops PARZNR
        ''' from the same table.
        ''' </summary>
        Private Function UpdateTablePendenzAdr() As String
            If Db.TableExists("PendenzAdr", m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists("PendenzAdr", "DATUM", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "DATUM", "Text", 10, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld DATUM konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("PendenzAdr", "BETRAG", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "BETRAG", "Double", 0, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld BETRAG konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("PendenzAdr", "NOTIZ", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "NOTIZ", "Text", 255, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld NOTIZ konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("PendenzAdr", "FOLGE", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "FOLGE", "Text", 20, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld FOLGE konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("PendenzAdr", "TOPID", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "TOPID", "Text", 40, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld TOPID konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("PendenzAdr", "OBJEKT_ID", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "OBJEKT_ID", "Text", 40, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld OBJEKT_ID konnte nicht erstellt werden."
                End If

                ' REFBEREICH is Text 20, REFFALLID Text 40 and REFFALLZNR Text 2, each checked on
                ' its own.
                If Not Db.DbFieldExists("PendenzAdr", "REFBEREICH", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "REFBEREICH", "Text", 20, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld REFBEREICH konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("PendenzAdr", "REFFALLID", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "REFFALLID", "Text", 40, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld REFFALLID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists("PendenzAdr", "REFFALLZNR", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "REFFALLZNR", "Text", 2, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld REFFALLZNR konnte nicht erstellt werden."
                End If

                If Not Db.DbFieldExists("PendenzAdr", "GRUPPE", m_connectString) Then
                    If Not Db.DbFieldAdd("PendenzAdr", "GRUPPE", "Text", 20, m_connectString) _
                    Then Return "Tabelle PendenzAdr: Feld GRUPPE konnte nicht erstellt werden."
                End If
            End If

            Return ""
        End Function

        ''' <summary>
        ''' This method is not part of SharedTabellen and has to be called on its own. When BauPRO
        ''' is missing, it does nothing.
        ''' </summary>
        Public Function UpdateTableBaustatistik() As String
            Dim msg As String

            If Not Db.TableExists("BauPRO", m_connectString, m_tableSchema) Then
                Return ""
            End If

            ' WORKDONE is Text 20 in BauPRO and later also in an existing BauBuilding, with the
            ' same width.
            If Not Db.DbFieldExists("BauPRO", "WORKDONE", m_connectString) Then
                If Not Db.DbFieldAdd("BauPRO", "WORKDONE", "Text", 20, m_connectString) _
                Then Return "Tabelle BauPRO: Feld WORKDONE konnte nicht erstellt werden."
            End If

            ' Each of the three tables is either created or, when present, given NEU. Only
            ' BauBuilding also gets ArtDerArbeiten, ARBID and WORKDONE. A table created in this
            ' run is not checked for these fields until the next run.
            For Each table As String In {"BauBuilding", "BauBuildEnt", "BauDwelling"}

                ' table holds one of the three names in each pass, so every message names the
                ' table being handled.
                If Not Db.TableExists(table, m_connectString, m_tableSchema) Then
                    msg = Db.DbTableCreate(table, m_connectString, m_tableSchema)
                    If msg.Length <> 0 Then Return msg
                Else
                    If Not Db.DbFieldExists(table, "NEU", m_connectString) Then
                        If Not Db.DbFieldAdd(table, "NEU", "Text", 1, m_connectString) _
                        Then Return "Tabelle " & table & ": Feld NEU konnte nicht erstellt werden."
                    End If

                    ' The string comparison with "BauBuilding" picks out the one table that gets
                    ' three extra fields.
                    If table = "BauBuilding" Then
                        If Not Db.DbFieldExists(table, "ArtDerArbeiten", m_connectString) Then
                            If Not Db.DbFieldAdd(table, "ArtDerArbeiten", "Text", 20, m_connectString) _
                            Then Return "Tabelle " & table & ": Feld ArtDerArbeiten konnte nicht erstellt werden."
                        End If

                        If Not Db.DbFieldExists(table, "ARBID", m_connectString) Then
                            If Not Db.DbFieldAdd(table, "ARBID", "SmallInt", 0, m_connectString) _
                            Then Return "Tabelle " & table & ": Feld ARBID konnte nicht erstellt werden."
                        End If

                        If Not Db.DbFieldExists(table, "WORKDONE", m_connectString) Then
                            If Not Db.DbFieldAdd(table, "WORKDONE", "Text", 20, m_connectString) _
                            Then Return "Tabelle " & table & ": Feld WORKDONE konnte nicht erstellt werden."
                        End If
                    End If
                End If
            Next

            ' BauUnbinded and BauJournal are only created, never extended. They are tried only
            ' after all three tables of the loop have succeeded.
            If Not Db.TableExists("BauUnbinded", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("BauUnbinded", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            If Not Db.TableExists("BauJournal", m_connectString, m_tableSchema) Then
                msg = Db.DbTableCreate("BauJournal", m_connectString, m_tableSchema)
                If msg.Length <> 0 Then Return msg
            End If

            Return ""
        End Function

        ''' <summary>
        ''' When sh_Dossier is missing, the method ends at once. sh_Personen, sh_Einkommen and
        ''' sh_FibuImport are then left as they are, even if they exist.
        ''' </summary>
        Private Function UpdateTableSozialhilfe() As String
            Dim tbl As String
            tbl = "sh_Dossier"

            If Not Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                Return ""
            End If

            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(tbl, "B_BER_SKOS_2005", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "B_BER_SKOS_2005", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld B_BER_SKOS_2005 konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(tbl, "SEDEX_MESSAGEID", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "SEDEX_MESSAGEID", "Text", 40, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld SEDEX_MESSAGEID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(tbl, "SEDEX_LASTDATUM", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "SEDEX_LASTDATUM", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld SEDEX_LASTDATUM konnte nicht erstellt werden."
                End If
            End If

            tbl = "sh_Personen"
            ' sh_Personen and sh_Einkommen are each checked for presence, and either can be
            ' missing without ending the method.
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(tbl, "AUF_PLZ_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "AUF_PLZ_ID", "Text", 10, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld AUF_PLZ_ID konnte nicht erstellt werden."
                End If
                If Not Db.DbFieldExists(tbl, "B_SEPERATE_UNTERSTUETZUNG", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "B_SEPERATE_UNTERSTUETZUNG", "Text", 1, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld B_SEPERATE_UNTERSTUETZUNG konnte nicht erstellt werden."
                End If
            End If

            tbl = "sh_Einkommen"
            If Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                If Not Db.DbFieldExists(tbl, "MASSNAHME_GRUND_ID", m_connectString) Then
                    If Not Db.DbFieldAdd(tbl, "MASSNAHME_GRUND_ID", "Text", 3, m_connectString) _
                    Then Return "Tabelle " & tbl & ": Feld MASSNAHME_GRUND_ID konnte nicht erstellt werden."
                End If
            End If

            tbl = "sh_FibuImport"
            ' A missing sh_FibuImport ends the method here. The tables above have already been
            ' handled by then.
            If Not Db.TableExists(tbl, m_connectString, m_tableSchema) Then
                Return ""
            End If

            ' The four sh_FibuImport fields are added in order. DeleteUnusedTablesAndFields
            ' removes HKTO from this same table.
            If Not Db.DbFieldExists(tbl, "TYP", m_connectString) Then
                If Not Db.DbFieldAdd(tbl, "TYP", "Text", 2, m_connectString) _
                Then Return "Tabelle " & tbl & ": Feld TYP konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists(tbl, "KLIENTENKONTO_FREMD", m_connectString) Then
                If Not Db.DbFieldAdd(tbl, "KLIENTENKONTO_FREMD", "Text", 50, m_connectString) _
                Then Return "Tabelle " & tbl & ": Feld KLIENTENKONTO_FREMD konnte nicht erstellt werden."
            End If
            If Not Db.DbFieldExists(tbl, "MONAT", m_connectString) Then
                ' MONAT is Text 2, as in FibuBuchung and PendenzPflege.
                If Not Db.DbFieldAdd(tbl, "MONAT", "Text", 2, m_connectString) _
                Then Return "Tabelle " & tbl & ": Feld MONAT konnte nicht erstellt werden."
            End If

            If Not Db.DbFieldExists(tbl, "FIBU_ID", m_connectString) Then
                If Not Db.DbFieldAdd(tbl, "FIBU_ID", "Text", 40, m_connectString) _
                Then Return "Tabelle " & tbl & ": Feld FIBU_ID konnte nicht erstellt werden."
            End If

            Return ""
        End Function

        Private Function UpdateProjektTabellen_TOREMOVE() As String
            Dim msg As String
            Dim project As Karteien.Projekt.Item
            Dim auftraege As New Karteien.Auftrag.Items
            Dim mySql As String
            Dim daten As ArrayList

            auftraege.Read_TOCHECK("", "", m_connectString)
            For Each auftrag As Karteien.Auftrag.Item In auftraege.List
                If Not Karteien.Projekt.IsExisting(auftrag.ID, m_connectString) Then
                    mySql = "Select LC From ProjTermin"
                    mySql = mySql & " Where AUFTRAG='" & Replace(auftrag.ID, "'", "''") & "'"
                    mySql = mySql & " And BEREICH='" & Replace(auftrag.Bereich, "'", "''") & "'"
                    daten = Db.LoadDataArray(mySql, m_connectString)

                    If Not daten Is Nothing Then
                        If daten.Count <> 0 Then
                            project = New Karteien.Projekt.Item

                            project.ID = auftrag.ID
                            project.Bezeichnung = auftrag.Bezeichnung
                            project.Beschrieb = auftrag.Bemerkung
                            project.Budget = 0.0

                            If Runtime.Check.IsNumeric(auftrag.Budget) Then
                                project.Budget = Convert.ToDouble(auftrag.Budget)
                            End If

                            project.FibuKonto = auftrag.FibuKonto
                            project.KoreKonto = auftrag.KoreKonto
                            project.KoreTyp = auftrag.KoreTyp
                            project.Beginn = auftrag.AuftragsBeginn
                            project.Ende = auftrag.AuftragsEnde
                            project.Gruppe = auftrag.Gruppe
                            project.Projektleiter = auftrag.Projektleiter
                            project.Status = auftrag.AuftragsStatus

                            msg = project.Save("SYSTEM", m_connectString)
                            If msg.Length <> 0 Then
                                Return msg
                            End If

                            mySql = "UPDATE ProjTermin"
                            mySql = mySql & " SET PROJEKT=AUFTRAG"
                            mySql = mySql & " WHERE AUFTRAG='" & Replace(auftrag.ID, "'", "''") & "'"
                            mySql = mySql & " AND BEREICH='" & Replace(auftrag.Bereich, "'", "''") & "'"
                            msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                            If msg.Length <> 0 Then
                                Return msg
                            End If
                        End If
                    End If
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Widens Faktura.POS to 4 characters and prefixes every value with '0'. For example, '12'
        ''' becomes '012', while '-' and '--' stay unchanged. The size checks make it stop before
        ''' any change when the size cannot be read or is already 4. That keeps a second call from
        ''' adding another '0'.
        ''' </summary>
        Public Function ResizeFakturaPOS() As String
            Dim msg As String
            Dim mySql As String

            ' Without Faktura, the method returns an empty string, so a missing table counts as
            ' success.
            If Db.TableExists("Faktura", m_connectString, m_tableSchema) Then
                Dim size As Integer

                ' The size is read once, and both stop conditions test this value. Any other size,
                ' larger or smaller than 4, goes on to the resize to 4.
                size = Db.FieldSize("Faktura", "POS", m_connectString)
                If size = 0 Then
                    Return "Aktuelle Feldlänge konnte nicht ermittelt werden. Aktion abgebrochen."
                End If
                ' This is the only guard against a second prefix. If the resize succeeds and the
                ' UPDATE then fails, a later call stops here while POS still lacks the prefix.
                If size = 4 Then
                    Return "Die Spalte POS ist bereits 4 Zeichen lang. Aktion abgebrochen."
                End If

                ' The resize comes before the UPDATE, so each prefixed value has room. A
                ' three-character POS such as '123' becomes '0123', four characters.
                If Not Db.DbFieldResize("Faktura", "POS", 4, m_connectString) Then
                    Return "FEHLER: Feldlänge konnte nicht erhöht werden."
                End If

                mySql = "UPDATE Faktura"
                ' '0' + POS depends on the database treating + on text columns as concatenation.
                mySql = mySql & " SET POS='0' + POS"
                ' POS values that are Null also stay unchanged, since Not In does not match Null.
                mySql = mySql & " Where POS Not In ('-','--')"
                msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
                If msg.Length <> 0 Then
                    Return msg
                End If
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Widens VORNAME to 100 and then copies VORNAME into RUFNAME where RUFNAME holds '-', '--'
        ''' or Null. There is no TableExists check, so Adresse must be present.
        ''' </summary>
        Public Function ResizeAdresseVornameAndFillRufname() As String
            Dim msg As String
            Dim size As Integer
            Dim mySql As String

            ' The size decides only whether to resize. The two updates after the Select run
            ' whenever no resize has failed.
            size = Db.FieldSize("Adresse", "VORNAME", m_connectString)
            Select Case size
                ' The resize is skipped here, but the two RUFNAME updates below still run.
                Case 0 'Feld existiert nicht
                ' A VORNAME already at 100 needs no change.
                Case 100
                Case Else
                    ' Any other size, larger or smaller than 100, is set to 100.
                    If Not Db.DbFieldResize("Adresse", "VORNAME", 100, m_connectString) Then
                        Return "FEHLER: Feldlänge konnte nicht erhöht werden."
                    End If
            End Select

            mySql = "UPDATE Adresse"
            ' The copy is a column-to-column assignment done in the database. No value passes
            ' through this code, and no quoting is needed.
            mySql = mySql & " SET RUFNAME=VORNAME"
            mySql = mySql & " Where RUFNAME In ('-','--')"
            ' This update copies only into rows whose RUFNAME is '-' or '--'. Rows with any other
            ' RUFNAME keep it.
            msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)
            If msg.Length <> 0 Then
                Return msg
            End If

            mySql = "UPDATE Adresse"
            mySql = mySql & " SET RUFNAME=VORNAME"
            mySql = mySql & " Where RUFNAME Is Null"
            ' Null needs its own statement, because In ('-','--') never matches Null. The message
            ' of this second update is returned directly, so an empty string means both updates
            ' succeeded.
            msg = Db.DbsExecuteNoneQuery(mySql, m_connectString)

            Return msg
        End Function

        ''' <summary>
        ''' Widens CONTENTTYPE to 255 in each listed table that exists. A size of 0 or exactly 255
        ''' is left alone, and any other size, including one above 255, is set to 255. The first
        ''' failed resize ends the loop.
        ''' </summary>
        Public Function ResizeDocumentType() As String
            ' Prozess is created in SharedTabellen and DokVorlage in Version82. Calling this
            ' method after those lets their CONTENTTYPE be handled as well.
            For Each table As String In {"Portal_Handbuch", "PenDok", "PendenzDok", "InventarDok", "DokVorlage", "AdresseDok",
                                         "Prozess", "Portal_Users"}
                If Db.TableExists(table, m_connectString, m_tableSchema) Then
                    ' The size is read once per table and compared with two fixed values. It is
                    ' not read again after the resize.
                    Select Case Db.FieldSize(table, "CONTENTTYPE", m_connectString)
                        Case 0
                        Case 255
                        Case Else
                            If Not Db.DbFieldResize(table, "CONTENTTYPE", 255, m_connectString) _
                            Then Return "FEHLER: Feldlänge konnte nicht erhöht werden."
                    End Select
                End If
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Shared, so it works from a connection string alone and passes Nothing as the table list.
        ''' For dossiers with BEREICH 'ALBV' or 'MBH', it renumbers EINKOMMEN_ID in sh_Einkommen
        ''' rows with ADRESSID 'UE-999999' and GRUPPE 'ZE'.
        ''' </summary>
        Public Shared Function UpdateEinkommensID_SH(connectString As String) As String
            Dim myTable As DataTable
            ' old and new1 are paired by index and must have the same length. With old(0) = "10"
            ' and new1(0) = "15", every matching 10 becomes 15, so a second run finds no 10 left
            ' and changes nothing.
            Dim old As String() = {"10"}
            Dim new1 As String() = {"15"}
            Dim msg As String = ""
            Dim mySql As String
            Dim row As DataRow
            Dim id As String

            ' Nothing is passed as the table list, so TableExists works here without a preloaded
            ' schema.
            If Not Db.TableExists("sh_Einkommen", connectString, Nothing) Then
                Return ""
            End If

            ' Only dossier IDs are read. The update below matches the sh_Einkommen rows whose ID
            ' equals the dossier ID.
            mySql = "SELECT ID FROM sh_Dossier"
            mySql = mySql & " WHERE BEREICH IN ('ALBV', 'MBH')"
            ' A Nothing result ends with msg still empty, so the method then reports success
            ' without any update.
            myTable = Db.GetDataTable(mySql, connectString, Db.ConnectionType.Missing)
            If Not myTable Is Nothing Then
                ' One UPDATE is sent per dossier and per pair in old and new1. With one pair and,
                ' for example, 40 dossiers, that is 40 statements.
                For Each row In myTable.Rows
                    id = Runtime.Check.IsVar(row("ID"))

                    For n As Integer = 0 To old.Length - 1
                        mySql = "UPDATE sh_Einkommen"
                        ' old and new1 are written without doubling apostrophes because they are
                        ' fixed literals. A value with an apostrophe added to either array would
                        ' break the statement.
                        mySql = mySql & " SET EINKOMMEN_ID='" & new1(n) & "'"
                        mySql = mySql & " WHERE EINKOMMEN_ID='" & old(n) & "'"
                        mySql = mySql & " AND ID='" & Replace(id, "'", "''") & "'"
                        mySql = mySql & " AND ADRESSID='UE-999999'"
                        mySql = mySql & " AND GRUPPE='ZE'"
                        msg = Db.DbsExecuteNoneQuery(mySql, connectString)
                        If msg.Length <> 0 Then
                            ' This Exit For only leaves the inner loop over old. The check after
                            ' it ends the loop over dossiers as well.
                            Exit For
                        End If
                    Next
                    If msg.Length <> 0 Then
                        Exit For
                    End If
                Next
            End If

            ' When every update succeeds, msg holds the empty message of the last one. Otherwise
            ' it holds the message that stopped the loops.
            Return msg
        End Function

        ''' <summary>
        ''' Sets QmsPendenz.GEZNR to 3 characters. It stops with a message when the size cannot be
        ''' read or is already 3, and any other size is set to 3.
        ''' </summary>
        Public Function ResizeQmsPendenzGEZNR() As String
            If Db.TableExists("QmsPendenz", m_connectString, m_tableSchema) Then
                Dim size As Integer

                ' A size of 0 or 3 stops with a German message instead of an empty string, so
                ' callers testing the length see these cases as not done.
                size = Db.FieldSize("QmsPendenz", "GEZNR", m_connectString)
                If size = 0 Then
                    Return "Aktuelle Feldlänge konnte nicht ermittelt werden. Aktion abgebrochen."
                End If
                If size = 3 Then
                    Return "Die Spalte GEZNR ist bereits 3 Zeichen lang. Aktion abgebrochen."
                End If

                ' Any size other than 0 or 3, for example 2 or 5, goes to DbFieldResize with 3.
                If Not Db.DbFieldResize("QmsPendenz", "GEZNR", 3, m_connectString) Then

                    Return "FEHLER: Feldlänge konnte nicht erhöht werden."
                End If
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Shared and guarded by its own type check, so a repeated call returns an empty string
        ''' without changing anything.
        ''' </summary>
        Public Shared Function ChangeFeldTypVerfahrenDAUER(ByVal connectString As String) As String
            Dim msg As String

            ' No TableExists check is made, and the type check runs against Verfahren directly.
            If Db.IsFieldTypeInt32("Verfahren", "DAUER", connectString) Then
                Return ""
            End If

            ' The message of DbFieldChange is returned unchanged and is empty on success.
            msg = Db.DbFieldChange("Verfahren", "DAUER", Db.DbType.dbInt32, connectString)

            Return msg
        End Function

        ''' <summary>
        ''' Replaces PenKopf.BEZ2 with a Memo column through a copy. The steps are: add TEMP_BEZ2,
        ''' copy, drop BEZ2, add a new BEZ2, copy back, drop TEMP_BEZ2. Between dropping BEZ2 and
        ''' the copy back, the data exists only in TEMP_BEZ2. After a failure in that stretch,
        ''' TEMP_BEZ2 must be kept until BEZ2 has been refilled from it.
        ''' </summary>
        Public Shared Function ChangeFeldtypPenkopfBEZ2(ByVal connectString As String) As String
            Dim msg As String
            Dim mySql As String

            ' TEMP_BEZ2 is added without an existence check. If a column of that name is left from
            ' an interrupted run, this call succeeds only if DbFieldAdd accepts a column that is
            ' already there.
            If Not Db.DbFieldAdd("PenKopf", "TEMP_BEZ2", "Memo", 0, connectString) Then
                ' Nothing else has changed yet at this point, so a failure here leaves PenKopf as
                ' it was.
                Return "Feld TEMP_BEZ2 konnte nicht erstellt werden."
            End If

            mySql = "UPDATE PenKopf"
            mySql = mySql & " SET TEMP_BEZ2=BEZ2"
            msg = Db.DbsExecuteNoneQuery(mySql, connectString)
            If msg.Length <> 0 Then
                Return msg
            End If

            ' The delete comes only after the copy has succeeded, so a failed copy returns while
            ' BEZ2 is still intact.
            If Not Db.DbFieldDelete("PenKopf", "BEZ2", connectString) Then
                Return "Feld BEZ2 konnte nicht gelöscht werden."
            End If

            ' BEZ2 is added again as a Memo, so the column comes back under its old name with the
            ' new type.
            If Not Db.DbFieldAdd("PenKopf", "BEZ2", "Memo", 0, connectString) Then
                Return "Feld BEZ2 konnte nicht erstellt werden."
            End If

            mySql = "UPDATE PenKopf"
            mySql = mySql & " SET BEZ2=TEMP_BEZ2"
            ' The copy back uses DbsExecuteX, not DbsExecuteNoneQuery. A non-empty message returns
            ' with BEZ2 empty and the data still in TEMP_BEZ2.
            msg = Db.DbsExecuteX(mySql, connectString)
            If msg.Length <> 0 Then
                Return msg
            End If

            ' A failure here leaves the data complete in BEZ2, with TEMP_BEZ2 still present beside
            ' it.
            If Not Db.DbFieldDelete("PenKopf", "TEMP_BEZ2", connectString) Then
                Return "Feld TEMP_BEZ2 konnte nicht gelöscht werden."
            End If

            Return ""
        End Function

        ''' <summary>
        ''' This follows the same copy, drop, re-add and copy-back order as
        ''' ChangeFeldtypPenkopfBEZ2, with Text 255 columns. Between dropping BEZ and the copy back,
        ''' the data exists only in TEMP_BEZ, which must be kept after a failure in that stretch.
        ''' </summary>
        Public Shared Function ChangeFeldtypPenkopfBEZ(ByVal connectString As String) As String
            Dim msg As String
            Dim mySql As String

            ' Unlike the BEZ2 variant, the temporary column here is Text 255, so BEZ values must
            ' fit 255 characters for the copy.
            If Not Db.DbFieldAdd("PenKopf", "TEMP_BEZ", "Text", 255, connectString) Then
                Return "Feld TEMP_BEZ konnte nicht erstellt werden."
            End If

            mySql = "UPDATE PenKopf"
            mySql = mySql & " SET TEMP_BEZ=BEZ"
            msg = Db.DbsExecuteNoneQuery(mySql, connectString)
            If msg.Length <> 0 Then
                Return msg
            End If

            ' BEZ is dropped only after the copy into TEMP_BEZ has succeeded, so a failed copy
            ' returns with BEZ intact.
            If Not Db.DbFieldDelete("PenKopf", "BEZ", connectString) Then
                Return "Feld BEZ konnte nicht gelöscht werden."
            End If

            If Not Db.DbFieldAdd("PenKopf", "BEZ", "Text", 255, connectString) Then
                Return "Feld BEZ konnte nicht erstellt werden."
            End If

            mySql = "UPDATE PenKopf"
            mySql = mySql & " SET BEZ=TEMP_BEZ"
            ' The copy back uses DbsExecuteX, as in ChangeFeldtypPenkopfBEZ2. A message here
            ' leaves BEZ empty and the data in TEMP_BEZ.
            msg = Db.DbsExecuteX(mySql, connectString)
            If msg.Length <> 0 Then
                Return msg
            End If

            If Not Db.DbFieldDelete("PenKopf", "TEMP_BEZ", connectString) Then
                Return "Feld TEMP_BEZ konnte nicht gelöscht werden."
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Renumbers cost and finance accounts in Stamm to the numbers held in their own rows, and
        ''' writes one line per account to pathProtokoll. The file is overwritten, not appended to,
        ''' and is written as UTF-8 with a byte order mark. The first pass renames TYP 'S' and 'T'
        ''' rows to KONTO. The second renames TYP 'Y' rows to KATEGORIE and runs only when the first
        ''' pass ended without a stopping message.
        ''' </summary>
        Public Shared Function ChangeIdToHRM2(pathProtokoll As String, connectString As String) As String
            ' False as the second argument overwrites an existing file. The writer is opened
            ' before Try, so failing to open the file throws before any database work.
            Dim writer As New IO.StreamWriter(pathProtokoll, False, System.Text.Encoding.UTF8)
            Dim daten As DataTable
            Dim msg As String = ""
            Dim mySql As String
            Dim row As DataRow
            Dim konto As String
            Dim id As String
            Dim typ As String
            Dim meld() As String
            ' transfer is set anew for each renamed row, based on that row's TYP.
            Dim transfer As Boolean

            Try

            ' LC <> 'J' also leaves out rows whose LC is Null, since such a comparison is never
            ' true for Null. All rows are read before the first rename, in ID order, so the loop
            ' works on the IDs as they were at that moment.
            mySql = "SELECT ID"
            mySql = mySql & ", KONTO"
            mySql = mySql & ", TYP"
            mySql = mySql & " FROM Stamm"
            mySql = mySql & " WHERE TYP IN ('S','T')"
            mySql = mySql & " AND LC<>'J'"
            mySql = mySql & " ORDER BY ID"
            ' A Nothing result skips the first pass and leaves msg empty, so the second pass still
            ' runs.
            daten = Db.GetDataTable(mySql, connectString, Db.ConnectionType.Missing)
            If Not daten Is Nothing Then
                For Each row In daten.Rows
                    typ = Runtime.Check.IsVar(row("TYP"))
                    id = Runtime.Check.IsVar(row("ID"))
                    konto = Runtime.Check.IsVar(row("KONTO"))

                    ' An empty target number is only logged and the row is kept. A target equal to
                    ' the current ID needs no rename and writes no log line.
                    If konto.Length = 0 Then
                        ' The log line starts with TYP and ID, for example T-4100 for a row with
                        ' TYP 'T' and ID '4100'.
                        writer.WriteLine(typ & "-" & id & ": Konto HRM2 nicht eingetragen.")
                    ElseIf konto = id Then
                    Else
                        ' Rows of TYP 'S' are renamed with transfer True and rows of TYP 'T' with
                        ' transfer False.
                        transfer = True
                        If typ = "T" Then transfer = False
                        ' Rename gets connectString and True as its last two arguments. Its array
                        ' result decides both the log line and whether the loop goes on.
                        meld = Karteien.KontoKore.Rename(id, konto, transfer, connectString, True)
                        ' Rename must return at least two elements. Element 0 is a note for this
                        ' row's log line, and an empty note logs the success text, for example
                        ' "S-3000: auf Nr. 3000.01 umgeteilt.". Element 1 is a message that stops
                        ' the whole conversion.
                        If meld(0).Length = 0 Then
                            writer.WriteLine(typ & "-" & id & ": auf Nr. " & konto & " umgeteilt.")
                        Else
                            writer.WriteLine(typ & "-" & id & ": " & meld(0))
                        End If

                        ' A non-empty second element ends the first pass, and because msg is then
                        ' non-empty, the second pass is skipped too. Rows renamed before that
                        ' point stay renamed.
                        msg = meld(1)
                        If msg.Length <> 0 Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' The second pass logs with the prefix "F-" and takes its target number from KATEGORIE
            ' instead of KONTO.
            If msg.Length = 0 Then
                mySql = "SELECT ID"
                mySql = mySql & ", KATEGORIE"
                mySql = mySql & " FROM Stamm"
                mySql = mySql & " WHERE TYP='Y'"
                mySql = mySql & " AND LC<>'J'"
                mySql = mySql & " ORDER BY ID"
                daten = Db.GetDataTable(mySql, connectString, Db.ConnectionType.Missing)
                If Not daten Is Nothing Then
                    For Each row In daten.Rows
                        id = Runtime.Check.IsVar(row("ID"))
                        konto = Runtime.Check.IsVar(row("KATEGORIE"))

                        If konto.Length = 0 Then
                            writer.WriteLine("F-" & id & ": Konto HRM2 nicht eingetragen.")
                        ElseIf konto = id Then
                        Else
                            ' Finanzkonto.Rename takes no transfer flag. Its result is read as in
                            ' the first pass: element 0 for the log line and element 1 for
                            ' stopping.
                            meld = Karteien.Finanzkonto.Rename(id, konto, connectString, True)
                            If meld(0).Length = 0 Then
                                writer.WriteLine("F-" & id & ": auf Nr. " & konto & " umgeteilt.")
                            Else
                                writer.WriteLine("F-" & id & ": " & meld(0))
                            End If

                            msg = meld(1)
                            If msg.Length <> 0 Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            ' The log is closed here, also when an exception is thrown inside either pass.
            Finally
                writer.Close()
            End Try

            ' msg is empty when both passes finish. Otherwise it holds the stopping message from
            ' whichever pass ended early.
            Return msg
        End Function

    End Class

End Namespace
