' Reads and maintains financial accounts, the rows of table Stamm whose TYP is 'Y', by building
' SQL text and passing it to the imported data layer (GetData, GetSingleStringValue,
' ExecuteSqlCommand, UpdateRow, DeleteRow), always with the provider held in pt. Column values can
' be fetched from the database on each call or picked from a DataTable loaded earlier by
' GetKonten1. Items.Read turns full rows into Item objects, whose Save writes them back with
' defaults filled in, and Copy chains the two. Delete and Rename work through the tables in
' SharedTables via their KONTO and, for four of them, HKTO columns before touching the Stamm row
' itself, and report problems in a two-element array holding a message and the data layer's error
' text. Caller-supplied IDs and codes pass through SqlText before being spliced into SQL, but the
' filter and sort expressions of Items.Read are spliced as given.
Imports gecko.runtime.DataLayer
Imports gecko.runtime

Namespace Karteien
''' <summary>
''' Every member of this class that touches the database is Shared; instance work happens only in
''' the nested Item class.
''' </summary>
Public Class Finanzkonto

#Region "Definitionen"
    ''' <summary>
    ''' Handed to UpdateRow in Item.Save and to DeleteRow in Delete, while the hand-written SQL
    ''' names Stamm literally, so renaming the table means changing both.
    ''' </summary>
    Private Const cTableName As String = "Stamm"

    ''' <summary>
    ''' Passed to every data-layer call in this file, including those in the nested Item and Items
    ''' classes, so changing it switches the provider for all of them at once.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

    Public m_ID As String = String.Empty
    Public m_Bezeichnung As String = String.Empty
    Public m_GültigVon As String = String.Empty
    Public m_GültigBis As String = String.Empty
    Public m_Währungseinheit As String = String.Empty
    Public m_SollHaben As String = String.Empty
    Public m_Gegenkonto As String = String.Empty
    Public m_Rechnungskreis As String = String.Empty
    Public m_Kontobereich As String = ""
    Public m_KontoReferenz As String = ""
#End Region

#Region "Finanzkonto Declared Types"
    ''' <summary>
    ''' Struktur: Declared Types für Kontenrahmen
    ''' </summary>
    Public Structure DefTbl
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, so this private field
        ''' lets the structure exist purely as a holder of column-name constants.
        ''' </summary>
        Private Dummy As String
        '
        Public Const TYP As String = "TYP"
        '
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const GULTIGVON As String = "GULTIGVON"
        Public Const GULTIGBIS As String = "GULTIGBIS"
        Public Const FIBUKTO As String = "FIBUKTO"
        Public Const VCODE As String = "VCODE"
        ''' <summary>
        ''' Two constants differ from their column text: EINHEIT maps to column ME and KATEGORIE1 to
        ''' column KATEGORIE, which CollectData and Save both rely on.
        ''' </summary>
        Public Const EINHEIT As String = "ME"
        Public Const GRUPPE1 As String = "GRUPPE1"
        Public Const GRUPPE3 As String = "GRUPPE3"
        Public Const GRUPPE4 As String = "GRUPPE4"
        Public Const GRUPPE5 As String = "GRUPPE5"
        Public Const KATEGORIE1 As String = "KATEGORIE"
        Public Const TAXID As String = "TAXID"
        '
        Public Const BENUTZER As String = "BENUTZER"
        ''' <summary>
        ''' MDATUM and BENUTZER are only read, into MutiertAm and MutiertDurch; Save does not list
        ''' them among its columns but hands the user ID to UpdateRow.
        ''' </summary>
        Public Const MDATUM As String = "MDATUM"
    End Structure


    ''' <summary>
    ''' Codes for the Rechnungskreis held in GRUPPE1; Save falls back to Erfolgsrechnung ('ER') when
    ''' an item has none.
    ''' </summary>
    Public Structure RechnungskreisCd
        Dim dummy As String
        '
        Public Const Bilanz As String = "B"
        Public Const Erfolgsrechnung As String = "ER"
    End Structure


    ''' <summary>
    ''' Codes stored in GRUPPE4, which is where Save writes an Item's KontoReferenz;
    ''' KontoGebäudemanagement finds the account carrying the Reparaturen or Instandhaltung code
    ''' there.
    ''' </summary>
    Public Structure ReferenzkontoCd
        Dim dummy As String
        '
        Public Const Reparaturen As String = "obj_reparatur"
        Public Const Instandhaltung As String = "obj_instandhaltung"
        Public Const Servicekosten As String = "obj_service"
        Public Const Abschreibung As String = "obj_abschreibung"
        '
        Public Const SH_Zahlung As String = "sh_zahlung"
        Public Const SH_Rückerstattung As String = "sh_einnahme"
    End Structure

#End Region

#Region "Properties"
#Region "Query"
    ''' <summary>
    ''' Delegates to Basis.IsExisting for the Stamm file with type 'Y'; Copy and Rename use it to
    ''' check the target ID before writing.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, _
                                        ByVal connectString As String) As Boolean
        Get
            ' A Static local outlives the call and is shared by every caller of this property
            ' instead of being recreated each time.
            Static strBereich As String = ""

            IsExisting = Basis.IsExisting( _
                            Basis.typeOfKartei.Stamm, _
                            strID, _
                            strBereich, _
                            connectString, _
                            "Y", _
                            "")
        End Get
    End Property

#End Region

#End Region

#Region "SQL"
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example a'b
    ''' becomes a''b, and WHERE ID='a''b' matches the stored a'b. DataTable.Select filters use the
    ''' same escaping, which Value relies on.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
#End Region

#Region "GetKonten"
    ''' <summary>
    ''' returns rows of Finanzkonten from table Stamm 
    ''' </summary>
    ''' <param name="kontoBereich">optional: one of KontoBereichCd; if kontoBereich is empty, all accounts are returned</param>
    ''' <remarks>changes here must also be performed into FinanzkontoDBI.GetKonten</remarks>
    Public Shared Function GetKonten1(ByVal connectString As String, Optional ByVal kontoBereich As String = "") As DataTable

        ' Only the four columns read by Bezeichnung, Gegenkonto and TaxID are selected, so a table
        ' from here suits those properties but not the Item constructor, which needs every mapped
        ' column.
        Dim sql As String

        sql = "SELECT ID"

        sql &= ", BEZ"
        sql &= ", FIBUKTO"
        sql &= ", TAXID"

        sql &= " FROM Stamm"
        sql &= " WHERE TYP='Y'"

        ' An empty kontoBereich skips the GRUPPE3 filter and returns every type-Y account; the
        ' argument must not be Nothing, because Length is read on it.
        If kontoBereich.Length <> 0 Then
            sql &= " AND GRUPPE3='" & SqlText(kontoBereich) & "'"
        End If

        ' Rows whose LC is 'J' are left out; a NULL LC also fails the <> comparison in SQL, so
        ' such rows are left out as well.
        sql &= " AND LC<>'J'"

        sql &= " ORDER BY ID"

        GetKonten1 = GetData(sql, Nothing, connectString, pt, "", Nothing)

    End Function

#End Region

#Region "Reparaturkonto und Instandhaltungskonto"

    ''' <summary>
    ''' lies Instandhaltungskonto
    ''' </summary>
    ''' <returns>ID of Instandhaltungskonto</returns>
    Public Shared Function KontoInstandhaltung(ByVal connectString As String) As String
        KontoInstandhaltung = KontoGebäudemanagement( _
                                    Finanzkonto.ReferenzkontoCd.Instandhaltung, _
                                    connectString)

    End Function

    ''' <summary>
    ''' lies Reparaturkonto
    ''' </summary>
    ''' <returns>ID of Reparaturkonto</returns>
    Public Shared Function KontoInstandsetzung(ByVal connectString As String) As String
        ' Uses the Reparaturen code, so the account returned under the name Instandsetzung is the
        ' one tagged obj_reparatur in GRUPPE4.
        KontoInstandsetzung = KontoGebäudemanagement( _
                                Finanzkonto.ReferenzkontoCd.Reparaturen, _
                                connectString)

    End Function

    ''' <summary>
    ''' Finds the ID of the type-Y account whose GRUPPE4 holds the given ReferenzkontoCd code,
    ''' skipping rows with LC 'J'. The query does not limit the number of matches, so if several
    ''' accounts carry one code, which ID comes back depends on GetSingleStringValue.
    ''' </summary>
    Private Shared Function KontoGebäudemanagement(ByVal code As String, ByVal connectString As String) As String
        Dim sql As String

        sql = "SELECT ID FROM Stamm"
        sql &= " WHERE TYP='Y'"
        sql &= " AND GRUPPE4='" & SqlText(code) & "'"

        sql &= " And LC<>'J'"

        KontoGebäudemanagement = GetSingleStringValue( _
                                      sql, _
                                      Nothing, _
                                      connectString, _
                                      Finanzkonto.pt, _
                                      "", _
                                      Nothing)
    End Function

#End Region

#Region "GetValue"
    ''' <summary>
    ''' Reads from an already loaded table instead of the database: rows are filtered by ID and the
    ''' column value is returned only when exactly one row matches, so no table, no match or several
    ''' matches all give an empty string. Example: a table with one row ID 3000, BEZ Miete makes
    ''' Value("3000", "BEZ", dt) return Miete.
    ''' </summary>
    Private Shared ReadOnly Property Value(ByVal kontoID As String, ByVal colName As String, dt As DataTable) As String
        Get
            Dim strOut As String = ""

            If dt IsNot Nothing Then
                Dim filter As String = "ID='" & SqlText(kontoID) & "'"
                Dim dr() As DataRow = dt.Select(filter)

                If dr IsNot Nothing AndAlso dr.Length = 1 Then
                    ' This line is only reached after a row has matched, so a table lacking
                    ' colName raises an error here instead of yielding an empty string.
                    strOut = Format.ToString(dr(0).Item(colName))
                End If
            End If

            Return strOut
        End Get
    End Property

#Region "GetValue each column"
    ''' <summary>
    ''' Like Gegenkonto and TaxID, this expects dt to come from GetKonten1 or at least to carry the
    ''' same column names.
    ''' </summary>
    Public Shared ReadOnly Property Bezeichnung(ByVal kontoID As String, dt As DataTable) As String
        Get
            Dim strOut As String = Value(kontoID, "BEZ", dt)
            Return strOut
        End Get
    End Property

    ''' <summary>
    ''' Visual Basic ignores the case of names, so this and GegenKonto below are overloads of one
    ''' property, told apart only by the DataTable or String second argument.
    ''' </summary>
    Public Shared ReadOnly Property Gegenkonto(ByVal kontoID As String, dt As DataTable) As String
        Get
            Dim strOut As String = Value(kontoID, "FIBUKTO", dt)
            Return strOut
        End Get
    End Property

    Public Shared ReadOnly Property TaxID(ByVal kontoID As String, dt As DataTable) As String
        Get
            Dim strOut As String = Value(kontoID, "TAXID", dt)
            Return strOut
        End Get
    End Property

#End Region

#End Region

#Region "Stamm: get each value"
    ''' <summary>
    ''' lies KontoName
    ''' </summary>
    ''' <param name="strID">ID of Konto</param>
    ''' <returns>KontoName</returns>
    Public Shared ReadOnly Property KontoName(ByVal strID As String, _
                                                ByVal connectString As String) As String
        Get
            ' Unlike Bezeichnung, this goes to the database on every call through GetValue, which
            ' costs one query per account.
            KontoName = GetValue( _
                            "BEZ", _
                            strID, _
                            connectString)
        End Get
    End Property

    ''' <summary>
    ''' lies Gegenkonto
    ''' </summary>
    ''' <param name="strID">ID of Konto</param>
    ''' <returns>Gegenkonto</returns>
    Public Shared ReadOnly Property GegenKonto(ByVal strID As String, _
                                     ByVal connectString As String) As String
        Get
            GegenKonto = GetValue( _
                                "FIBUKTO", _
                                strID, _
                                connectString)
        End Get
    End Property

    ''' <summary>
    ''' All per-column lookups funnel into Basis.GetValue with the Stamm file, type 'Y' and an empty
    ''' Bereich; strColumnBEZ names whichever column is wanted, not only BEZ.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, _
                                    ByVal kontoID As String, _
                                    ByVal connectString As String) As String
        Dim strBereich As String = ""
        '
        GetValue = Basis.GetValue( _
                        Basis.typeOfKartei.Stamm, _
                        strColumnBEZ, _
                        kontoID, _
                        strBereich, _
                        connectString, _
                        "Y", _
                        "")
    End Function

#End Region

#Region "Items"
    ''' <summary>
    ''' Repräsentiert einen Satz der Tabelle Stamm
    ''' </summary>
    Public Class Item

        ''' <summary>
        ''' Filled only by CollectData, so an Item made with the empty constructor reports Nothing
        ''' for MutiertAm and MutiertDurch.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Property ID As String = String.Empty
        Public Property Bezeichnung As String = String.Empty
        Public Property Gegenkonto As String = String.Empty
        Public Property GültigVon As String = String.Empty
        Public Property GültigBis As String = String.Empty
        Public Property Währungseinheit As String = String.Empty
        Public Property SollHaben As String = String.Empty
        Public Property Rechnungskreis As String = String.Empty
        Public Property KontoBereich As String = ""
        Public Property KontoReferenz As String = ""
        Public Property Sammelkonto As String = ""
        Public Property KontoIR As String = ""
        '
        Public ReadOnly Property MutiertAm() As String
            Get
                MutiertAm = _mutiertAm
            End Get
        End Property
        '
        Public ReadOnly Property MutiertDurch() As String
            Get
                MutiertDurch = _mutiertDurch
            End Get
        End Property
        '
        ' Constructor  
        '
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The row must contain every column CollectData reads; rows from Items.Read qualify
        ''' because it selects all columns.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)

            CollectData(dr)
        End Sub

        ''' <summary>
        ''' Writes straight into the hidden backing fields of the auto-implemented properties;
        ''' Visual Basic names them with a leading underscore and ignores case, so _id is the field
        ''' behind ID.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            '
            _id = Format.ToString(dr(DefTbl.ID))
            _bezeichnung = Format.ToString(dr(DefTbl.BEZ))
            _gültigVon = Format.ToString(dr(DefTbl.GULTIGVON))
            _gültigBis = Format.ToString(dr(DefTbl.GULTIGBIS))
            _gegenkonto = Format.ToString(dr(DefTbl.FIBUKTO))
            _sollHaben = Format.ToString(dr(DefTbl.VCODE))
            _währungseinheit = Format.ToString(dr(DefTbl.EINHEIT))
            _rechnungskreis = Format.ToString(dr(DefTbl.GRUPPE1))
            _kontoBereich = Format.ToString(dr(DefTbl.GRUPPE3))
            _kontoReferenz = Format.ToString(dr(DefTbl.GRUPPE4))
            _sammelKonto = Format.ToString(dr(DefTbl.GRUPPE5))
            _kontoIR = Format.ToString(dr(DefTbl.KATEGORIE1))
            _mutiertAm = Format.ToString(dr(DefTbl.MDATUM))
            _mutiertDurch = Format.ToString(dr(DefTbl.BENUTZER))

        End Sub

        ''' <summary>
        ''' Save existing row (update).
        ''' FinanzkontoDBI.Update ruft diese Methode auf!
        ''' </summary>
        ''' <returns>message in case of error, otherwise empty string</returns>
        Public Function Save(ByVal benutzerID As String, _
                                ByVal connectString As String) As String
            ' An ID that is empty or consists of one or two dashes is refused before any default
            ' is applied or anything is written.
            If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                Return "ID nicht definiert"
            End If
            '
            ' business data
            '
            If _bezeichnung.Length = 0 Then
                ' Defaults are written back into the item itself, so after Save it shows the
                ' stored values; an item holding only ID 3000 is saved with BEZ 3000, ME CHF,
                ' VCODE S and GRUPPE1 ER.
                _bezeichnung = _id
            End If

            If _währungseinheit.Length = 0 Then
                _währungseinheit = "CHF"
            End If

            If _sollHaben.Length = 0 Then
                _sollHaben = "S"
            End If

            If _rechnungskreis.Length = 0 Then
                _rechnungskreis = "ER"
            End If
            '
            ' admin data
            '
            Dim columnNames() As String = _
                { _
                    DefTbl.ID, _
                    DefTbl.TYP _
                }

            ' ID together with TYP 'Y' forms the key that picks the row to update; the key pair is
            ' kept apart from the data columns below.
            Dim columnValues() As String = _
                { _
                _id, _
                "Y" _
                }

            Dim colNames() As String
            ' colNames and colValues are index-aligned, twelve entries from 0 to 11, so a new
            ' column must go into both arrays at the same index and both ReDim bounds must grow.
            ReDim colNames(11)
            colNames(0) = "BEREICH"
            colNames(1) = DefTbl.BEZ
            colNames(2) = DefTbl.GULTIGVON
            colNames(3) = DefTbl.GULTIGBIS
            colNames(4) = DefTbl.FIBUKTO
            colNames(5) = DefTbl.VCODE
            colNames(6) = DefTbl.EINHEIT
            colNames(7) = DefTbl.GRUPPE1
            colNames(8) = DefTbl.GRUPPE3
            colNames(9) = DefTbl.GRUPPE4
            colNames(10) = DefTbl.GRUPPE5
            colNames(11) = DefTbl.KATEGORIE1

            Dim colValues() As String
            ReDim colValues(11)
            colValues(0) = "-"
            colValues(1) = _bezeichnung
            colValues(2) = _gültigVon
            colValues(3) = _gültigBis
            colValues(4) = _gegenkonto
            colValues(5) = _sollHaben
            colValues(6) = _währungseinheit
            colValues(7) = _rechnungskreis
            colValues(8) = _kontoBereich
            colValues(9) = _kontoReferenz
            colValues(10) = _sammelKonto
            colValues(11) = _kontoIR
            '
            Dim result As gecko.runtime.DataLayer.DbOperationResult = UpdateRow( _
                                    cTableName, _
                                    columnNames, columnValues, _
                                    colNames, colValues, _
                                    benutzerID, _
                                    connectString, _
                                    Finanzkonto.pt, _
                                    False, _
                                    False)
            ' Empty when UpdateRow reports no error; Copy tests the returned string by its length.
            Save = result.ErrorMessage
            '
        End Function
    End Class
    ''' <summary>
    ''' Keeps loaded Item objects in List; the collection is created in the constructor and Read
    ''' only ever appends to it.
    ''' </summary>
    Public Class Items
        '
        Private _items As ItemsCollection
        '
        ''' <summary>
        ''' Collection enthält Item:s
        ''' </summary>
        Public Property List() As ItemsCollection
            Get
                List = _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property
        '
        Public Sub New()
            _items = New ItemsCollection
        End Sub
        '
        ''' <summary>
        ''' read records und add to Collection Items
        ''' </summary>
        ''' <param name="filterExpression">without WHERE</param>
        ''' <param name="sortExpression">without ORDER BY</param>
        Public Sub Read(ByVal filterExpression As String, _
                            ByVal sortExpression As String, _
                            ByVal connectString As String)
            '
            Dim sql As String = "SELECT * FROM Stamm"

            sql &= " WHERE TYP='Y'"

            ' Both expressions are inserted verbatim after TYP='Y', so callers must escape their
            ' own literals, as Copy does with SqlText; an empty string adds no clause and neither
            ' may be Nothing. Unlike GetKonten1, rows with LC 'J' are not excluded.
            If filterExpression.Length <> 0 Then
                sql &= " AND " & filterExpression
            End If

            If sortExpression.Length <> 0 Then
                sql &= " ORDER BY " & sortExpression
            End If
            '
            Dim dt As DataTable = GetData( _
                                    sql, _
                                    Nothing, _
                                    connectString, _
                                    Finanzkonto.pt, _
                                    "", _
                                    Nothing)
            ' When GetData yields no table the list is left exactly as it was before the call.
            If dt Is Nothing Then Return
            '
            ' Build the Collection
            '
            Dim dr As DataRow
            ' Each row becomes one Item, so calling Read twice on the same Items places the second
            ' result after the first.
            For Each dr In dt.Rows
                '
                Dim O As New Item(dr)
                Me.List.Add(O)
                '
            Next
            '
        End Sub
    End Class
    ''' <summary>
    ''' Typed wrapper over CollectionBase: the indexer casts the stored object back to Item, and Add
    ''' is Friend, so only code in this assembly can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase
        '
        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Item = CType(List(index), Item)
            End Get
            Set(ByVal Value As Item)
                List(index) = Value
            End Set
        End Property
        '
        Friend Overloads Function Add(ByVal value As Item) As Integer
            '
            Add = List.Add(value)
            '
        End Function
        '
    End Class

#End Region
    '
#Region "Delete a record"
    ''' <summary>
    ''' Remove a row if it is not referenced by another table
    ''' </summary>
    ''' <param name="kontoID">Key of a Konto</param>
    ''' <returns>message in case of Error</returns>
    Public Shared Function Delete(ByVal kontoID As String, _
                                    ByVal connectString As String) As String()
        '
        Dim sql As String
        Dim filterColNames() As String
        Dim filterColValues() As String
        Dim result As DataLayer.DbOperationResult

        ' msg(0) carries the message for the user and msg(1) the data-layer error text; both stay
        ' empty when every step succeeds.
        Dim msg(1) As String
        msg(0) = ""
        msg(1) = ""

        If kontoID.Length = 0 Then
            msg(0) = "ID Finanzkonto nicht definiert."
            Return msg
        End If

        ' Removal is refused while any shared table holds a row for this account in KONTO, or HKTO
        ' where present, as judged by HasReferenzItems; only after that check are rows deleted.
        If HasReferenzItems(kontoID, connectString) Then
            msg(0) = "Bei Konto " & kontoID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Return msg
        End If

        ' Because HasReferenzItems found nothing, the rows deleted here are the ones it did not
        ' count, such as those with LC 'J'. Tables the data layer does not report as existing are
        ' skipped, and the first failing statement returns at once without reaching the Stamm row.
        For Each tablename As String In SharedTables()
            If DbTableExists(tablename, connectString, pt, "LC") Then
                sql = "DELETE FROM " & tablename
                sql &= " WHERE KONTO='" & SqlText(kontoID) & "'"
                '
                result = ExecuteSqlCommand(sql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    msg(0) = "Konto konnte in der Tabelle " & tablename & " nicht gelöscht werden."
                    msg(1) = result.ErrorMessage
                    Return msg
                End If
                ' Bei Buchungen, Projekte und FibuBuchung auch die Keys HKTO checken
                If HatHKonto(tablename) Then

                    ' Only the tables named in HatHKonto have an HKTO column, so this second
                    ' delete runs just for them.
                    sql = "DELETE FROM " & tablename
                    sql &= " WHERE HKTO='" & SqlText(kontoID) & "'"
                    '
                    result = ExecuteSqlCommand(sql, connectString, pt)
                    If result.ErrorMessage.Length <> 0 Then
                        msg(0) = "Konto konnte als HKTO in der Tabelle " & tablename & " nicht gelöscht werden."
                        msg(1) = result.ErrorMessage
                        Return msg
                    End If
                End If
            End If
        Next tablename
        '
        ReDim filterColNames(1)
        ' The Stamm row is matched on ID together with TYP 'Y', tying the delete to the account
        ' record for that ID.
        filterColNames(0) = "ID"
        filterColNames(1) = "TYP"
        '
        ReDim filterColValues(1)
        filterColValues(0) = kontoID
        filterColValues(1) = "Y"
        '
        Dim mutiert As DbOperationResult = DeleteRow(cTableName, filterColNames, filterColValues, connectString, pt)
        If mutiert.ErrorMessage.Length <> 0 Then
            msg(0) = "Konto konnte in der Tabelle Stamm nicht gelöscht werden."
            msg(1) = mutiert.ErrorMessage
        End If
        Return msg
    End Function

#End Region

#Region "Copy kopiert einen Finanzkonto unter neuer Identifikation"

    ''' <summary>
    ''' Kopiert einen Finanzkonto unter neuer Identifikation
    ''' </summary>
    ''' <param name="strID_Existing">Alt-Identifikation</param>
    ''' <param name="strID_New">Neue Identifikation</param>
    ''' <remarks>TYP Parameter vermeiden gültigkeit mehrfacher Eindeutigkeit der Identifications -> BEREICH von Vornherein mitgeben</remarks>
    Public Shared Function Copy(ByVal strID_Existing As String, _
                                    ByVal strID_New As String, _
                                    ByVal benutzerLogin As String, _
                                    ByVal connectString As String) As String()
        '
        Dim msg(1) As String
        msg(0) = ""
        msg(1) = ""

        If strID_Existing.Length = 0 Then
            msg(0) = "ID Finanzkonto ALT nicht definiert"
            Return msg
        End If

        If strID_New.Length = 0 Then
            msg(0) = "ID Finanzkonto NEU nicht definiert"
            Return msg
        End If

        ' The new ID must not exist yet; the old one is checked only through the read below, which
        ' must find it.
        If Finanzkonto.IsExisting(strID_New, connectString) Then
            msg(0) = "Datensatz " & strID_New & " besteht bereits."
            Return msg
        End If

        '
        ' um die Einmaligkeit eines einzelnen Identifikationsfeldes geht es hier
        '
        Dim sqlFilterExpression As String = "ID='" & SqlText(strID_Existing) & "'"

        ' Read adds TYP='Y' to this filter, so only the account row can match; LC is not part of
        ' the filter.
        Dim O As New Finanzkonto.Items
        O.Read(sqlFilterExpression, "", connectString)

        ' Anything other than exactly one row ends the copy without writing, and both messages
        ' stay empty in that case.
        If O Is Nothing OrElse O.List.Count <> 1 Then
            Return msg   ' kein Item gefunden
        End If
        '
        Dim itemKopiert As Item = O.List.Item(0)
        ' Changing ID on the loaded item makes Save use the new ID as its key, while every other
        ' field, including KontoReferenz in GRUPPE4, is carried over unchanged and empty ones
        ' receive Save's defaults.
        itemKopiert.ID = strID_New
        Dim errormsg As String = itemKopiert.Save(benutzerLogin, connectString)
        If errormsg.Length <> 0 Then
            msg(0) = "Konto konnte nicht kopiert werden."
            msg(1) = errormsg
        End If
        Return msg
    End Function

#End Region

#Region "Rename eines Finanzkontos"

    ''' <summary>
    ''' Moves an account to a new ID, rewriting references first and the Stamm row last. Example,
    ''' 3000 to 3001 with 3001 absent: KONTO (and HKTO in four tables) goes from 3000 to 3001 in
    ''' each existing shared table, then FIBUKTO on Stamm rows of types K, Z, F, G, E, N, D and Y,
    ''' GRUPPE3 on type K rows, KONTO1 to KONTO4 in InventarKlasse, and finally the ID of the type-Y
    ''' row.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String, _
                                    ByVal strID_New As String, _
                                    ByVal connectString As String, _
                                    Optional ByVal istUmteilungHRM2 As Boolean = False) As String()

        ' Read once and used twice: without istUmteilungHRM2 an existing target stops the rename
        ' at once, and with it every reference is redirected to the existing account but step 5 is
        ' skipped, so the old Stamm row keeps its ID.
        Dim bNewExists As Boolean

        ' Holds each SQL statement in turn, not only the HKTO updates.
        Dim hkto As String
        Dim result As DataLayer.DbOperationResult

        Dim msg(1) As String
        msg(0) = ""
        msg(1) = ""

        If strID_Old.Length = 0 Then
            msg(0) = "ID Finanzkonto ALT nicht definiert"
            Return msg
        End If

        If strID_New.Length = 0 Then
            msg(0) = "ID Finanzkonto NEU nicht definiert"
            Return msg
        End If
        '
        bNewExists = Finanzkonto.IsExisting(strID_New, connectString)
        '
        ' Wenn die Identifikation schon existiert, Meldung und keine Aktion,
        ' ausser es handle sich um die Umteilung im Zusammenhang mit einem Upgrade HRM2
        '
        If bNewExists And Not istUmteilungHRM2 Then
            msg(0) = "Finanzkonto " & strID_New & " besteht bereits."
            Return msg
        End If


        '
        ' 1) Update KONTO und HKTO in den Untertabellen Tabellen
        '
        For Each tablename As String In SharedTables()
            ' Rows are rewritten whatever their LC value, unlike the LC check HasReferenzItems
            ' applies before Delete.
            If DbTableExists(tablename, connectString, pt, "LC") Then
                hkto = "UPDATE " & tablename
                hkto = hkto & " SET KONTO='" & SqlText(strID_New) & "'"
                hkto = hkto & " WHERE KONTO='" & SqlText(strID_Old) & "'"
                '
                result = ExecuteSqlCommand(hkto, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    msg(0) = "Rename: KONTO konnte in der Tabelle " & tablename & " nicht aktualisiert werden."
                    msg(1) = result.ErrorMessage
                    Return msg
                End If

                ' Bei Buchungen, Projekte und FibuBuchung auch die Keys HKTO checken

                If HatHKonto(tablename) Then
                    hkto = "UPDATE " & tablename
                    hkto = hkto & " SET HKTO='" & SqlText(strID_New) & "'"
                    hkto = hkto & " WHERE HKTO='" & SqlText(strID_Old) & "'"
                    '
                    result = ExecuteSqlCommand(hkto, connectString, pt)
                    If result.ErrorMessage.Length <> 0 Then
                        msg(0) = "Rename: HKTO konnte in der Tabelle " & tablename & " nicht aktualisiert werden."
                        msg(1) = result.ErrorMessage
                        Return msg
                    End If
                End If

            End If
        Next tablename

        '
        ' 2) Update FIBUKTO in der Tabelle Stamm
        '
        Dim selection As String = "('K', "
        ' Only Stamm rows of these TYP codes get their FIBUKTO moved to the new ID; rows of other
        ' types keep pointing at the old one.
        selection = selection & "'Z', "
        selection = selection & "'F', "
        selection = selection & "'G', "
        selection = selection & "'E', "
        selection = selection & "'N', "
        selection = selection & "'D', "
        selection = selection & "'Y')"
        '
        hkto = "UPDATE Stamm"
        hkto = hkto & " SET FIBUKTO='" & SqlText(strID_New) & "'"
        hkto = hkto & " WHERE FIBUKTO='" & SqlText(strID_Old) & "'"
        hkto = hkto & " AND TYP IN " & selection
        '
        result = ExecuteSqlCommand(hkto, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            msg(0) = "Rename: FIBUKTO konnte in der Tabelle Stamm nicht aktualisiert werden."
            msg(1) = result.ErrorMessage
            Return msg
        End If

        '
        ' 3) Update GRUPPE3 in der Tabelle Stamm
        '
        hkto = "UPDATE Stamm"
        hkto = hkto & " SET GRUPPE3='" & SqlText(strID_New) & "'"
        hkto = hkto & " WHERE GRUPPE3='" & SqlText(strID_Old) & "'"
        ' GRUPPE3 is rewritten only on type K rows; on other types the same column is left as it
        ' is.
        hkto = hkto & " AND TYP='K'"
        '
        result = ExecuteSqlCommand(hkto, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            msg(0) = "Rename: GRUPPE3 konnte in der Tabelle Stamm nicht aktualisiert werden."
            msg(1) = result.ErrorMessage
            Return msg
        End If

        '
        ' 4) Update KONTO in der Tabelle InventarKlasse
        '
        If DbTableExists("InventarKlasse", connectString, pt, "LC") Then

            ' InventarKlasse carries four account columns, each updated by its own statement; for
            ' i = 2 the text reads Set KONTO2='new' Where KONTO2='old'.
            For i As Integer = 1 To 4
                hkto = "Update InventarKlasse"
                hkto &= " Set KONTO" & i.ToString & "='" & SqlText(strID_New) & "'"
                hkto &= " Where KONTO" & i.ToString & "='" & SqlText(strID_Old) & "'"
                '
                result = ExecuteSqlCommand(hkto, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    msg(0) = "Rename: KONTO " & i.ToString & " konnte in der Tabelle InventarKlasse nicht aktualisiert werden."
                    msg(1) = result.ErrorMessage
                    Return msg
                End If
            Next
            ' Ende Update Konto
        End If

        '
        ' 5) Update ID in der Tabelle Stamm
        '
        If bNewExists And istUmteilungHRM2 Then
            'wenn die Identifikation schon existiert, Beendigung und keine Aktionen
            Return msg
        End If

        ' Runs last, so a failure in any earlier step returns before it and the account row still
        ' has its old ID; TYP 'Y' limits the change to the account row.
        hkto = "UPDATE Stamm"
        hkto = hkto & " SET ID='" & SqlText(strID_New) & "'"
        hkto = hkto & " WHERE ID='" & SqlText(strID_Old) & "'"
        hkto = hkto & " AND TYP='Y'"
        '
        result = ExecuteSqlCommand(hkto, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            msg(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
            msg(1) = result.ErrorMessage
            Return msg
        End If

        Return msg
    End Function


#End Region

#Region "Referenz Items"
    ''' <summary>
    ''' Returns True at the first existing shared table holding a row for kontoID in KONTO, or in
    ''' HKTO for the tables of HatHKonto, whose LC is not 'J'. The decision rests on the length of
    ''' the returned LC text, so a matching row counts only when its LC is non-empty.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal kontoID As String, _
                                                ByVal connectString As String) As Boolean

        'Für die Fiktion Konto als Fremdschlüssel und als primäres Schlüsselfeld,
        'müssen die Referenzen der Dependants (Great Granddaughters) geprüft werden.

        Dim sql As String

        For Each tablename As String In SharedTables()
            Dim obj As String
            If DbTableExists(tablename, connectString, pt, "LC") Then
                '
                sql = "SELECT LC From " & tablename
                sql = sql & " WHERE KONTO='" & SqlText(kontoID) & "'"
                sql &= " And LC<>'J'"
                obj = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                If obj.Length <> 0 Then Return True

                If HatHKonto(tablename) Then 'HKTO segment funktioniert nur auf den vier Mehrzweck Tabellen
                    '
                    ' wenn der HKTO Key auch vorliegt.
                    '
                    sql = "SELECT LC From " & tablename
                    sql = sql & " WHERE HKTO='" & SqlText(kontoID) & "'"
                    sql &= " And LC<>'J'"
                    obj = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
                    If obj.Length <> 0 Then Return True
                End If

            End If
        Next tablename
        Return False

    End Function

    ''' <summary>
    ''' Names the tables carrying an HKTO column beside KONTO; Delete, Rename and HasReferenzItems
    ''' run their HKTO statements only for these four.
    ''' </summary>
    Private Shared Function HatHKonto(ByVal table As String) As Boolean
        If table = "Buchung" Or _
                 table = "FibuBuchung" Or _
                 table = "InventarBuch" Or _
                 table = "ProjBuchung" Then

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ten tables whose KONTO column refers to an account, built as a fresh array on each access.
    ''' Adding a table here extends Delete, Rename and HasReferenzItems at once; if it also has an
    ''' HKTO column it must be named in HatHKonto as well.
    ''' </summary>
    Private Shared ReadOnly Property SharedTables() As String()
        Get
            Dim l(9) As String

            l(0) = "Buchung"
            l(1) = "FibuBuchung"
            l(2) = "Adresse"
            l(3) = "GebPlanung"
            l(4) = "FibuBudget"
            l(5) = "ProjBuchung"
            l(6) = "Inventar"
            l(7) = "InventarBuch"
            l(8) = "InventarHist"
            l(9) = "sh_FibuImport"

            SharedTables = l
        End Get
    End Property
#End Region

End Class
End Namespace
