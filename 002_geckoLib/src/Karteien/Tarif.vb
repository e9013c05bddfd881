' Reads, writes, renames and deletes tariff rows in the Stamm table. A row is keyed by TYP and ID,
' and for TYP "E" also by BEREICH. The shared properties and GetItem, GetItems and GetPositionen
' build SELECT strings, pass every literal through SqlText, send them to the Db layer, and return
' the rows as Item objects, DataTables or ArrayLists of myItems. An Item is filled from a DataRow
' or set by hand; Save then normalizes its fields and edits or adds the row, depending on whether
' the key already exists. Delete first asks HasReferenzItems for references, and Rename moves the
' references before renaming the Stamm row; both report errors as German message strings, with ""
' meaning success.
Namespace Karteien
    Public Class Tarif
        ''' <summary>
        ''' Quoted, comma-separated and bracketed, so the constant can go straight into an SQL IN
        ''' clause.
        ''' </summary>
        Public Const inRangeTarif As String = "('E','N','G','D')" ' 'E'xtern oder E,N,G,D

#Region "Properties"
        ''' <summary>
        ''' Passes an empty extra WHERE clause to Basis.IsExisting. Rename calls this with the new
        ''' ID to refuse a rename onto an existing tariff.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal tarifTYP As String, ByVal strBereichID As String, ByVal connectString As String) As Boolean
            Get
                Dim strWhere As String = ""
                Return Basis.IsExisting(Basis.typeOfKartei.Stamm, strID, strWhere, connectString, tarifTYP, strBereichID)
            End Get
        End Property

        ''' <summary>
        ''' Joins Stamm to MyInternCode through the WHERE clause, which acts as an inner join, to
        ''' get the unit's display name as Name_ME. GetTarifDescription then formats that row. The
        ''' result is "" unless exactly one row matches. A unit code with no 'ME' entry in
        ''' MyInternCode drops the row, so the result is "" for it too.
        ''' </summary>
        Public Shared ReadOnly Property Description(ByVal strID As String, ByVal tarifTYP As String, ByVal strBereichID As String, ByVal connectString As String) As String
            Get
                Dim out As String

                Dim dr As System.Data.DataRow
                Dim dtTable As System.Data.DataTable
                Dim strSelect As String

                out = ""
                strSelect = "SELECT Stamm.VCODE, Stamm.VSATZ, Stamm.ME, Stamm.BASIS, "
                strSelect &= "Stamm.FIBUKTO, MyInternCode.BEZ As Name_ME"
                strSelect &= " FROM Stamm, MyInternCode"
                strSelect &= " WHERE (Stamm.ME=MyInternCode.ID)"
                strSelect &= " And MyInternCode.GRUPPE='ME'"
                strSelect &= " And Stamm.TYP='" & SqlText(tarifTYP) & "'"
                strSelect &= " And Stamm.ID='" & SqlText(strID) & "'"
                ' An empty area means no BEREICH filter. If the same ID exists in two areas, two
                ' rows come back and the Count = 1 test below returns "".
                If strBereichID.Length <> 0 Then strSelect &= " And Stamm.BEREICH='" & SqlText(strBereichID) & "'"

                ' A Nothing result from the Db layer is treated the same as no match.
                dtTable = gecko.lib.Data.Db.GetDataTable(strSelect, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dtTable IsNot Nothing AndAlso dtTable.Rows.Count = 1 Then
                    dr = dtTable.Rows(0)
                    out = GetTarifDescription(dr)
                End If

                Return out
            End Get
        End Property

        Public Shared ReadOnly Property Bezeichnung(ByVal strID As String, ByVal tarifTYP As String, ByVal strBereichID As String, ByVal connectString As String) As String
            Get
                Return GetValue("BEZ", strID, tarifTYP, strBereichID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property TaxID(ByVal strID As String, ByVal tarifTYP As String, ByVal strBereichID As String, ByVal connectString As String) As String
            Get
                Return GetValue("TAXID", strID, tarifTYP, strBereichID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' The reference service type is stored in column GRUPPE1, the same column
        ''' Item.RefLeistungsart is loaded from.
        ''' </summary>
        Public Shared ReadOnly Property RefLeistungsart(ByVal strID As String, ByVal tarifTYP As String, ByVal strBereichID As String, ByVal connectString As String) As String
            Get
                Return GetValue("GRUPPE1", strID, tarifTYP, strBereichID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' Shared helper for the single-column properties above. It reads the named column from the
        ''' Stamm kartei through Basis.GetValue, adds no extra WHERE condition and returns the value
        ''' unchanged.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal tarifTYP As String, ByVal bereichID As String, ByVal connectString As String) As String
            Dim out As String
            Dim strWhereExtended As String

            out = ""
            strWhereExtended = ""
            out = gecko.lib.Karteien.Basis.GetValue(Basis.typeOfKartei.Stamm, strColumnBEZ, strID, strWhereExtended, connectString, tarifTYP, bereichID)
            Return out
        End Function
#End Region

#Region "Methods"
        ''' <summary>
        ''' In-memory copy of one Stamm row, either loaded through the Friend constructor or built
        ''' empty and filled through the properties before Save. String fields start as "", VART as
        ''' "V" and BASIS as "E". A fresh Item is therefore an individual-service tariff that
        ''' GetTarifDescription would label Verrechenbar.
        ''' </summary>
        Public Class Item
            Private _typ As String = String.Empty
            Private _id As String = String.Empty
            Private _bereich As String = String.Empty
            Private _bez As String = String.Empty
            Private _gültigVon As String = String.Empty
            Private _gültigBis As String = String.Empty
            Private _fibukto As String = String.Empty
            Private _verrechnung As String = "V"
            Private _basis As String = "E"
            Private _vsatz As Decimal = 0D
            Private _mengenEinheit As String = String.Empty
            Private _refKostenart As String = String.Empty
            Private _kostenGruppe As String = String.Empty
            Private _taxID As String = String.Empty
            ''' <summary>
            ''' These two fields have no initializer, so they stay Nothing on a new Item until
            ''' CollectData runs. Save does not write them back.
            ''' </summary>
            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property TYP() As String
                Get
                    Return _typ
                End Get
                Set(ByVal value As String)
                    _typ = value
                End Set
            End Property

            Public Property ID() As String
                Get
                    Return _id
                End Get
                Set(ByVal value As String)
                    _id = value
                End Set
            End Property

            Public Property BEZ() As String
                Get
                    Return _bez
                End Get
                Set(ByVal value As String)
                    _bez = value
                End Set
            End Property

            Public Property BEREICH() As String
                Get
                    Return _bereich
                End Get
                Set(ByVal value As String)
                    _bereich = value
                End Set
            End Property

            ''' <summary>
            ''' A value that Check.IsDate accepts is rewritten as a dd.MM.yyyy string. Anything
            ''' else, including "", is stored as "-". CollectData skips this setter and keeps the
            ''' column text as returned.
            ''' </summary>
            Public Property GültigVon() As String
                Get
                    Return _gültigVon
                End Get
                Set(ByVal value As String)
                    If Runtime.Check.IsDate(value) Then
                        _gültigVon = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                    Else
                        _gültigVon = "-"
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Same normalization as GültigVon: accepted dates become dd.MM.yyyy and everything
            ''' else becomes "-".
            ''' </summary>
            Public Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal value As String)
                    If Runtime.Check.IsDate(value) Then
                        _gültigBis = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                    Else
                        _gültigBis = "-"
                    End If
                End Set
            End Property

            Public Property FIBUKTO() As String
                Get
                    Return _fibukto
                End Get
                Set(ByVal value As String)
                    _fibukto = value
                End Set
            End Property

            ''' <summary>
            ''' Backed by _verrechnung and the VCODE column. Save keeps only the first character,
            ''' and GetTarifDescription recognizes only "V" and "I".
            ''' </summary>
            Public Property VART() As String
                Get
                    Return _verrechnung
                End Get
                Set(ByVal value As String)
                    _verrechnung = value
                End Set
            End Property

            ''' <summary>
            ''' Set as given, but Save upper-cases it and maps any value other than P, R, E or L to
            ''' P.
            ''' </summary>
            Public Property BASIS() As String
                Get
                    Return _basis
                End Get
                Set(ByVal value As String)
                    _basis = value
                End Set
            End Property

            ''' <summary>
            ''' Maps to column ME. Whether it is needed depends on BASIS when Save runs.
            ''' </summary>
            Public Property EINHEIT() As String
                'Mengeneinheit
                Get
                    Return _mengenEinheit
                End Get
                Set(ByVal value As String)
                    _mengenEinheit = value
                End Set
            End Property

            ''' <summary>
            ''' The getter formats with a group separator and two decimals, e.g. 1234.5 gives
            ''' "1,234.50" under a culture using comma grouping. Non-numeric input in the setter
            ''' stores 0. The value is held as a Decimal.
            ''' </summary>
            Public Property VSATZ() As String
                Get
                    Return _vsatz.ToString("#,##0.00")
                End Get
                Set(ByVal value As String)
                    ' Convert.ToDecimal parses using the current culture, as does the "#,##0.00"
                    ' formatting in the getter.
                    If Runtime.Check.IsNumeric(value) Then
                        _vsatz = Convert.ToDecimal(value)
                    Else
                        _vsatz = 0D
                    End If
                End Set
            End Property

            ''' <summary>
            ''' RefLeistungsart maps to column GRUPPE1, and RefKostengruppe below maps to GRUPPE2.
            ''' </summary>
            Public Property RefLeistungsart() As String
                Get
                    Return _refKostenart
                End Get
                Set(ByVal value As String)
                    _refKostenart = value
                End Set
            End Property

            Public Property RefKostengruppe() As String
                Get
                    Return _kostenGruppe
                End Get
                Set(ByVal value As String)
                    _kostenGruppe = value
                End Set
            End Property

            Public Property TaxID() As String
                Get
                    Return _taxID
                End Get
                Set(ByVal value As String)
                    _taxID = value
                End Set
            End Property

            Public Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
                Set(ByVal value As String)
                    _mutiertAm = value
                End Set
            End Property

            Public Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
                Set(ByVal value As String)
                    _mutiertDurch = value
                End Set
            End Property

            ''' <summary>
            ''' Leaves all the field defaults in place, for creating a new tariff to Save.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <summary>
            ''' Used by Items.Read to wrap each fetched row.
            ''' </summary>
            Friend Sub New(ByVal dr As System.Data.DataRow)
                CollectData(dr)
            End Sub

            ''' <summary>
            ''' Reads each column through Check.IsVar. The row must therefore contain every named
            ''' column, from TYP to BENUTZER, or DataRow.Item throws. Items.Read uses SELECT *,
            ''' which meets this. The date columns bypass the GültigVon and GültigBis setters and
            ''' are stored as returned.
            ''' </summary>
            Private Sub CollectData(ByVal dr As System.Data.DataRow)
                Dim strSource As String

                _typ = Runtime.Check.IsVar(dr.Item("TYP"))
                _id = Runtime.Check.IsVar(dr.Item("ID"))
                _bez = Runtime.Check.IsVar(dr.Item("BEZ"))
                _gültigVon = Runtime.Check.IsVar(dr.Item("GULTIGVON"))
                _gültigBis = Runtime.Check.IsVar(dr.Item("GULTIGBIS"))
                _fibukto = Runtime.Check.IsVar(dr.Item("FIBUKTO"))
                ' VCODE and BASIS are upper-cased on load, so the comparisons against "V", "E" and
                ' so on work regardless of stored case.
                _verrechnung = (Runtime.Check.IsVar(dr.Item("VCODE"))).ToUpper
                _basis = (Runtime.Check.IsVar(dr.Item("BASIS"))).ToUpper

                ' VSATZ is read as text first. A value that is not numeric leaves _vsatz at its
                ' default of 0, and CType converts with the current culture.
                strSource = Runtime.Check.IsVar(dr.Item("VSATZ"))
                If Runtime.Check.IsNumeric(strSource) Then
                    _vsatz = CType(strSource, Decimal)
                End If

                _mengenEinheit = Runtime.Check.IsVar(dr.Item("ME"))
                _refKostenart = Runtime.Check.IsVar(dr.Item("GRUPPE1"))
                _kostenGruppe = Runtime.Check.IsVar(dr.Item("GRUPPE2"))
                _taxID = Runtime.Check.IsVar(dr.Item("TAXID"))
                _bereich = Runtime.Check.IsVar(dr.Item("BEREICH"))
                _mutiertAm = Runtime.Check.IsVar(dr.Item("MDATUM"))
                _mutiertDurch = Runtime.Check.IsVar(dr.Item("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Validates the fields and fills defaults in place, so the Item's own fields change
            ''' even if a later check returns an error. It then builds parallel key and data arrays,
            ''' and RecIsAdded decides between RecEdit and RecAdd. Early validation failures return
            ''' a German message without touching the database. Otherwise the Db layer's result
            ''' string is returned.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                Dim out As String

                Dim strTabelleName As String = "Stamm"

                Dim strColNames_Key() As String
                Dim strColNames_Data() As String
                Dim strValues_Key() As String
                Dim strValues_Data() As String

                ' TYP and ID are the mandatory key parts. Missing either one returns before any
                ' other field is altered.
                If _typ.Length = 0 Then Return "TYP nicht definiert"
                If _id.Length = 0 Then Return "ID nicht definiert"

                If _typ = "E" Then 'Tarif E(xtern) wird definiert pro BEREICH
                    If _bereich.Length = 0 Then Return "BEREICH nicht definiert"
                Else
                    ' Tariffs that are not "E" do not use BEREICH in their key, so an empty area
                    ' is stored as the placeholder "-".
                    If _bereich.Length = 0 Then _bereich = "-"
                End If

                ' An empty description falls back to the ID. A 60-character description keeps only
                ' its first 50 characters.
                If _bez.Length = 0 Then _bez = _id
                If _bez.Length > 50 Then _bez = _bez.Substring(0, 50)
                ' Empty optional fields are written as "-", so no empty strings reach these
                ' columns.
                If _gültigVon.Length = 0 Then _gültigVon = "-"
                If _gültigBis.Length = 0 Then _gültigBis = "-"
                If _fibukto.Length = 0 Then _fibukto = "-"
                If _refKostenart.Length = 0 Then _refKostenart = "-"
                If _kostenGruppe.Length = 0 Then _kostenGruppe = "-"
                If _taxID.Length = 0 Then _taxID = "-"

                ' VCODE is stored as a single character: "" becomes "-" and "Vx" becomes "V".
                If _verrechnung.Length = 0 Then
                    _verrechnung = "-"
                ElseIf _verrechnung.Length > 1 Then
                    _verrechnung = _verrechnung.Substring(0, 1)
                End If

                ' The value is upper-cased first, so "l" is treated as L. P or R (flat rate or
                ' discount) make the unit optional, with "-" as default. E requires a unit and
                ' returns an error after the earlier defaults have already been applied. L forces
                ' the unit to "Std". Any other value, including "", is saved as P with unit "-",
                ' which replaces any unit that was entered.
                _basis = _basis.ToUpper
                If _basis = "P" Or _basis = "R" Then   'Pauschal, Rabatt
                    If _mengenEinheit.Length = 0 Then _mengenEinheit = "-"
                ElseIf _basis = "E" Then 'Einzelleistung
                    If _mengenEinheit.Length = 0 Then Return "ME nicht definiert."
                ElseIf _basis = "L" Then 'Lohn pro Std.
                    _mengenEinheit = "Std"
                Else
                    _basis = "P"
                    _mengenEinheit = "-"
                End If

                '-------------------------------------------------------------------------------------------
                '*** Key ***
                ReDim strColNames_Key(1)
                ' The default key is TYP plus ID, which covers every type except "E".
                ReDim strValues_Key(1)

                strColNames_Key(0) = "TYP"
                strColNames_Key(1) = "ID"

                strValues_Key(0) = _typ
                strValues_Key(1) = _id

                If _typ = "E" Then 'Tarif E(xtern) wird definiert pro BEREICH
                    ' ReDim without Preserve clears the arrays, so all three key slots are filled
                    ' again here. For E, the key becomes TYP, ID and BEREICH, so the same ID can
                    ' exist once per area.
                    ReDim strColNames_Key(2)
                    ReDim strValues_Key(2)

                    strColNames_Key(0) = "TYP"
                    strColNames_Key(1) = "ID"
                    strColNames_Key(2) = "BEREICH"

                    strValues_Key(0) = _typ
                    strValues_Key(1) = _id
                    strValues_Key(2) = _bereich
                End If
                '*** Ende Key ***

                '*** Data ***
                ReDim strColNames_Data(13)
                ' Fourteen columns, indexes 0 to 13, parallel to strColNames_Data, so each name
                ' and its value must stay at the same index. MDATUM and BENUTZER are not listed
                ' here; benutzerID goes to the Db layer as its own argument.
                ReDim strValues_Data(13)

                strColNames_Data(0) = "TYP"
                strColNames_Data(1) = "ID"
                strColNames_Data(2) = "BEZ"
                strColNames_Data(3) = "GULTIGVON"
                strColNames_Data(4) = "GULTIGBIS"
                strColNames_Data(5) = "FIBUKTO"
                strColNames_Data(6) = "VCODE"
                strColNames_Data(7) = "BASIS"
                strColNames_Data(8) = "ME"
                strColNames_Data(9) = "VSATZ"
                strColNames_Data(10) = "GRUPPE1"
                strColNames_Data(11) = "GRUPPE2"
                strColNames_Data(12) = "TAXID"
                strColNames_Data(13) = "BEREICH"

                strValues_Data(0) = _typ
                strValues_Data(1) = _id
                strValues_Data(2) = _bez
                strValues_Data(3) = _gültigVon
                strValues_Data(4) = _gültigBis
                strValues_Data(5) = _fibukto
                strValues_Data(6) = _verrechnung
                strValues_Data(7) = _basis
                strValues_Data(8) = _mengenEinheit
                ' Decimal.ToString uses the current culture's decimal separator, so 12.5 is
                ' written as "12.5" or "12,5" depending on the culture.
                strValues_Data(9) = _vsatz.ToString
                strValues_Data(10) = _refKostenart
                strValues_Data(11) = _kostenGruppe
                strValues_Data(12) = _taxID
                strValues_Data(13) = _bereich
                '*** Ende Data ***

                out = ""
                ' The existence check uses the same key arrays as RecEdit, so an E tariff with an
                ' existing ID in a different area is added as a new row.
                If gecko.lib.Data.Db.RecIsAdded(strTabelleName, strColNames_Key, strValues_Key, connectString, Nothing) Then
                    out = gecko.lib.Data.Db.RecEdit(strTabelleName, strColNames_Data, strValues_Data, strColNames_Key, strValues_Key, benutzerID, connectString, False)
                Else
                    out = gecko.lib.Data.Db.RecAdd(strTabelleName, strColNames_Data, strValues_Data, benutzerID, connectString, False)
                End If

                Return out
            End Function
        End Class

        ''' <summary>
        ''' Holds the Items of one TYP, filled by Read. GetItem uses it for single-row lookups.
        ''' </summary>
        Public Class Items
            Private _typ As String
            Private _items As New ItemsCollection

            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal value As ItemsCollection)
                    _items = value
                End Set
            End Property

            Public Sub New(ByVal tableTyp As String)
                ' The type is upper-cased once here, so Items("e") reads the E rows.
                _typ = tableTyp.ToUpper
            End Sub

            ''' <summary>
            ''' Appends to List without clearing it, so a second Read adds more items.
            ''' filterExpression and sortExpression are inserted as raw SQL, so callers must quote
            ''' their own literals, as GetItem does with SqlText.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                Dim dt As System.Data.DataTable
                Dim dr As System.Data.DataRow
                Dim strSqlCmd As String
                Dim newItem As Item

                strSqlCmd = "Select * From Stamm"
                strSqlCmd &= " Where TYP='" & SqlText(_typ) & "'"
                If filterExpression.Length <> 0 Then strSqlCmd &= " And " & filterExpression
                If sortExpression.Length <> 0 Then strSqlCmd &= " Order By " & sortExpression
                dt = gecko.lib.Data.Db.GetDataTable(strSqlCmd, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

                If dt IsNot Nothing Then
                    For Each dr In dt.Rows
                        newItem = New Item(dr)
                        List.Add(newItem)
                    Next
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Typed wrapper over CollectionBase. Add is Friend, so only this assembly fills the list
        ''' through Items.Read, while the indexer setter is public.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Public Default Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List(index), Item)
                End Get
                Set(ByVal value As Item)
                    List(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return List.Add(value)
            End Function
        End Class

        ''' <summary>
        ''' Doubles single quotes for use inside '...' literals: A'B becomes A''B, and Nothing
        ''' becomes "". Every value concatenated into SQL in this class goes through it, except the
        ''' raw filter and sort expressions passed to Items.Read.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Filters by ID and, if given, by area, then reads through Items, which upper-cases the
        ''' type. It returns Nothing when no row matches or more than one does, for example a non-E
        ''' ID found in two areas when bereichID is "".
        ''' </summary>
        Public Shared Function GetItem(ByVal tarifTYP As String, ByVal tarifID As String, ByVal bereichID As String, ByVal connectString As String) As Item
            Dim strWhere As String

            strWhere = "Stamm.ID='" & SqlText(tarifID) & "'"
            If bereichID.Length <> 0 Then strWhere &= " And Stamm.BEREICH='" & SqlText(bereichID) & "'"

            Dim kto As New Items(tarifTYP)
            kto.Read(strWhere, "", connectString)
            If kto IsNot Nothing AndAlso kto.List.Count = 1 Then Return kto.List(0)

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the listed columns for one type, sorted by ID, without rows whose LC is 'J'.
        ''' When OnlyAktive is set, rows that fail Check.RecIsGültig are marked deleted, and
        ''' AcceptChanges then removes them from the returned table.
        ''' </summary>
        Public Shared Function GetItems(ByVal tarifTYP As String, ByVal bereichID As String, ByVal OnlyAktive As Boolean, ByVal connectString As String) As System.Data.DataTable
            Dim out As System.Data.DataTable

            Dim strSelect As String

            strSelect = "Select ID, BEZ, BASIS, VSATZ, ME, MDATUM, BENUTZER, GULTIGVON, GULTIGBIS"
            strSelect &= " From Stamm"
            strSelect &= " Where TYP='" & SqlText(tarifTYP) & "'"
            If bereichID.Length <> 0 Then strSelect &= " And BEREICH='" & SqlText(bereichID) & "'"
            strSelect &= " And LC<>'J'"
            strSelect &= " Order By ID"

            out = gecko.lib.Data.Db.GetDataTable(strSelect, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            If out IsNot Nothing And OnlyAktive Then
                Dim myDR As System.Data.DataRow

                For Each myDR In out.Rows
                    If Not Runtime.Check.RecIsGültig(myDR, True, String.Empty) Then myDR.Delete()
                Next
                out.AcceptChanges()
            End If

            Return out
        End Function

        ''' <summary>
        ''' Builds a pick list of myItems with the ID as key and BEZ as text. It follows the same
        ''' filter and order as the DataTable overload, and checkGültig applies the same RecIsGültig
        ''' test row by row.
        ''' </summary>
        Public Shared Function GetItems(ByVal tarifTYP As String, ByVal bereichID As String, ByVal includeEmptyAuswahl As Boolean, ByVal checkGültig As Boolean, ByVal connectString As String) As System.Collections.ArrayList
            Dim out As New System.Collections.ArrayList

            ' The optional first entry has an empty key and the text "...", so a list can show "no
            ' selection".
            If includeEmptyAuswahl Then out.Add(New gecko.lib.Runtime.myItems("", "...", ""))

            Dim strSelect As String
            strSelect = "Select ID, BEZ, GULTIGVON, GULTIGBIS"
            strSelect &= " From Stamm"
            strSelect &= " Where TYP='" & SqlText(tarifTYP) & "'"
            If bereichID.Length <> 0 Then strSelect &= " And BEREICH='" & SqlText(bereichID) & "'"
            strSelect &= " And LC<>'J'"
            strSelect &= " Order By ID"

            Dim dt As System.Data.DataTable
            dt = gecko.lib.Data.Db.GetDataTable(strSelect, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            If dt IsNot Nothing Then
                Dim blnAdd As Boolean = False
                Dim dr As System.Data.DataRow
                Dim strTemp As String

                Dim strID As String

                For Each dr In dt.Rows
                    blnAdd = True

                    If checkGültig Then blnAdd = Runtime.Check.RecIsGültig(dr, True, String.Empty)

                    If blnAdd Then
                        strID = Runtime.Check.IsVar(dr.Item("ID"))
                        strTemp = Runtime.Check.IsVar(dr.Item("BEZ"))

                        out.Add(New Runtime.myItems(strID, strTemp, ""))
                    End If
                Next
            End If

            Return out
        End Function

        ''' <summary>
        ''' Lists only TYP 'D' tariffs that are not LC='J', with display text "BEZ: description".
        ''' The LEFT JOIN keeps rows whose unit has no 'ME' entry in MyInternCode, unlike the inner
        ''' join in Description. Example: BEZ "Beamer", BASIS E, VSATZ read as 50, Name_ME "Tag",
        ''' VCODE V and FIBUKTO 3400 gives "Beamer: 50 CHF pro Tag (Verrechenbar auf 3400)".
        ''' </summary>
        Public Shared Function GetPositionen(ByVal includeEmptyAuswahl As Boolean, ByVal checkGültig As Boolean, ByVal connectString As String) As System.Collections.ArrayList
            Dim out As New System.Collections.ArrayList

            If includeEmptyAuswahl Then out.Add(New gecko.lib.Runtime.myItems("", "...", ""))

            Dim strSelect As String
            strSelect = "SELECT Stamm.ID"
            strSelect &= ", Stamm.BEZ"
            strSelect &= ", Stamm.GULTIGVON"
            strSelect &= ", Stamm.GULTIGBIS"
            strSelect &= ", Stamm.VCODE"
            strSelect &= ", Stamm.VSATZ"
            strSelect &= ", Stamm.ME"
            strSelect &= ", Stamm.BASIS"
            strSelect &= ", Stamm.FIBUKTO"
            strSelect &= ", MyInternCode.BEZ AS Name_ME"
            strSelect &= " FROM Stamm"

            strSelect &= " LEFT JOIN MyInternCode ON Stamm.ME=MyInternCode.ID"
            strSelect &= " And MyInternCode.GRUPPE='ME'"

            strSelect &= " WHERE Stamm.TYP='D'"
            strSelect &= " AND Stamm.LC<>'J'"
            strSelect &= " Order By Stamm.ID"

            Dim dt As System.Data.DataTable
            dt = gecko.lib.Data.Db.GetDataTable(strSelect, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            If dt IsNot Nothing Then
                Dim blnAdd As Boolean = False
                Dim dr As System.Data.DataRow
                Dim strTemp As String
                Dim strDescr As String

                Dim strID As String

                For Each dr In dt.Rows
                    blnAdd = True

                    If checkGültig Then blnAdd = Runtime.Check.RecIsGültig(dr, True, String.Empty)

                    If blnAdd Then
                        strID = Runtime.Check.IsVar(dr.Item("ID"))
                        strTemp = Runtime.Check.IsVar(dr.Item("BEZ"))
                        strDescr = GetTarifDescription(dr)

                        If strDescr.Length <> 0 Then strTemp &= ": " & strDescr

                        out.Add(New Runtime.myItems(strID, strTemp, ""))
                    End If
                Next
            End If

            Return out
        End Function

        Private Shared Function GetTarifDescription(ByVal dr As System.Data.DataRow) As String
            Dim sourceVCODE As String
            Dim sourceBASIS As String
            Dim sourceFIBUKTO As String
            Dim sourceME As String

            Dim out As String

            out = ""

            sourceBASIS = Runtime.Check.IsVar(dr.Item("BASIS"))
            sourceVCODE = Runtime.Check.IsVar(dr.Item("VCODE"))
            sourceFIBUKTO = Runtime.Check.IsVar(dr.Item("FIBUKTO"))

            sourceME = ""

            ' Only E reads Name_ME. The rate text is whatever Check.IsVar returns for VSATZ,
            ' without the "#,##0.00" formatting Item uses.
            If sourceBASIS = "E" Then
                sourceME = Runtime.Check.IsVar(dr.Item("VSATZ")) & " CHF pro " & Runtime.Check.IsVar(dr.Item("Name_ME"))
            ElseIf sourceBASIS = "L" Then
                sourceME = Runtime.Check.IsVar(dr.Item("VSATZ")) & " CHF pro Std."
            Else     'P=Pauschale, R=Rabatt
                ' Reached for P, R and any other BASIS value, including "" or lowercase letters.
                sourceME = "Pauschal: " & Runtime.Check.IsVar(dr.Item("VSATZ"))
            End If

            out = sourceME

            ' A VCODE other than "V" or "I", such as Save's placeholder "-", adds no suffix.
            ' FIBUKTO "-" is not empty, so it shows as "auf -".
            If sourceVCODE = "V" Then
                out &= " (Verrechenbar"
                If sourceFIBUKTO.Length <> 0 Then out &= (" auf " & sourceFIBUKTO)
                out &= ")"
            ElseIf sourceVCODE = "I" Then
                out &= " (Nicht verrechenbar"
                If sourceFIBUKTO.Length <> 0 Then out &= (" auf " & sourceFIBUKTO)
                out &= ")"
            End If

            Return out
        End Function

        ''' <summary>
        ''' Returns a two-element array: index 0 holds the message for the user and index 1 the Db
        ''' layer's error text. Both are "" on success. The checks match Save's key rules, and a
        ''' tariff that is still referenced is refused before any delete.
        ''' </summary>
        Public Shared Function Delete(ByVal tarifTYP As String, ByVal pIdent As String, ByVal pBereichID As String, ByVal connectString As String) As String()
            Dim out(1) As String
            Dim strErr As String

            Dim pKeyColName() As String
            Dim pKeyColValue() As String

            out(0) = ""
            out(1) = ""

            If tarifTYP.Length = 0 Then
                out(0) = "TYP Tarif nicht definiert."
                Return out
            End If

            If pIdent.Length = 0 Then
                out(0) = "ID Tarif nicht definiert."
                Return out
            End If

            If tarifTYP = "E" Then 'Tarif Extern wird definiert pro BEREICH
                If pBereichID.Length = 0 Then
                    out(0) = "BEREICH Tarif nicht definiert."
                    Return out
                End If
            End If

            ' For non-E types pBereichID is ignored both here and in the delete key below.
            If HasReferenzItems(tarifTYP, pIdent, pBereichID, connectString) Then
                out(0) = "Bei Tarifposition " & pIdent & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Else
                ReDim pKeyColName(1)
                ReDim pKeyColValue(1)

                pKeyColName(0) = "TYP"
                pKeyColName(1) = "ID"
                pKeyColValue(0) = tarifTYP
                pKeyColValue(1) = pIdent

                ' The key shape matches Save, so deleting an E tariff removes only the row of the
                ' given area.
                If tarifTYP = "E" Then
                    ReDim pKeyColName(2)
                    ReDim pKeyColValue(2)

                    pKeyColName(0) = "TYP"
                    pKeyColName(1) = "ID"
                    pKeyColName(2) = "BEREICH"
                    pKeyColValue(0) = tarifTYP
                    pKeyColValue(1) = pIdent
                    pKeyColValue(2) = pBereichID
                End If

                ' RecDel reports failure as a non-empty string, which is passed on in out(1)
                ' alongside the German message.
                strErr = gecko.lib.Data.Db.RecDel("Stamm", pKeyColName, pKeyColValue, connectString)
                If strErr.Length <> 0 Then
                    out(0) = pIdent & " konnte in der Datenbank nicht gelöscht werden."
                    out(1) = strErr
                End If
            End If

            Return out
        End Function

        ''' <summary>
        ''' Looks for rows with LC other than 'J' that point to the tariff. Faktura and Buchung are
        ''' checked only if they exist in the database, by KONTO, TYP and, for E, BEREICH. D tariffs
        ''' are also checked in Raum, RaumMaterial and RaumBelegt. The search stops at the first
        ''' hit, and a Nothing result from LoadDataArray counts as no reference.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal strTyp As String, ByVal strID As String, ByVal strBereichID As String, ByVal connectString As String) As Boolean
            Dim out As Boolean

            Dim strFiBuTables() As String
            Dim strTabelle As String
            Dim nx As Integer

            Dim strSQL As String
            Dim arrListe As System.Collections.ArrayList

            out = False

            '*** Finanzbuchhaltung ***
            strFiBuTables = New String() {"Faktura", "Buchung"}
            For nx = 0 To strFiBuTables.Length - 1
                strTabelle = strFiBuTables(nx)
                If gecko.lib.Data.Db.TableExists(strTabelle, connectString, Nothing) Then
                    strSQL = "SELECT LC From " & strTabelle

                    strSQL &= " WHERE KONTO='" & SqlText(strID) & "'"
                    strSQL &= " AND TYP='" & SqlText(strTyp) & "'"
                    If strTyp = "E" Then strSQL &= " AND BEREICH='" & SqlText(strBereichID) & "'"
                    strSQL &= " AND LC<>'J'"

                    arrListe = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
                    If arrListe IsNot Nothing AndAlso arrListe.Count <> 0 Then
                        Return True
                    End If
                End If
            Next
            '*** Ende Finanzbuchhaltung ***

            '*** Leistungskatalog ***
            If strTyp = "D" Then
                strFiBuTables = New String() {"Raum", "RaumMaterial", "RaumBelegt"}
                For nx = 0 To strFiBuTables.Length - 1
                    strTabelle = strFiBuTables(nx)
                    If gecko.lib.Data.Db.TableExists(strTabelle, connectString, Nothing) Then
                        strSQL = "SELECT LC From " & strTabelle

                        ' In the room tables only TARIF_ID is compared, with no TYP or area
                        ' condition.
                        strSQL &= " WHERE TARIF_ID='" & SqlText(strID) & "'"
                        strSQL &= " AND LC<>'J'"

                        arrListe = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
                        If arrListe IsNot Nothing AndAlso arrListe.Count <> 0 Then
                            Return True
                        End If
                    End If
                Next
            End If
            '*** Ende Leistungskatalog ***

            Return out
        End Function

        ''' <summary>
        ''' Returns the same two-element message array as Delete. After validation it refuses a new
        ''' ID that already exists, then runs UPDATEs in this order: KONTO in Faktura and Buchung,
        ''' TARIF_ID in the room tables for D, then the Stamm row itself. It stops at the first
        ''' failing statement, and statements that already ran stay applied.
        ''' </summary>
        Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal strTarifTyp As String, ByVal strBereichID As String, ByVal connectString As String) As String()
            Dim out(1) As String

            Dim strError As String
            Dim strSQL As String

            Dim strFiBuTables() As String
            Dim strTabelle As String
            Dim nx As Integer

            Dim strLeistungTables() As String

#Region "Check Input"
            out(0) = ""
            out(1) = ""
            If strTarifTyp.Length = 0 Then
                out(0) = "TYP Tarif nicht definiert."
                Return out
            End If
            If strID_Old.Length = 0 Then
                out(0) = "ID Tarif  ALT nicht definiert."
                Return out
            End If
            If strID_New.Length = 0 Then
                out(0) = "ID Tarif NEU nicht definiert."
                Return out
            End If
            If strTarifTyp = "E" Then 'Externer Tarif wird pro Bereich definiert
                If strBereichID.Length = 0 Then
                    out(0) = "BEREICH Tarif nicht definiert."
                    Return out
                End If
            End If

            ' The same type and area are used, so an E tariff may take an ID that exists only in
            ' another area.
            If IsExisting(strID_New, strTarifTyp, strBereichID, connectString) Then
                out(0) = "Tarifposition " & strID_New & " besteht bereits."
                Return out
            End If
#End Region

#Region "*** Finanzbuchhaltung ***"
            strFiBuTables = New String() {"Faktura", "Buchung"}
            For nx = 0 To strFiBuTables.Length - 1
                strTabelle = strFiBuTables(nx)
                If gecko.lib.Data.Db.TableExists(strTabelle, connectString, Nothing) Then
                    ' Unlike HasReferenzItems, these UPDATEs do not skip LC='J' rows, so
                    ' soft-deleted references are renamed as well.
                    strSQL = "UPDATE " & strTabelle
                    strSQL &= " SET KONTO='" & SqlText(strID_New) & "'"

                    strSQL &= " WHERE KONTO='" & SqlText(strID_Old) & "'"
                    strSQL &= " AND TYP='" & SqlText(strTarifTyp) & "'"
                    If strTarifTyp = "E" Then
                        strSQL &= " AND BEREICH='" & SqlText(strBereichID) & "'"
                    End If
                    strError = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

                    If strError.Length <> 0 Then
                        out(0) = "Umteilen: KONTO konnte in der Tabelle " & strTabelle & " nicht aktualisiert werden."
                        out(1) = strError
                        Return out
                    End If
                End If
            Next
#End Region

#Region "*** Leistungskatalog ***"
            If strTarifTyp = "D" Then
                strLeistungTables = New String() {"Raum", "RaumMaterial", "RaumBelegt"}

                For nx = 0 To strLeistungTables.Length - 1
                    strTabelle = strLeistungTables(nx)
                    If gecko.lib.Data.Db.TableExists(strTabelle, connectString, Nothing) Then
                        ' Every row with the old TARIF_ID is updated, without any TYP or area
                        ' condition.
                        strSQL = "UPDATE " & strTabelle
                        strSQL &= " SET TARIF_ID='" & SqlText(strID_New) & "'"
                        strSQL &= " WHERE TARIF_ID='" & SqlText(strID_Old) & "'"

                        strError = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

                        If strError.Length <> 0 Then
                            out(0) = "Umteilen: TARIF_ID konnte in der Tabelle " & strTabelle & " nicht aktualisiert werden."
                            out(1) = strError
                            Return out
                        End If
                    End If
                Next
            End If
#End Region

#Region "*** Tabelle Stamm ***"
            ' Stamm is renamed last, after all the references have been moved to the new ID.
            strSQL = "UPDATE Stamm"
            strSQL &= " SET ID='" & SqlText(strID_New) & "'"

            strSQL &= " WHERE ID='" & SqlText(strID_Old) & "'"
            strSQL &= " AND TYP='" & SqlText(strTarifTyp) & "'"
            If strTarifTyp = "E" Then
                strSQL &= " AND BEREICH='" & SqlText(strBereichID) & "'"
            End If
            strError = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

            If strError.Length <> 0 Then
                out(0) = "Umteilen: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
                out(1) = strError
            End If
#End Region

            Return out
        End Function
#End Region

#Region "Structures"
        ''' <summary>
        ''' Column-name constants for the Stamm table; EINHEIT maps to column "ME". The private
        ''' Dummy field gives the Structure the instance member Visual Basic requires.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const TYP As String = "TYP"
            Public Const ID As String = "ID"
            Public Const BEREICH As String = "BEREICH"
            Public Const BEZ As String = "BEZ"
            Public Const FIBUKTO As String = "FIBUKTO"
            Public Const VCODE As String = "VCODE"
            Public Const VSATZ As String = "VSATZ"
            Public Const BASIS As String = "BASIS"
            Public Const EINHEIT As String = "ME"
            Public Const GRUPPE1 As String = "GRUPPE1"
            Public Const GRUPPE2 As String = "GRUPPE2"
            Public Const TAXID As String = "TAXID"
            Public Const GULTIGVON As String = "GULTIGVON"
            Public Const GULTIGBIS As String = "GULTIGBIS"
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"
        End Structure
#End Region

    End Class
End Namespace
