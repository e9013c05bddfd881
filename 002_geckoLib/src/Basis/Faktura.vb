Namespace Basis
    Public Class Faktura
        ''' <summary>
        ''' Table name passed to the Data.Db record helpers in Save and Delete; the hand-built SQL
        ''' strings elsewhere in this class name the Faktura table literally, so renaming the table
        ''' means changing both places.
        ''' </summary>
        Private Const cTableName As String = "Faktura"

#Region "Deklarationen"
#Region "Enumerationen"
        Public Const TypeAppoinment = "Appointment"
#End Region

#Region "Strukturen"
        ''' <summary>
        ''' Definitionen Prozedur 'GetGebührenLeistung'
        ''' </summary>
        Public Structure ProjektLeistung
            ''' <summary>
            ''' Error text for GetGebührenLeistungen; it is set when the Stunden table is missing or
            ''' no Leistungsart is stored, and stays empty otherwise.
            ''' </summary>
            Public Fehler As String
            ''' <summary>
            ''' Sum of every numeric MENGE value found in Stunden for the case, whether already
            ''' billed or not.
            ''' </summary>
            Public Stunden As Single
            Public Betrag_Offen As Single
            Public Betrag_Verrechnet As Single
        End Structure

        ''' <summary>
        ''' Result of GetTotal: the summed BETRAG of all non-cancelled positions and the VAT
        ''' computed per TAXID group, each group rounded on its own before being added.
        ''' </summary>
        Public Structure FakturaTotal
            Public Betrag As Double
            Public MWST As Double
        End Structure


        ''' <summary>
        ''' Definitionen 'Faktura' - Kopf
        ''' </summary>
        Public Structure DefTbl
            ''' <summary>
            ''' A VB Structure must declare at least one instance member, so this private field lets
            ''' DefTbl exist purely as a holder for column-name constants.
            ''' </summary>
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const TYP As String = "TYP"
            Public Const POS As String = "POS"
            Public Const MODUL As String = "MODUL"
            Public Const BEREICH As String = "BEREICH"
            Public Const AUFTRAG As String = "AUFTRAG"
            Public Const PROJEKT As String = "PROJEKT"
            Public Const ZNR As String = "ZNR"
            Public Const FIBUKTO As String = "FIBUKTO"
            Public Const KONTO As String = "KONTO"
            Public Const BEZ As String = "BEZ"
            Public Const RESSOURCE As String = "RESSOURCE"
            Public Const BUCHDT As String = "BUCHDT"
            Public Const MENGE As String = "MENGE"
            ''' <summary>
            ''' The property is called Einheit, but the column is ME, which is also the key the
            ''' Items.Read query joins to MyInternCode to get ME_NAME.
            ''' </summary>
            Public Const Einheit As String = "ME"
            Public Const ANSATZ As String = "ANSATZ"
            Public Const BETRAG As String = "BETRAG"
            Public Const BUCHTXT As String = "BUCHTXT"
            Public Const VCODE As String = "VCODE"
            Public Const BASIS As String = "BASIS"
            Public Const AKONTO As String = "AKONTO"
            Public Const TAXID As String = "TAXID"
            Public Const VERBUCHT As String = "VERBUCHT"
            Public Const VERRECHNET As String = "VERRECHNET"
            Public Const JAHR As String = "JAHR"
            Public Const MONAT As String = "MONAT"
            Public Const TAG As String = "TAG"
            Public Const DATSORT As String = "DATSORT"
        End Structure

#End Region
#End Region

        ''' <summary>
        ''' Wert für ein SQL-Textliteral aufbereiten (Hochkommas verdoppeln)
        ''' </summary>
        Private Shared Function SqlQuote(ByVal value As String) As String
            ' Nothing becomes an empty literal instead of throwing, so callers can pass unset
            ' fields straight into the SQL text.
            If value Is Nothing Then
                Return ""
            End If
            ' Doubling each single quote keeps the value inside its surrounding '...' literal, for
            ' example O'Brien becomes O''Brien; the caller still has to add the outer quotes.
            Return value.Replace("'", "''")
        End Function

#Region "News"
#Region "Klasse 'Items'"
        ''' <summary>
        ''' Klasse Belege (News)
        ''' </summary>
        Public Class Items
            ''' <summary>
            ''' Filled only by Read; Read appends and never clears, so calling it twice on the same
            ''' instance adds every row a second time.
            ''' </summary>
            Private _items As New ItemsCollection
            Private _modulID As String = ""

            ''' <summary>
            ''' The module ID given here restricts every later Read to rows whose MODUL column
            ''' equals it.
            ''' </summary>
            Public Sub New(ByVal modulID As String)
                _modulID = modulID
            End Sub

            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal value As ItemsCollection)
                    _items = value
                End Set
            End Property

            ''' <summary>
            ''' Belege (News) für spezifisches Modul einlesen
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                ' An empty sort falls back to ascending position order; because Save pads
                ' positions to four digits, text order matches numeric order for those rows.
                Dim mySort As String = sortExpression
                If mySort.Length = 0 Then
                    mySort = "Faktura.POS ASC"
                End If

                ' SQL-Statement aufbauen
                Dim sql1 As String = "SELECT Faktura.*"
                ' The LEFT JOIN keeps positions with no matching unit entry; ME_NAME is then NULL
                ' for them, and CollectData needs this column to be present in the row.
                sql1 &= ", MyInternCode.BEZ AS ME_NAME"
                sql1 &= " FROM Faktura"
                sql1 &= " LEFT JOIN MyInternCode ON (Faktura.ME=MyInternCode.ID"
                sql1 &= " AND MyInternCode.GRUPPE='ME')"
                ' The module filter is always applied, so Read can never return rows from another
                ' module, even with an empty filterExpression.
                sql1 &= " WHERE Faktura.MODUL='" & SqlQuote(_modulID) & "'"
                ' Positions cancelled by Storniere carry LC='J' and are hidden here, just as in
                ' ItemId, HasItems and GetTotal.
                sql1 &= " AND Faktura.LC<>'J'"
                If filterExpression.Length <> 0 Then
                    ' filterExpression is inserted verbatim as extra SQL after AND, so it must be
                    ' a complete condition written against the Faktura and MyInternCode column
                    ' names.
                    sql1 &= " AND " & filterExpression
                End If
                If mySort.Length <> 0 Then
                    sql1 &= " ORDER BY " & mySort
                End If

                ' Dataset holen
                Dim dt1 As DataTable = Data.Db.GetDataTable(sql1, connectString, Data.Db.ConnectionType.Missing)
                ' When the query yields no table the list is left untouched; otherwise each row
                ' becomes an Item through the DataRow constructor, in the ORDER BY sequence.
                If dt1 Is Nothing = False Then
                    Dim item As Item
                    For Each dr1 As DataRow In dt1.Rows
                        item = New Item(dr1)
                        List.Add(item)
                    Next
                End If
            End Sub

        End Class
#End Region

#Region "Klasse 'Item'"
        ''' <summary>
        ''' Klasse Items
        ''' </summary>
        Public Class Item

#Region "Klassenvariablen"
            ''' <summary>
            ''' Text fields start as empty strings because Save tests their Length to decide on
            ''' defaults; an unset field would make those checks throw.
            ''' </summary>
            Private _typ As String = String.Empty
            Private _id As String = String.Empty
            Private _posNr As String = String.Empty
            Private _modul As String = String.Empty
            Private _bereich As String = String.Empty
            Private _bez As String = String.Empty
            Private _konto As String = String.Empty
            Private _kontoBEZ As String = String.Empty
            Private _auftragID As String = String.Empty
            Private _auftragZNR As String = String.Empty
            Private _ressource As String = String.Empty
            Private _buchdatum As String = String.Empty
            Private _taxID As String = String.Empty
            Private _einheitID As String = String.Empty
            Private _einheitBEZ As String = ""
            ''' <summary>
            ''' Assigning Nothing to a Single gives 0, so quantity, rate and amount all start at
            ''' zero.
            ''' </summary>
            Private _menge As Single = Nothing
            Private _ansatz As Single = Nothing
            ''' <summary>
            ''' Field initializers run in order, so this product is computed while both factors are
            ''' still 0; BETRAG therefore starts at 0 and is never recalculated from quantity and
            ''' rate later.
            ''' </summary>
            Private _betrag As Single = _menge * _ansatz
            Private _buchtext As String = String.Empty
            ''' <summary>
            ''' Default codes for a new position; Save writes VERBUCHT as 'N' whenever it is empty
            ''' or '-', and SetBuchungsCode switches it between 'N' and 'J'.
            ''' </summary>
            Private _vcode As String = "V"
            Private _basis As String = "E"
            Private _verbucht As String = "N"
            Private _akonto As Boolean = False
            Private _verrechnet As Boolean = False
            ''' <summary>
            ''' Year, month and day columns are derived from the booking date during Save, and these
            ''' fields are not used for that.
            ''' </summary>
            Private _jahr As String
            Private _monat As String
            Private _tag As String
            Private _datSort As String
            Private _mutiertAm As String
            Private _mutiertDurch As String
#End Region

#Region "Eigenschaften"
            Property TYP() As String
                Set(ByVal Value As String)
                    _typ = Value
                End Set
                Get
                    Return _typ
                End Get
            End Property

            Property ID() As String
                Set(ByVal Value As String)
                    _id = Value
                End Set
                Get
                    Return _id
                End Get
            End Property

            Property PosNr() As String
                Set(ByVal Value As String)
                    _posNr = Value
                End Set
                Get
                    Return _posNr
                End Get
            End Property

            Property Modul() As String
                Set(ByVal Value As String)
                    _modul = Value
                End Set
                Get
                    Return _modul
                End Get
            End Property

            Property Bereich() As String
                Set(ByVal Value As String)
                    _bereich = Value
                End Set
                Get
                    Return _bereich
                End Get
            End Property

            Property BuchDatum() As String
                Set(ByVal Value As String)
                    ' A valid date is stored as dd.MM.yyyy, for example 2024-03-05 becomes
                    ' 05.03.2024; any other input clears the field, and Save then writes '-'.
                    If gecko.lib.Runtime.Check.IsDate(Value) Then
                        _buchdatum = System.Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
                    Else
                        _buchdatum = ""
                    End If
                End Set

                Get
                    Return _buchdatum
                End Get
            End Property

            Property BuchText() As String
                Set(ByVal Value As String)
                    _buchtext = Value
                End Set
                Get
                    Return _buchtext
                End Get
            End Property

            Public Property Konto() As String
                Set(ByVal Value As String)
                    _konto = Value
                End Set
                Get
                    Return _konto
                End Get
            End Property

            Public Property KontoBez() As String
                Set(ByVal Value As String)
                    _kontoBEZ = Value
                End Set
                Get
                    Return _kontoBEZ
                End Get
            End Property

            Public Property Ressource() As String
                Set(ByVal Value As String)
                    _ressource = Value
                End Set
                Get
                    Return _ressource
                End Get
            End Property

            Public Property AuftragID() As String
                Set(ByVal Value As String)
                    _auftragID = Value
                End Set
                Get
                    Return _auftragID
                End Get
            End Property

            Public Property AuftragZNR() As String
                Set(ByVal Value As String)
                    _auftragZNR = Value
                End Set
                Get
                    Return _auftragZNR
                End Get
            End Property

            Public Property Akonto() As Boolean
                Set(ByVal Value As Boolean)
                    _akonto = Value
                End Set
                Get
                    Return _akonto
                End Get
            End Property

            Public Property Verrechnet() As Boolean
                Set(ByVal Value As Boolean)
                    _verrechnet = Value
                End Set
                Get
                    Return _verrechnet
                End Get
            End Property

            Property MengenEinheit() As String
                Set(ByVal Value As String)
                    _einheitID = Value
                End Set
                Get
                    Return _einheitID
                End Get
            End Property

            ''' <summary>
            ''' Read-only because it comes from the MyInternCode join in Items.Read; setting
            ''' MengenEinheit does not refresh it.
            ''' </summary>
            ReadOnly Property MengenEinheitBEZ() As String
                Get
                    Return _einheitBEZ
                End Get
            End Property

            Property Menge_IST() As String
                Set(ByVal Value As String)
                    ' Input that is not numeric resets the quantity to 0 rather than keeping the
                    ' previous value; Ansatz_IST and Betrag_IST follow the same rule.
                    If gecko.lib.Runtime.Check.IsNumeric(Value) Then
                        _menge = System.Convert.ToSingle(Value)
                    Else
                        _menge = Nothing
                    End If
                End Set
                Get
                    ' Formatted with thousands grouping and two decimals in the current culture,
                    ' for example 1234.5 shows as 1,234.50 with English separators; Save writes
                    ' the unformatted value.
                    Return _menge.ToString("#,##0.00")
                End Get
            End Property

            Property Ansatz_IST() As String
                Set(ByVal Value As String)
                    If gecko.lib.Runtime.Check.IsNumeric(Value) Then
                        _ansatz = System.Convert.ToSingle(Value)
                    Else
                        _ansatz = Nothing
                    End If
                End Set
                Get
                    Return _ansatz.ToString("#,##0.00")
                End Get
            End Property

            ''' <summary>
            ''' The amount is stored as set and is not derived from Menge_IST times Ansatz_IST, so
            ''' callers must set it themselves to keep the three values consistent.
            ''' </summary>
            Property Betrag_IST() As String
                Set(ByVal Value As String)
                    If gecko.lib.Runtime.Check.IsNumeric(Value) Then
                        _betrag = System.Convert.ToSingle(Value)
                    Else
                        _betrag = Nothing
                    End If
                End Set
                Get
                    Return _betrag.ToString("#,##0.00")
                End Get
            End Property

            Property TaxID() As String
                Set(ByVal Value As String)
                    _taxID = Value
                End Set
                Get
                    Return _taxID
                End Get
            End Property

            Property VCODE() As String
                Set(ByVal Value As String)
                    _vcode = Value
                End Set
                Get
                    Return _vcode
                End Get
            End Property

            Property BASIS() As String
                Set(ByVal Value As String)
                    _basis = Value
                End Set
                Get
                    Return _basis
                End Get
            End Property

            Public Property Verbucht As String
                Get
                    Return _verbucht
                End Get
                Set(value As String)
                    _verbucht = value
                End Set
            End Property

            Public Property MutiertAm As String
                Get
                    Return _mutiertAm
                End Get
                Set(value As String)
                    _mutiertAm = value
                End Set
            End Property

            Public Property MutiertDurch As String
                Get
                    Return _mutiertDurch
                End Get
                Set(value As String)
                    _mutiertDurch = value
                End Set
            End Property

            ''' <summary>
            ''' Only set by CollectData, so it stays Nothing for items created with the empty
            ''' constructor until they are loaded from a row.
            ''' </summary>
            Public ReadOnly Property SortDatum As String
                Get
                    Return _datSort
                End Get
            End Property

#End Region

#Region "Methoden"
            ''' <summary>
            ''' Creates an empty position for manual entry; Save fills the ID, position number and
            ''' defaults on the first store.
            ''' </summary>
            Public Sub New()
            End Sub


            ''' <summary>
            ''' Constructor
            ''' </summary>
            ''' <param name="dr">Datarow</param>
            Friend Sub New(ByVal dr As DataRow)
                ' Used by Items.Read; the row must contain the ME_NAME, MDATUM and BENUTZER
                ' columns that CollectData reads.
                CollectData(dr)
            End Sub


            ''' <summary>
            ''' Speichert Datensatz
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                ' Returns a message on validation failure, otherwise whatever RecEdit or RecAdd
                ' returns; TYP and MODUL are mandatory because together with ID they form the
                ' record key below.
                If _typ.Length = 0 Then
                    Return "TYP nicht definiert"
                End If
                If _modul.Length = 0 Then
                    Return "ModulID nicht definiert"
                End If

                ' An empty ID, '-' or '--' counts as unassigned and gets a new one; the generated
                ' ID is kept in the item even if a later check fails.
                If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                    ' ID vergeben
                    _id = Data.Db.GetNewID()
                    If _id.Length = 0 Then
                        Return "ID konnte nicht vergeben werden."
                    End If
                    ' IDs longer than 40 characters are rejected, and the method returns before
                    ' anything is written.
                    If _id.Length > 40 Then
                        Return "ID länger als 40 Zeichen."
                    End If
                End If

                Dim lookupSql As String
                Dim lookUpFields(), searchDef(), workFields(), workValues() As String
                ' Only a position without a number gets one assigned; '0001' stays as the result
                ' when no earlier position exists or the highest value is not numeric.
                If _posNr.Length = 0 Then
                    _posNr = "0001"

                    ' prüfen, ob Positions-Nummer vergeben werden kann (nur bei Manuell-Erfassung möglich)
                    lookupSql = "SELECT POS FROM Faktura"
                    ' Positions are numbered per TYP and order; ZNR and BEREICH narrow the scope
                    ' only when they are set at this moment, since the '-' default for ZNR is
                    ' applied afterwards.
                    lookupSql &= " WHERE TYP='" & SqlQuote(_typ) & "'"
                    lookupSql &= " AND AUFTRAG='" & SqlQuote(_auftragID) & "'"
                    If _auftragZNR.Length <> 0 Then
                        lookupSql &= " AND ZNR='" & SqlQuote(_auftragZNR) & "'"
                    End If
                    If _bereich.Length <> 0 Then
                        lookupSql &= " AND BEREICH='" & SqlQuote(_bereich) & "'"
                    End If
                    ' Sorting descending puts the highest POS first, so only item 0 of the result
                    ' is read; this holds for positions padded to four digits.
                    lookupSql &= " ORDER BY POS Desc"
                    Dim maxFieldsArrayList As ArrayList = Data.Db.LoadDataArray(lookupSql, connectString)
                    If maxFieldsArrayList Is Nothing = False Then
                        If maxFieldsArrayList.Count <> 0 Then
                            Dim maxPosNr As String = gecko.lib.Runtime.Check.IsVar(maxFieldsArrayList.Item(0))
                            If gecko.lib.Runtime.Check.IsNumeric(maxPosNr) Then
                                ' The next number is the maximum plus one, padded to four digits:
                                ' a highest POS of '0012' gives 12 + 1 = 13, written as '0013'.
                                _posNr = System.Convert.ToString(CType(maxPosNr, System.Int32) + 1).PadLeft(4, System.Convert.ToChar("0"))
                            End If
                        End If
                    End If
                Else
                    ' Positions-Nummer auffüllen
                    _posNr = _posNr.PadLeft(4, System.Convert.ToChar("0"))
                End If
                ' Empty text fields are stored as '-'; a booking date of '-' later also fills the
                ' year, month, day and sort columns with '-'.
                If _auftragZNR.Length = 0 Then
                    _auftragZNR = "-"
                End If
                If _ressource.Length = 0 Then
                    _ressource = "-"
                End If
                If _buchdatum.Length = 0 Then
                    _buchdatum = "-"
                End If
                ' An empty or '-' billing code becomes 'N', which GetGebührenLeistungen and
                ' SetBuchungsCode treat as not yet billed.
                If _verbucht.Length = 0 Or _verbucht = "-" Then
                    _verbucht = "N"
                End If
                If _buchtext.Length = 0 Then
                    _buchtext = "-"
                End If
                If _einheitID.Length = 0 Then
                    _einheitID = "-"
                End If
                ' A missing tax code is looked up from the tariff by account and type; the area is
                ' passed to that lookup only for TYP 'E' and is left empty for every other type.
                If _taxID.Length = 0 Or _taxID = "-" Then
                    If _typ = "E" Then
                        _taxID = Karteien.Tarif.TaxID(_konto, _typ, _bereich, connectString)
                    Else
                        _taxID = Karteien.Tarif.TaxID(_konto, _typ, "", connectString)
                    End If
                End If
                ' If the tariff lookup returns nothing, the column still gets '-' rather than an
                ' empty value.
                If _taxID.Length = 0 Then
                    _taxID = "-"
                End If

                ' These three key columns decide below whether the record is updated or inserted.
                ReDim searchDef(2)
                ReDim workValues(2)
                searchDef(0) = "ID"
                searchDef(1) = "TYP"
                searchDef(2) = "MODUL"
                workValues(0) = _id
                workValues(1) = _typ
                workValues(2) = _modul

                ' lookUpFields and workFields are parallel arrays of 26 entries: the column name
                ' at index i receives the value at index i, so both must be changed together.
                ReDim lookUpFields(25)
                ReDim workFields(25)
                lookUpFields(0) = DefTbl.TYP
                lookUpFields(1) = DefTbl.ID
                lookUpFields(2) = DefTbl.POS
                lookUpFields(3) = DefTbl.MODUL
                lookUpFields(4) = DefTbl.BEREICH
                lookUpFields(5) = DefTbl.AUFTRAG
                lookUpFields(6) = DefTbl.ZNR
                lookUpFields(7) = DefTbl.KONTO
                lookUpFields(8) = DefTbl.BEZ
                lookUpFields(9) = DefTbl.RESSOURCE
                lookUpFields(10) = DefTbl.BUCHDT
                lookUpFields(11) = DefTbl.MENGE
                lookUpFields(12) = DefTbl.Einheit
                lookUpFields(13) = DefTbl.ANSATZ
                lookUpFields(14) = DefTbl.BETRAG
                lookUpFields(15) = DefTbl.BUCHTXT
                lookUpFields(16) = DefTbl.VCODE
                lookUpFields(17) = DefTbl.BASIS
                lookUpFields(18) = DefTbl.AKONTO
                lookUpFields(19) = DefTbl.TAXID
                lookUpFields(20) = DefTbl.VERBUCHT
                lookUpFields(21) = DefTbl.VERRECHNET
                lookUpFields(22) = DefTbl.JAHR
                lookUpFields(23) = DefTbl.MONAT
                lookUpFields(24) = DefTbl.TAG
                lookUpFields(25) = DefTbl.DATSORT

                workFields(0) = _typ
                workFields(1) = _id
                workFields(2) = _posNr
                workFields(3) = _modul
                workFields(4) = _bereich
                workFields(5) = _auftragID
                workFields(6) = _auftragZNR
                workFields(7) = _konto
                workFields(8) = _kontoBEZ
                workFields(9) = _ressource
                workFields(10) = _buchdatum
                ' Single.ToString uses the current culture and no grouping, unlike the #,##0.00
                ' display format of the _IST properties.
                workFields(11) = _menge.ToString
                workFields(12) = _einheitID
                workFields(13) = _ansatz.ToString
                workFields(14) = _betrag.ToString
                workFields(15) = _buchtext
                workFields(16) = _vcode
                workFields(17) = _basis
                ' The flags are stored as '1' or '0', which is the form CollectData checks when
                ' reading AKONTO and VERRECHNET back.
                workFields(18) = "0"
                If _akonto Then workFields(18) = "1"
                workFields(19) = _taxID
                ' Stored in upper case, matching the ToUpper that CollectData applies when reading
                ' the value back.
                workFields(20) = _verbucht.ToUpper
                workFields(21) = "0"
                If _verrechnet Then workFields(21) = "1"
                If _buchdatum = "-" Then
                    workFields(22) = "-"
                    workFields(23) = "-"
                    workFields(24) = "-"
                    workFields(25) = "-"
                Else
                    ' Year, month, day and the DATSORT value are all derived from the dd.MM.yyyy
                    ' booking date, so they stay consistent with BUCHDT on every save.
                    workFields(22) = gecko.lib.Runtime.Extrakt.Datum(_buchdatum, "y")
                    workFields(23) = gecko.lib.Runtime.Extrakt.Datum(_buchdatum, "m")
                    workFields(24) = gecko.lib.Runtime.Extrakt.Datum(_buchdatum, "d")
                    workFields(25) = gecko.lib.Runtime.gFormat.ConvDatum(_buchdatum, True)
                End If

                Dim err As String = ""
                ' Acts as an upsert: an existing record with the same ID, TYP and MODUL is
                ' updated, otherwise a new one is inserted, with the user ID passed to both calls.
                If Data.Db.RecIsAdded(cTableName, searchDef, workValues, connectString, Nothing) Then
                    err = Data.Db.RecEdit(cTableName, lookUpFields, workFields, searchDef, workValues, benutzerID, connectString, False)
                Else
                    err = Data.Db.RecAdd(cTableName, lookUpFields, workFields, benutzerID, connectString, False)
                End If
                Return err
            End Function


            ''' <summary>
            ''' löscht einen Datensatz
            ''' </summary>
            Public Function Delete(ByVal belegID As String, ByVal connectString As String) As String
                ' Deletes the record physically by ID alone, regardless of TYP or MODUL and
                ' regardless of this instance's own fields; use Storniere to hide a position
                ' instead.
                If belegID.Length = 0 Then
                    Return "ID nicht definiert"
                End If

                Dim err As String
                Dim searchDef(), searchValue() As String
                ReDim searchDef(0)
                ReDim searchValue(0)
                searchDef(0) = "ID"
                searchValue(0) = belegID
                ' The result of RecDel is returned unchanged to the caller.
                err = Data.Db.RecDel(cTableName, searchDef, searchValue, connectString)
                Return err
            End Function


            ''' <summary>
            ''' Beleg (oder Position) stornieren
            ''' </summary>
            Public Function Storniere(ByVal vBelegID As String, ByVal connectString As String) As String
                ' Cancels rather than deletes: the row stays in the table but every query in this
                ' class that filters on LC<>'J' stops seeing it.
                If vBelegID.Length = 0 Then
                    Return "ID nicht definiert"
                End If

                Dim err As String

                Dim sql As String = "UPDATE Faktura"
                ' Every row with this ID is marked, without checking TYP or MODUL.
                sql &= " SET LC='J'"
                sql &= " WHERE ID='" & SqlQuote(vBelegID) & "'"
                err = Data.Db.DbsExecuteNoneQuery(sql, connectString)

                Return err
            End Function

            ''' <summary>
            ''' Copies one Faktura row into the fields, reading each column through Check.IsVar; the
            ''' row must come from a query that also selects ME_NAME.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                _typ = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.TYP))
                _id = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.ID))
                _posNr = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.POS))
                _modul = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.MODUL))
                _bereich = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BEREICH))
                _auftragID = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.AUFTRAG))
                _auftragZNR = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.ZNR))
                _konto = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.KONTO))
                _kontoBEZ = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BEZ))
                _ressource = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.RESSOURCE))
                _buchdatum = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BUCHDT))
                _buchtext = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BUCHTXT))
                _basis = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BASIS))
                _vcode = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.VCODE))
                ' Upper-cased on read so that later comparisons with 'J' and 'N' match whatever
                ' case the column was stored in.
                _verbucht = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.VERBUCHT)).ToUpper
                ' ME is the raw unit key and ME_NAME is its text from the MyInternCode join in
                ' Items.Read; the row must contain both columns.
                _einheitID = gecko.lib.Runtime.Check.IsVar(dr("ME"))
                _einheitBEZ = gecko.lib.Runtime.Check.IsVar(dr("ME_NAME"))

                ' Non-numeric quantity, rate or amount values leave the field at its previous
                ' value, which is 0 for a newly constructed item.
                Dim value As String = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.MENGE))
                If gecko.lib.Runtime.Check.IsNumeric(value) Then
                    _menge = CType(value, System.Single)
                End If
                value = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.ANSATZ))
                If gecko.lib.Runtime.Check.IsNumeric(value) Then
                    _ansatz = CType(value, System.Single)
                End If
                value = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.BETRAG))
                If gecko.lib.Runtime.Check.IsNumeric(value) Then
                    _betrag = CType(value, System.Single)
                End If

                _taxID = gecko.lib.Runtime.Check.IsVar(dr(DefTbl.TAXID))
                ' Only the exact text '1' sets the flag; any other value leaves it False, which is
                ' the form Save writes.
                If gecko.lib.Runtime.Check.IsVar(dr(DefTbl.AKONTO)) = "1" Then _akonto = True
                If gecko.lib.Runtime.Check.IsVar(dr(DefTbl.VERRECHNET)) = "1" Then _verrechnet = True

                ' Computed once from the booking date at load time; changing BuchDatum later does
                ' not update SortDatum.
                _datSort = Runtime.gFormat.ConvDatum(_buchdatum, True)
                ' Audit columns read from the row; Save passes the user ID on to RecAdd and
                ' RecEdit instead of writing these fields.
                _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr("MDATUM"))
                _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr("BENUTZER"))
            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Typed wrapper over CollectionBase so callers can index positions without casting;
        ''' entries can be replaced through the indexer but added only by code in this assembly.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    ' The cast assumes only Item objects are stored, which holds because Add
                    ' accepts only Item.
                    Return CType(List.Item(index), Item)
                End Get
                Set(value As Item)
                    List.Item(index) = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the index of the new entry, as reported by the inner list.
            ''' </summary>
            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function

        End Class
#End Region
#End Region

#Region "Modul: 'CAFM / Services'"
        ''' <summary>
        ''' Totals hours and amounts recorded in Stunden for one case and one fee account; errors
        ''' come back in Fehler instead of being thrown.
        ''' </summary>
        Public Shared Function GetGebührenLeistungen(ByVal modulID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereichID As String, ByVal gebührenKontoID As String, ByVal ansatzDefault As Single, ByVal connectString As String) As ProjektLeistung
            ' Nothing gives zeroed fields, so the numeric totals start at 0 and stay 0 when no
            ' rows are found.
            Dim leistAL As ProjektLeistung = Nothing
            leistAL.Fehler = String.Empty
            leistAL.Stunden = Nothing
            leistAL.Betrag_Offen = Nothing
            leistAL.Betrag_Verrechnet = Nothing

            ' prüfen, ob Leistungserfassung aktiviert ist
            If Data.Db.DbTableExists("Stunden", connectString) = False Then
                ' Without a Stunden table the method returns at once with all totals still 0.
                leistAL.Fehler = "Leistungserfassung nicht aktiviert."
                Return leistAL
            End If

            ' Konto-Parameter vorhanden ?
            Dim bKonto, bKontoBereich As String
            ' The account kind passed to the tariff lookup is 'E' by default and 'N' for the
            ' module 'BAKO'.
            bKonto = "E"
            If modulID = "BAKO" Then
                bKonto = "N"
            End If
            ' The case area is converted by Converter.BereichKonto before it is used for the
            ' tariff lookup.
            bKontoBereich = Runtime.Converter.BereichKonto(fallBereichID)
            Dim leistungsartID As String = Karteien.Tarif.RefLeistungsart(gebührenKontoID, bKonto, bKontoBereich, connectString)
            ' A missing Leistungsart only records the error text; the query still runs afterwards,
            ' with an empty KONTO condition.
            If leistungsartID.Length = 0 Then
                leistAL.Fehler = "ID Leistungsart auf Gebührenposition '" & gebührenKontoID & "' nicht hinterlegt."
            End If

            ' Default-Ansatz
            Dim defaultAnsatz As Single
            defaultAnsatz = ansatzDefault

            Dim sql, workVal As String
            sql = "Select MENGE, ANSATZ, VERBUCHT From Stunden"
            sql &= " Where GENR='" & SqlQuote(fallID) & "'"
            ' Only module 'PEKO' narrows the query by area and ZNR; every other module matches on
            ' the case number GENR and the account alone.
            If modulID = "PEKO" Then
                sql &= " And GEBEREICH='" & SqlQuote(fallBereichID) & "'"
                sql &= " And GEZNR='" & SqlQuote(fallZNR) & "'"
            End If
            sql &= " And KONTO='" & SqlQuote(leistungsartID) & "'"
            Dim dt1 As DataTable = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)
            If dt1 Is Nothing = False Then
                Dim mengeTot, betragNotverrechnet, betragVerrechnet As Single
                ' Running sums start at 0 for each call and are added into the result only after
                ' the loop finishes.
                mengeTot = Nothing
                betragNotverrechnet = Nothing
                betragVerrechnet = Nothing
                For Each dr1 As DataRow In dt1.Rows
                    ' Reset for every row so that a non-numeric value does not carry over the rate
                    ' or quantity of the previous row.
                    Dim ansatz As Single = Nothing
                    workVal = gecko.lib.Runtime.Check.IsVar(dr1("ANSATZ"))
                    If gecko.lib.Runtime.Check.IsNumeric(workVal) Then
                        ansatz = CType(workVal, System.Single)
                    End If

                    Dim menge As Single = Nothing
                    workVal = gecko.lib.Runtime.Check.IsVar(dr1("MENGE"))
                    If gecko.lib.Runtime.Check.IsNumeric(workVal) Then
                        menge = CType(workVal, System.Single)
                        ' Non-numeric quantities leave menge at 0, so such rows add nothing to the
                        ' hours or either amount.
                        mengeTot += menge
                    End If

                    'Wenn Ansatz gleich Null, dann Ansatz vom Tarif übernehmen
                    If ansatz = Nothing Then
                        ' A rate of 0, whether stored as 0 or unreadable, is replaced by the
                        ' default; for example a row of 2 hours at rate 0 with a default of 100
                        ' counts as 200.
                        ansatz = defaultAnsatz
                    End If
                    'Check ob verrechnet ist
                    If gecko.lib.Runtime.Check.IsVar(dr1("VERBUCHT")) = "J" Then
                        ' Rows whose VERBUCHT value is exactly 'J' count as billed; every other
                        ' value, including an empty one, counts as open.
                        betragVerrechnet += (ansatz * menge)
                    Else
                        betragNotverrechnet += (ansatz * menge)
                    End If
                Next
                ' Example: a row with 2 hours at rate 0 (default 100, not billed) plus a row with
                ' 1 hour at 120 (billed) gives 3 hours, 200 open and 120 billed.
                leistAL.Stunden += mengeTot
                leistAL.Betrag_Offen += betragNotverrechnet
                leistAL.Betrag_Verrechnet += betragVerrechnet
            End If

            Return leistAL
        End Function
#End Region
#Region "Modul: 'Formular' (BASIO)"
#Region "Eigenschaften"
        ''' <summary>
        ''' Finds the non-cancelled position for one case, fee type and account; it returns the ID
        ''' when exactly one matches, an empty string when none match, and '?' when several match.
        ''' </summary>
        Public Shared ReadOnly Property ItemId(ByVal modulID As String, ByVal gebührenArt As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereichID As String, ByVal kontoID As String, ByVal connectString As String) As String
            Get
                ' Assigning to the property name sets the return value, so every path that finds
                ' no single match returns the empty string.
                ItemId = ""
                Dim lookupSql As String = "Select ID From Faktura"
                lookupSql &= " Where MODUL='" & SqlQuote(modulID) & "'"
                lookupSql &= " And TYP='" & SqlQuote(gebührenArt) & "'"
                ' Cancelled positions are ignored, so a cancelled entry does not count as a
                ' duplicate.
                lookupSql &= " And LC<>'J'"
                lookupSql &= " And AUFTRAG='" & SqlQuote(fallID) & "'"
                lookupSql &= " And ZNR='" & SqlQuote(fallZNR) & "'"
                lookupSql &= " And KONTO='" & SqlQuote(kontoID) & "'"
                ' Without an area the search covers every area of the case, which can raise the
                ' match count and lead to '?'.
                If fallBereichID.Length <> 0 Then
                    lookupSql &= " And BEREICH='" & SqlQuote(fallBereichID) & "'"
                End If
                Dim itemsAL As ArrayList = Data.Db.LoadDataArray(lookupSql, connectString)
                If itemsAL Is Nothing = False Then
                    If itemsAL.Count <> 0 Then
                        ' Only the first selected column of the first row is used, which is the
                        ' ID.
                        If itemsAL.Count = 1 Then
                            ItemId = Runtime.Check.IsVar(itemsAL.Item(0))
                        Else
                            ItemId = "?"
                        End If
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' True as soon as one non-cancelled position exists for the module and case; the area
        ''' narrows the check only when it is given.
        ''' </summary>
        Friend Shared ReadOnly Property HasItems(ByVal modulID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereichID As String, ByVal connectString As String) As Boolean
            Get
                HasItems = False

                ' LC is selected only so that the result has rows to count; its value is never
                ' read.
                Dim lookupSql As String = "Select LC From Faktura"
                lookupSql &= " Where MODUL='" & SqlQuote(modulID) & "'"
                lookupSql &= " And LC<>'J'"
                lookupSql &= " And AUFTRAG='" & SqlQuote(fallID) & "'"
                lookupSql &= " And ZNR='" & SqlQuote(fallZNR) & "'"
                If fallBereichID.Length <> 0 Then
                    lookupSql &= " And BEREICH='" & SqlQuote(fallBereichID) & "'"
                End If
                Dim itemsAL As ArrayList = Data.Db.LoadDataArray(lookupSql, connectString)
                If itemsAL Is Nothing = False Then
                    If itemsAL.Count <> 0 Then
                        HasItems = True
                    End If
                End If
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Sets VERBUCHT to 'J' for billed, or back to 'N' when resetBuchungsCode is True; ID and
        ''' TYP must both match, and the database call's result is returned.
        ''' </summary>
        Public Shared Function SetBuchungsCode(ByVal vBelegID As String, ByVal vBelegTYP As String, ByVal resetBuchungsCode As Boolean, ByVal connectString As String) As String
            If vBelegID.Length = 0 Then
                Return "ID Faktura nicht definiert"
            End If
            If vBelegTYP.Length = 0 Then
                Return "TYP Faktura nicht definiert"
            End If

            Dim err As String

            Dim sql As String = "Update Faktura"
            ' The two branches write the same 'J' and 'N' values that Save defaults to and
            ' GetGebührenLeistungen tests for.
            If resetBuchungsCode Then
                sql &= " Set VERBUCHT='N'"
            Else
                sql &= " Set VERBUCHT='J'"
            End If
            sql &= " Where ID='" & SqlQuote(vBelegID) & "'"
            ' Restricting by TYP as well as ID means a wrong type leaves the row unchanged without
            ' reporting an error here.
            sql &= " And TYP='" & SqlQuote(vBelegTYP) & "'"
            err = Data.Db.DbsExecuteNoneQuery(sql, connectString)

            Return err
        End Function


        ''' <summary>
        ''' Sums the amounts of all non-cancelled positions of an order and derives the VAT per tax
        ''' code; an empty ZNR includes every ZNR of the order.
        ''' </summary>
        Public Shared Function GetTotal(pModulID As String, pAuftragID As String, pAuftragZNR As String, connectString As String) As FakturaTotal
            Dim fakturaTot As New FakturaTotal
            fakturaTot.Betrag = 0
            fakturaTot.MWST = 0
            ' Unlike the rest of the class, this query uses named parameters, so the values are
            ' not embedded in the SQL text and need no quoting.
            Dim keys As New List(Of DataColumn) From {gecko.runtime.DataLayer.CreateDataColumn("MODUL", pModulID), gecko.runtime.DataLayer.CreateDataColumn("AUFTRAG", pAuftragID)}
            ' Grouping by TAXID yields one summed amount per tax code, so each rate is applied
            ' once to that code's total instead of once per position.
            Dim sql As String = "SELECT TAXID, SUM(BETRAG) AS BETRAG FROM Faktura WHERE MODUL=@MODUL AND AUFTRAG=@AUFTRAG AND LC<>'J'"
            If pAuftragZNR.Length <> 0 Then
                sql &= " AND ZNR=@ZNR"
                keys.Add(gecko.runtime.DataLayer.CreateDataColumn("ZNR", pAuftragZNR))
            End If
            ' The GROUP BY is appended last, after the optional ZNR condition, so the WHERE clause
            ' stays complete.
            Dim dt As DataTable = gecko.runtime.DataLayer.GetData(sql & " GROUP BY TAXID", keys.ToArray, connectString, gecko.runtime.DataLayer.ProviderType.SqlServer)
            ' When the query yields no table, both totals are returned as 0.
            If dt Is Nothing Then Return fakturaTot
            For Each dr As DataRow In dt.Rows
                Dim betrag As Double = gecko.runtime.Validation.ToDouble(dr("BETRAG"))
                fakturaTot.Betrag += betrag
                ' VAT per group is the amount divided by 100 times the rate for the tax code,
                ' rounded by RundeBetrag; for example a group of 200 with a rate of 7.7 adds 15.4
                ' before rounding.
                fakturaTot.MWST += gecko.runtime.Format.RundeBetrag(betrag / 100.0 * Karteien.InternCode.MwstSatz(gecko.runtime.Format.ToString(dr("TAXID")), connectString))
            Next
            Return fakturaTot
        End Function

#End Region
    End Class

End Namespace
