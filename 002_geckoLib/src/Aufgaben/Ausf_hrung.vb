' Reads and writes task rows of the PenAufgabe table for a case identified by FALLID and ZNR,
' joined with MyInternCode entries of group BAUAUFGABE for their description and sort order. The
' shared methods of Ausführung build SQL text, pass every string value through SqlText, and hand
' it to gecko.lib.Data.Db for existence checks, deletes, fee totals and listings. Items.Read turns
' each result row into an Item through its DataRow constructor and collects them in the typed
' ItemsCollection, and GetItem and the case-based GetItems sit on top of Read. Item.Save writes
' one row back by edit or insert and can copy its amounts onto a linked PenPos or PendenzPos row.
' Most of the query methods return early with Nothing, False or an empty string when the module ID
' is "PEKO".
Namespace Aufgaben

    Public Class Ausführung

        ''' <summary>
        ''' Maps a cost group name to a short label, comparing after ToUpper so case does not
        ''' matter; for example "kanal1" becomes "KANAL1" and yields "ARA". Any name not listed
        ''' yields an empty string, and the argument must not be Nothing because ToUpper is called
        ''' on it directly.
        ''' </summary>
        Public Shared ReadOnly Property Kurzbezeichnung(ByVal pKostengruppe As String) As String
            Get
                Dim strResult As String = ""
                pKostengruppe = pKostengruppe.ToUpper()
                If pKostengruppe = "ENTSCHEID" Then
                    strResult = "BB"
                ElseIf pKostengruppe = "KONTROLLE" Then
                    strResult = "BK"
                ElseIf pKostengruppe = "KANAL1" Then
                    strResult = "ARA"
                ElseIf pKostengruppe = "WASSER1" Then
                    strResult = "Wasser"
                ElseIf pKostengruppe = "GAS" Then
                    strResult = "Gas"
                ElseIf pKostengruppe = "GEOMETER" Then
                    strResult = "Geometer"
                End If
                Return strResult
            End Get
        End Property

        ''' <summary>
        ''' Doubles each single quote so that a value can sit inside a single-quoted SQL literal;
        ''' for example "a'b" becomes "a''b". Nothing turns into an empty string, giving the literal
        ''' ''.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Reports whether PenAufgabe holds a row for the case (FALLID, ZNR) with the given task
        ''' ID. The result is True only when the loaded array is not Nothing and has at least one
        ''' entry.
        ''' </summary>
        Shared Function IsExisting(ByVal modulID As String, ByVal aufgabeID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"

            ' Module "PEKO" gets False before any database access.
            If modulID = "PEKO" Then Return False

            Dim strSql As String = "Select LC From " & tableName
            strSql &= " Where " & whereFallID & "='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " And ID='" & SqlText(aufgabeID) & "'"
            If modulID = "PEKO" Then strSql &= " And BEREICH='" & SqlText(bereichID) & "'"

            Dim blnResult As Boolean = False
            Dim md As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
            ' A Nothing result and an empty array both count as not existing.
            If Not md Is Nothing Then
                If md.Count <> 0 Then blnResult = True
            End If
            Return blnResult
        End Function

        ''' <summary>
        ''' The same existence test as IsExisting, except that the row is matched on its KPUNKT
        ''' column against kpunktID instead of on the task ID.
        ''' </summary>
        Shared Function IsExistingByKpunkt(ByVal modulID As String, ByVal kpunktID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"

            If modulID = "PEKO" Then Return False

            Dim strSql As String = "Select LC From " & tableName
            strSql &= " Where " & whereFallID & "='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " And KPUNKT='" & SqlText(kpunktID) & "'"
            If modulID = "PEKO" Then strSql &= " And BEREICH='" & SqlText(bereichID) & "'"

            Dim blnResult As Boolean = False
            Dim md As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
            If Not md Is Nothing Then
                If md.Count <> 0 Then blnResult = True
            End If
            Return blnResult
        End Function

        ''' <summary>
        ''' Loads the one task of a case whose KPUNKT equals kpunktID by handing a filter to
        ''' Items.Read. The columns are qualified with the table name because the Read query also
        ''' selects from MyInternCode, which has its own ID column.
        ''' </summary>
        Shared Function GetItem(ByVal modulID As String, ByVal kpunktID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal bereichID As String, ByVal connectString As String) As Item
            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"
            If modulID = "PEKO" Then Return Nothing
            Dim strFilter As String = tableName & "." & whereFallID & "='" & SqlText(fallID) & "'"
            strFilter &= " And " & tableName & ".ZNR='" & SqlText(fallZNR) & "'"
            strFilter &= " And " & tableName & ".KPUNKT='" & SqlText(kpunktID) & "'"
            If modulID = "PEKO" Then strFilter &= " And " & tableName & ".BEREICH='" & SqlText(bereichID) & "'"

            Dim aufgabeListe As New Items(modulID)
            aufgabeListe.Read(strFilter, connectString)
            If aufgabeListe Is Nothing Then Return Nothing
            ' Exactly one match is required; both zero rows and several rows give Nothing, so
            ' duplicates are treated like a miss.
            If aufgabeListe.List.Count <> 1 Then Return Nothing
            Return aufgabeListe.List.Item(0)
        End Function

        ''' <summary>
        ''' Converts the tasks of a case into Termin.Item entries of a new Termin.Items list,
        ''' copying the fields one by one. Module "PEKO" gets Nothing, while no matching rows give
        ''' an empty list. pFallID and pFallZNR must not be Nothing, because their Length is read.
        ''' </summary>
        Shared Function GetItems(ByVal pModulID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pBereichID As String, ByVal connectString As String) As Termin.Items
            Dim result As New Termin.Items(pModulID)

            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"
            If pModulID = "PEKO" Then Return Nothing

            Dim strFilter As String = ""
            ' An empty pFallID leaves the filter empty, so Read returns every BAUAUFGABE task in
            ' the table. pFallZNR narrows the filter only when pFallID is set.
            If pFallID.Length <> 0 Then
                strFilter = tableName & "." & whereFallID & "='" & SqlText(pFallID) & "'"
                If pFallZNR.Length <> 0 Then
                    strFilter &= " And " & tableName & ".ZNR='" & SqlText(pFallZNR) & "'"
                End If
            End If

            Dim aufgabeListe As New Items(pModulID)

            aufgabeListe.Read(strFilter, connectString)

            If aufgabeListe IsNot Nothing Then
                For Each aufgabe As Item In aufgabeListe.List

                    Dim myAufgabe As New Termin.Item(pModulID)
                    myAufgabe.ID = aufgabe.ID
                    myAufgabe.Bezeichnung = aufgabe.Bezeichnung
                    myAufgabe.FALLID = aufgabe.FallID
                    myAufgabe.ZNR = aufgabe.FallZNR

                    ' A finished task shows its completion date and an open one its planned date;
                    ' a DatumErledigt that IsDate rejects, such as an empty string, falls back to
                    ' DatumGeplant.
                    If gecko.lib.Runtime.Check.IsDate(aufgabe.DatumErledigt) Then
                        myAufgabe.Datum = aufgabe.DatumErledigt
                    Else
                        myAufgabe.Datum = aufgabe.DatumGeplant
                    End If
                    myAufgabe.Verantwortlich = aufgabe.Verantwortlich
                    myAufgabe.Notizen = aufgabe.Notizen
                    myAufgabe.BetragAkonto = aufgabe.BetragAkonto
                    myAufgabe.BetragEffektiv = aufgabe.BetragEffektiv
                    myAufgabe.MutiertAm = aufgabe.MutiertAm
                    myAufgabe.MutiertDurch = aufgabe.MutiertDurch

                    result.List.Add(myAufgabe)
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Bauaufgabe
        ''' Sortierung nach MyInternCode.OPTION1 (entspricht TAETIGKEIT in PenFolge)
        ''' </summary>
        Shared Function GetItems(ByVal pModulID As String, ByVal connectString As String) As System.Data.DataTable
            ' Lists PenAufgabe rows of all cases whose LC is not 'J'. The inner join keeps only
            ' tasks whose ID has a BAUAUFGABE entry in MyInternCode, which supplies BEZ and the
            ' OPTION1 sort key.
            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"
            Dim strOrderBy As String = "MyInternCode.OPTION1 Asc"
            If pModulID = "PEKO" Then Return Nothing

            Dim strSql As String = "SELECT " & tableName & "." & whereFallID
            strSql &= ", " & tableName & ".ZNR"
            strSql &= ", " & tableName & ".ID"
            strSql &= ", " & tableName & ".BETRAG"
            strSql &= ", " & tableName & ".AKONTO"
            strSql &= ", " & tableName & ".KPUNKT"
            strSql &= ", " & tableName & ".BEREICH"
            strSql &= ", " & tableName & ".DATUM"
            strSql &= ", " & tableName & ".DATUMIST"
            strSql &= ", MyInternCode.BEZ"
            strSql &= " FROM " & tableName
            strSql &= " INNER JOIN MyInternCode ON " & tableName & ".ID=MyInternCode.ID"
            strSql &= " WHERE MyInternCode.GRUPPE='BAUAUFGABE'"
            strSql &= " AND " & tableName & ".LC<>'J'"
            strSql &= " ORDER BY " & strOrderBy

            ' DATUM is overwritten with DATUMIST in every row where DATUMIST is a valid date, so
            ' DATUM carries the effective date. The change stays in the returned DataTable, and no
            ' update statement is issued here.
            Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    If gecko.lib.Runtime.Check.IsDate(row("DATUMIST")) Then
                        row("DATUM") = row("DATUMIST")
                    End If
                Next row
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Reports whether Stamm holds at least one row with GRUPPE2 equal to the task ID and LC
        ''' not 'J'. It uses TYP 'N' for module "BAKO" and TYP 'E' for every other module ID,
        ''' including "PEKO".
        ''' </summary>
        Shared Function HasKostengruppe(ByVal modulID As String, ByVal aufgabeID As String, ByVal connectString As String) As Boolean
            Dim strSql As String = "Select LC From Stamm"
            strSql &= " Where GRUPPE2='" & SqlText(aufgabeID) & "'"
            strSql &= " And LC<>'J'"
            If modulID = "BAKO" Then
                strSql &= " And TYP='N'"
            Else
                strSql &= " And TYP='E'"
            End If
            Dim blnResult As Boolean = False
            Dim md As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
            If Not md Is Nothing Then
                If md.Count <> 0 Then blnResult = True
            End If
            Return blnResult
        End Function

        ''' <summary>
        ''' Totals the Faktura amounts of a case, with Faktura.AUFTRAG holding the case ID, grouped
        ''' by the Stamm.GRUPPE2 of each account and by the AKONTO flag. Each total is then written
        ''' into the PenAufgabe task whose ID equals that GRUPPE2. For example, two rows for group X
        ''' with AKONTO "1" and BETRAG 100 and 50 form one group with total 150, which leads to an
        ''' UPDATE that sets AKONTO=150 where ID='X'.
        ''' </summary>
        Shared Function AktualisiereGebühren(ByVal modulID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereichID As String, ByVal connectString As String) As String
            Dim strSql As String = "Select Stamm.GRUPPE2, Faktura.AKONTO, Sum(Faktura.BETRAG) As Total"
            strSql &= " From Faktura, Stamm"
            strSql &= " Where (Faktura.KONTO = Stamm.ID)"
            ' "BAKO" joins only on the account and TYP 'N'. Every other module also matches
            ' BEREICH between the two tables, uses TYP 'E' and limits Faktura to fallBereichID.
            If modulID = "BAKO" Then
                strSql &= " And Stamm.TYP='N'"
                strSql &= " And Faktura.TYP='N'"
            Else
                strSql &= " And (Faktura.BEREICH = Stamm.BEREICH)"
                strSql &= " And Stamm.TYP='E'"
                strSql &= " And Faktura.TYP='E'"
                strSql &= " And Faktura.BEREICH='" & SqlText(fallBereichID) & "'"
            End If
            strSql &= " And Faktura.AUFTRAG='" & SqlText(fallID) & "'"
            strSql &= " And Faktura.ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " Group By Stamm.GRUPPE2, Faktura.AKONTO"

            Dim strResult As String = ""
            Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim strField As String = "BETRAG"
                    ' An AKONTO flag of "1" sends the total to the AKONTO column, and any other
                    ' flag value sends it to BETRAG. The total goes into the SET clause unquoted,
                    ' as the string that IsVar returns.
                    If gecko.lib.Runtime.Check.IsVar(dr!AKONTO) = "1" Then strField = "AKONTO"
                    Dim aufgabeID As String = gecko.lib.Runtime.Check.IsVar(dr!GRUPPE2)
                    Dim total As String = gecko.lib.Runtime.Check.IsVar(dr!TOTAL)

                    Dim tableName As String = "PenAufgabe"
                    Dim whereFallID As String = "FALLID"
                    ' For "PEKO" the loop ends at the first row with an empty result, so no update
                    ' runs.
                    If modulID = "PEKO" Then
                        strResult = ""
                        Exit For
                    Else
                        strSql = "UPDATE " & tableName
                        strSql &= " SET " & strField & "=" & total
                        strSql &= " WHERE " & whereFallID & "='" & SqlText(fallID) & "'"
                        strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                        strSql &= " And ID='" & SqlText(aufgabeID) & "'"
                        If modulID = "PEKO" Then
                        End If
                        ' The first non-empty error text stops the loop and is returned. Earlier
                        ' updates stay applied, since no transaction is opened here, and an empty
                        ' string means that every update succeeded or that there were no groups.
                        strResult = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
                        If strResult.Length <> 0 Then Exit For
                    End If
                Next dr
            End If

            Return strResult
        End Function

        ''' <summary>
        ''' Deletes the task row matched by FALLID, ZNR and task ID and returns the error text from
        ''' DbsExecuteNoneQuery, which is empty on success. Module "PEKO" gets an empty string and
        ''' nothing is deleted.
        ''' </summary>
        Shared Function Delete(ByVal modulID As String, ByVal aufgabeID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal bereichID As String, ByVal connectString As String) As String
            Dim tableName As String = "PenAufgabe"
            Dim whereFallID As String = "FALLID"
            If modulID = "PEKO" Then Return ""
            If modulID = "PEKO" And bereichID.Length = 0 Then Return "BEREICH nicht definiert."
            Dim strSql As String = "Delete From " & tableName
            strSql &= " Where " & whereFallID & "='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " And ID='" & SqlText(aufgabeID) & "'"
            If modulID = "PEKO" Then strSql &= " And BEREICH='" & SqlText(bereichID) & "'"
            Dim strResult As String = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
            Return strResult
        End Function

        ''' <summary>
        ''' Holds one PenAufgabe row in memory, with its fields mirroring the columns noted beside
        ''' them. It is created empty through New(modulID) for a new task, or filled from a DataRow
        ''' by Items.Read, and Save writes it back.
        ''' </summary>
        Class Item

            Private _tableName As String = "PenAufgabe"
            Private _modulID As String = String.Empty
            Private _fallBEREICH As String = String.Empty
            Private _fallID As String = String.Empty
            Private _fallZNR As String = String.Empty
            Private _id As String = ""                              'Schlüsselfeld der Basistabelle, z.B. Datum, TAETIGKEIT
            Private _betragEffektiv As Single = 0.0                 'BETRAG
            Private _betragAkonto As Single = 0.0                   'AKONTO
            Private _notizen As String = ""                         'NOTIZ
            Private _verantwortlich As String = ""                  'VERANTW
            Private _kpunktID As String = ""                        'KPUNKT
            Private _kpunktFolgeNr As String = ""
            Private _datumPlan As String = ""                       'DATUM
            Private _bezeichnung As String = ""                     'BEZ (Stammdaten)
            Private _datumIst As String = ""                        'DATUMIST
            ''' <summary>
            ''' These two fields have no initializer, so they stay Nothing unless the item was
            ''' loaded from a DataRow.
            ''' </summary>
            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property FallBereich() As String
                Get
                    Return _fallBEREICH
                End Get
                Set(value As String)
                    _fallBEREICH = value
                End Set
            End Property
            Public Property FallID() As String
                Get
                    Return _fallID
                End Get
                Set(value As String)
                    _fallID = value
                End Set
            End Property
            Public Property FallZNR() As String
                Get
                    Return _fallZNR
                End Get
                Set(value As String)
                    _fallZNR = value
                End Set
            End Property
            Public Property ID() As String
                Get
                    Return _id
                End Get
                Set(value As String)
                    _id = value
                End Set
            End Property

            Public Property Bezeichnung As String
                Get
                    Return _bezeichnung
                End Get
                Set(value As String)
                    _bezeichnung = value
                End Set
            End Property

            Public Property Notizen() As String
                Get
                    Return _notizen
                End Get
                Set(value As String)
                    _notizen = value
                End Set
            End Property

            ''' <summary>
            ''' Kept as text. Save rewrites a value that IsDate accepts into the dd.MM.yyyy form
            ''' before storing it.
            ''' </summary>
            Public Property DatumGeplant As String
                Get
                    Return _datumPlan
                End Get
                Set(value As String)
                    _datumPlan = value
                End Set
            End Property

            ''' <summary>
            ''' Datum der Realisierung!!!
            ''' </summary>
            Public ReadOnly Property DatumErledigt() As String
                Get
                    ' Set only from DATUMIST in CollectData. The property has no setter, and Save
                    ' does not write DATUMIST.
                    Return _datumIst
                End Get
            End Property

            Public Property Verantwortlich() As String
                Get
                    Return _verantwortlich
                End Get
                Set(value As String)
                    _verantwortlich = value
                End Set
            End Property

            ''' <summary>
            ''' Maps to the BETRAG column. Save writes it with ToString, and also into the linked
            ''' position row when updateKosten is set.
            ''' </summary>
            Property BetragEffektiv As Single
                Get
                    Return _betragEffektiv
                End Get
                Set(value As Single)
                    _betragEffektiv = value
                End Set
            End Property

            ''' <summary>
            ''' Maps to the AKONTO column and is saved in the same way as BetragEffektiv.
            ''' </summary>
            Property BetragAkonto As Single
                Get
                    Return _betragAkonto
                End Get
                Set(value As Single)
                    _betragAkonto = value
                End Set
            End Property

            ''' <summary>
            ''' When this is empty at Save time, it is filled from Verfahrensschritt.Kontrollaufgabe
            ''' before the row is written.
            ''' </summary>
            Property KpunktID() As String
                Get
                    Return _kpunktID
                End Get
                Set(value As String)
                    _kpunktID = value
                End Set
            End Property
            Property KpunktFolgeNr() As String
                Get
                    Return _kpunktFolgeNr
                End Get
                Set(value As String)
                    _kpunktFolgeNr = value
                End Set
            End Property

            ''' <summary>
            ''' Loaded from MDATUM; MutiertDurch below is loaded from BENUTZER. Both stay Nothing on
            ''' new items.
            ''' </summary>
            Public ReadOnly Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
            End Property
            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            ''' <summary>
            ''' Creates an empty task for the given module. The module ID is required, because Save
            ''' refuses to write without it.
            ''' </summary>
            Public Sub New(ByVal modulID As String)
                _modulID = modulID
                If modulID = "PEKO" Then
                End If
            End Sub

            ''' <summary>
            ''' The row must contain every column that CollectData reads, or the DataRow indexer
            ''' throws. Items.Read supplies PenAufgabe.* plus MyInternCode.BEZ.
            ''' </summary>
            Public Sub New(ByVal modulID As String, ByVal dr As DataRow)
                _modulID = modulID
                CollectData(modulID, dr)
            End Sub

            ''' <summary>
            ''' Text columns pass through IsVar. The two amounts are assigned only when IsSingle
            ''' accepts the value, so otherwise they keep 0.0.
            ''' </summary>
            Private Sub CollectData(ByVal modulID As String, ByVal dr As DataRow)
                _id = gecko.lib.Runtime.Check.IsVar(dr("ID"))
                _notizen = gecko.lib.Runtime.Check.IsVar(dr("NOTIZ"))
                _kpunktID = gecko.lib.Runtime.Check.IsVar(dr("KPUNKT"))
                _bezeichnung = gecko.lib.Runtime.Check.IsVar(dr("BEZ"))
                _verantwortlich = gecko.lib.Runtime.Check.IsVar(dr("VERANTW"))

                If gecko.lib.Runtime.Check.IsSingle(dr("AKONTO")) Then _betragAkonto = CType(dr("AKONTO"), Single)
                If gecko.lib.Runtime.Check.IsSingle(dr("BETRAG")) Then _betragEffektiv = CType(dr("BETRAG"), Single)
                _fallBEREICH = gecko.lib.Runtime.Check.IsVar(dr("BEREICH"))
                _fallID = gecko.lib.Runtime.Check.IsVar(dr("FALLID"))
                _fallZNR = gecko.lib.Runtime.Check.IsVar(dr("ZNR"))

                _datumPlan = gecko.lib.Runtime.Check.IsVar(dr("DATUM"))
                _datumIst = gecko.lib.Runtime.Check.IsVar(dr("DATUMIST"))

                _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr("MDATUM"))
                _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Validates the item, normalizes the planned date, fills KPUNKT if it is missing, and
            ''' then writes the row keyed by FALLID, ZNR and ID. When updateKosten is True, it also
            ''' copies both amounts to the linked position row. It returns the first error text, or
            ''' an empty string when everything succeeds.
            ''' </summary>
            Public Function Save(ByVal updateKosten As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String

                If _tableName.Length = 0 Then Return ""
                ' Each missing key part returns its own message before any database access.
                If _modulID.Length = 0 Then Return "MODUL nicht definiert"
                If _fallID.Length = 0 Then Return "FALLID nicht definiert"
                If _fallZNR.Length = 0 Then Return "ZNR nicht definiert"

                ' The reformatted value stays in the field, so it is also what DatumGeplant
                ' returns after saving.
                If gecko.lib.Runtime.Check.IsDate(_datumPlan) Then _datumPlan = CDate(_datumPlan).ToString("dd.MM.yyyy")

                ' The lookup uses the module, area and task ID. If it also yields an empty string,
                ' the cost copy below is skipped.
                If _kpunktID.Length = 0 Then _kpunktID = gecko.lib.Karteien.Verfahrensschritt.Kontrollaufgabe(_modulID, _fallBEREICH, _id, connectString)

                Dim strResult As String
                ' VB array sizes are upper bounds, so these hold three key columns and eleven
                ' written columns. Adding a column means raising the bound and filling the name
                ' and value arrays at the same index.
                Dim idField(2), idValue(2) As String
                idField(0) = "FALLID"
                idField(1) = "ZNR"
                idField(2) = "ID"
                Dim waField(10), waValue(10) As String

                waField(0) = "FALLID"
                waField(1) = "ZNR"
                waField(2) = "ID"
                waField(3) = "BETRAG"
                waField(4) = "AKONTO"
                waField(5) = "NOTIZ"
                waField(6) = "BEREICH"
                waField(7) = "VERANTW"
                waField(8) = "KPUNKT"
                waField(9) = "DATUM"
                waField(10) = "DATSORT"

                idValue(0) = _fallID
                idValue(1) = _fallZNR
                idValue(2) = _id

                waValue(0) = _fallID
                waValue(1) = _fallZNR
                waValue(2) = _id
                waValue(3) = _betragEffektiv.ToString
                waValue(4) = _betragAkonto.ToString
                waValue(5) = _notizen
                waValue(6) = _fallBEREICH
                waValue(7) = _verantwortlich
                waValue(8) = _kpunktID
                waValue(9) = _datumPlan
                ' DATSORT is "-" when the planned date is not a valid date. Otherwise it holds the
                ' value ConvDatum produces from that date with True as its second argument.
                waValue(10) = "-"
                If gecko.lib.Runtime.Check.IsDate(_datumPlan) Then
                    waValue(10) = gecko.lib.Runtime.gFormat.ConvDatum(_datumPlan, True)
                End If

                strResult = String.Empty
                ' When RecIsAdded reports a row for the three key values, that row is edited in
                ' place; otherwise a new row is added with all eleven columns.
                If gecko.lib.Data.Db.RecIsAdded(_tableName, idField, idValue, connectString, Nothing) Then
                    strResult = gecko.lib.Data.Db.RecEdit(_tableName, waField, waValue, idField, idValue, benutzerID, connectString, False)
                Else
                    strResult = gecko.lib.Data.Db.RecAdd(_tableName, waField, waValue, benutzerID, connectString, False)
                End If

                ' A failed write returns at once, so the position row is left unchanged.
                If strResult.Length <> 0 Then Return strResult

                If updateKosten Then
                    'Eventuell Bauaufgabe - BAKO
                    If _kpunktID.Length = 0 Then Return strResult
                    Dim strSql As String = ""
                    ' "BAKO" updates PenPos and every other module updates PendenzPos. The
                    ' position row is the one whose ID equals KPUNKT within the same case, and
                    ' only "PEKO" adds the BEREICH condition.
                    If _modulID = "BAKO" Then
                        strSql = "UPDATE PenPos"
                    Else
                        strSql = "UPDATE PendenzPos"
                    End If
                    strSql &= " Set BETRAG=" & _betragEffektiv.ToString
                    strSql &= ", AKONTO=" & _betragAkonto.ToString
                    strSql &= " Where ID='" & SqlText(_kpunktID) & "'"
                    strSql &= " And FALLID='" & SqlText(_fallID) & "'"
                    strSql &= " And ZNR='" & SqlText(_fallZNR) & "'"
                    If _modulID = "PEKO" Then
                        strSql &= " And BEREICH='" & SqlText(_fallBEREICH) & "'"
                    End If
                    strResult = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
                End If

                Return strResult
            End Function

            ''' <summary>
            ''' With _modulID left empty, Save on an item created this way returns "MODUL nicht
            ''' definiert" without writing anything.
            ''' </summary>
            Public Sub New()
                'Diese Klasse kann beim Editieren ohne modulId instanziiert werden.
                '(Wegen Überladungskonflikt mit New(ByVal modulID As String)
                'Dann allerdings nicht für Peko
            End Sub


        End Class

        ''' <summary>
        ''' Collects Items for one module ID. Read appends to List without clearing it, so a second
        ''' Read on the same instance adds its rows after those already there.
        ''' </summary>
        Class Items

            Private _modulID As String = String.Empty
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(value As ItemsCollection)
                    _items = value
                End Set
            End Property

            Public Sub New(ByVal modulID As String)
                _modulID = modulID
            End Sub

            ''' <summary>
            ''' The filter must be SQL condition text with table-qualified columns. It is joined
            ''' with AND, and an empty filter returns every BAUAUFGABE task. Module "PEKO" returns
            ''' with the list unchanged, and so does a Nothing table.
            ''' </summary>
            Public Sub Read(ByVal filter As String, ByVal connectString As String)
                Dim tableName As String = "PenAufgabe"
                Dim strOrderBy As String = "MyInternCode.OPTION1 Asc"
                If _modulID = "PEKO" Then Return

                Dim strSql As String = "Select " & tableName & ".*"
                strSql &= ", MyInternCode.BEZ"
                strSql &= " From " & tableName & ", MyInternCode"
                strSql &= " Where (" & tableName & ".ID = MyInternCode.ID)"
                strSql &= " And MyInternCode.GRUPPE='BAUAUFGABE'"
                If filter.Length <> 0 Then
                    strSql &= " AND " & filter
                End If
                strSql &= " Order By " & strOrderBy

                ' Rows come sorted by MyInternCode.OPTION1, so List keeps that order for the
                ' callers' index access.
                Dim dt As System.Data.DataTable = gecko.lib.Data.Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If Not dt Is Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim existingItem As New Item(_modulID, dr)
                        Me.List.Add(existingItem)
                    Next
                End If

            End Sub


        End Class

        ''' <summary>
        ''' A typed list over CollectionBase: the indexer casts the stored entries back to
        ''' Ausführung.Item, and Add is Friend, so only this assembly can add to it. An index
        ''' outside the range throws from the underlying list.
        ''' </summary>
        Class ItemsCollection
            Inherits CollectionBase

            Default Public Property Item(ByVal index As Integer) As Ausführung.Item
                Get
                    Return CType(List.Item(index), Ausführung.Item)
                End Get
                Set(ByVal value As Ausführung.Item)
                    List.Item(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Ausführung.Item) As Integer
                Return (List.Add(value))
            End Function

        End Class

    End Class

End Namespace
