' Manages links between a case (FALLID plus ZNR) and address records in the PenAdr table, where
' each link carries a role code from Gruppe, a default flag and, for land owners, a parcel and an
' ownership share. Item holds one link together with a snapshot of the joined Adresse data.
' Items.Read1 fills an ItemsCollection from a PenAdr–Adresse join whose column aliases are exactly
' what the Item(DataRow) constructor reads, and Item.Save writes a link back, updating it when its
' key exists and inserting it otherwise. The shared members query PenAdr directly: the lookups
' pick one address ID per role, preferring rows flagged as default, and the list builders format
' address text for display. A link's key is FALLID, ZNR, ID and TYP, extended by PARZNR only for
' the Grundeigentümer role, and Save, Delete and IsExisting all apply that rule.
Imports gecko.lib.Data
Imports gecko.lib.Karteien
Imports gecko.lib.Runtime

Namespace Bau

    Public Class DossierAdressen

        ''' <summary>
        ''' Link table used by Save, Read1 and Delete. It is private to DossierAdressen but visible
        ''' to the nested classes, which is why Read1 can read it through the qualified name.
        ''' </summary>
        Private Const mTableName As String = "PenAdr"

        ''' <summary>
        ''' One PenAdr link plus the address fields shown with it. The read-only fields (Nachname,
        ''' Vorname, AdresseRefID, MutiertAm, MutiertDurch) are set only by the DataRow constructor,
        ''' so an item built with New() keeps them empty.
        ''' </summary>
        Public Class Item

            Private _adressID As String = String.Empty
            Public Property AdressID() As String
                Get
                    Return _adressID
                End Get
                Set(ByVal Value As String)
                    _adressID = Value
                End Set
            End Property

            Private _fallID As String = String.Empty
            Public Property FallID() As String
                Get
                    Return _fallID
                End Get
                Set(ByVal Value As String)
                    _fallID = Value
                End Set
            End Property

            Private _fallZNR As String = String.Empty
            Public Property FallZNR() As String
                Get
                    Return _fallZNR
                End Get
                Set(ByVal Value As String)
                    _fallZNR = Value
                End Set
            End Property

            Private _gruppe As String = String.Empty
            Public Property Gruppe() As String
                Get
                    Return _gruppe
                End Get
                Set(ByVal Value As String)
                    _gruppe = Value
                End Set
            End Property

            ''' <summary>
            ''' Maps to DEFADR, where "1" marks the preferred link of a role. The lookups below sort
            ''' by DEFADR Desc so that a flagged row comes first.
            ''' </summary>
            Private _defAdresse As Boolean = False
            Public Property DefaultAdresse() As Boolean
                Get
                    Return _defAdresse
                End Get
                Set(ByVal Value As Boolean)
                    _defAdresse = Value
                End Set
            End Property

            Private _parzelleID As String = ""
            Public Property Parzelle() As String
                Get
                    Return _parzelleID
                End Get
                Set(ByVal Value As String)
                    _parzelleID = Value
                End Set
            End Property

            ''' <summary>
            ''' Share fraction of a land owner. It is held as text and written back as "0" when
            ''' empty, see Save.
            ''' </summary>
            Private _anteilNenner As String = String.Empty
            Public Property AnteilZähler() As String
                Get
                    Return _anteilZähler
                End Get
                Set(ByVal Value As String)
                    _anteilZähler = Value
                End Set
            End Property

            Private _anteilZähler As String = String.Empty
            Public Property AnteilNenner() As String
                Get
                    Return _anteilNenner
                End Get
                Set(ByVal Value As String)
                    _anteilNenner = Value
                End Set
            End Property

            ''' <summary>
            ''' Modification stamp columns MDATUM and BENUTZER. They are only read from the
            ''' database; Save never writes them itself.
            ''' </summary>
            Private _mutiertAm As String = String.Empty
            Private _mutiertDurch As String = String.Empty

            Private _name As String = String.Empty
            Public Property Name() As String
                Get
                    Return _name
                End Get
                Set(ByVal Value As String)
                    _name = Value
                End Set
            End Property

            Private _nameZusatz As String = String.Empty
            Public Property NameZusatz() As String
                Get
                    Return _nameZusatz
                End Get
                Set(ByVal Value As String)
                    _nameZusatz = Value
                End Set
            End Property

            Private _nachname As String = String.Empty
            Public ReadOnly Property Nachname() As String
                Get
                    Return _nachname
                End Get
            End Property

            Private _vorname As String = String.Empty
            Public ReadOnly Property Vorname() As String
                Get
                    Return _vorname
                End Get
            End Property

            Private _strasse As String = String.Empty
            Public Property Strasse() As String
                Get
                    Return _strasse

                End Get
                Set(ByVal Value As String)
                    _strasse = Value
                End Set
            End Property

            Private _plz As String = String.Empty
            Public Property PLZ() As String
                Get
                    Return _plz
                End Get
                Set(ByVal Value As String)
                    _plz = Value
                End Set
            End Property

            Private _ort As String = String.Empty
            Public Property Ort() As String
                Get
                    Return _ort
                End Get
                Set(ByVal Value As String)
                    _ort = Value
                End Set
            End Property

            ''' <summary>
            ''' Builds a multi-line postal block. The name is always the first line, even when
            ''' empty, and the other lines are added only when non-empty. PLZ is printed only
            ''' together with Ort, so a PLZ without Ort is dropped. Example: name "X", street "Y 1",
            ''' PLZ "8000", Ort "Z" gives "X", "Y 1" and "8000 Z" on three lines joined by
            ''' Environment.NewLine.
            ''' </summary>
            Public ReadOnly Property Adresse() As String
                Get
                    Dim ret As String
                    ret = Me._name
                    If Me._nameZusatz.Length <> 0 Then ret += Environment.NewLine & Me._nameZusatz
                    If Me._strasse.Length <> 0 Then ret += Environment.NewLine & Me._strasse
                    If Me._ort.Length <> 0 Then ret += Environment.NewLine & Me._plz & " " & Me._ort
                    Return ret
                End Get
            End Property

            Private _adrRefID As String = String.Empty
            Public ReadOnly Property AdresseRefID() As String
                Get
                    Return _adrRefID
                End Get
            End Property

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

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Expects the column names produced by Items.Read1, including the Adr_ aliases for the
            ''' joined Adresse columns. Indexing a DataRow by a column name the row lacks throws, so
            ''' any other query that feeds this constructor must supply all of these columns.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                Me._adressID = Check.IsVar(dr.Item("ID"))
                Me._fallID = Check.IsVar(dr.Item("FALLID"))
                Me._fallZNR = Check.IsVar(dr.Item("ZNR"))
                Me._gruppe = Check.IsVar(dr.Item("TYP"))
                Me._defAdresse = False
                ' Only the exact text "1" sets the default flag; every other value, empty
                ' included, leaves it False.
                If Check.IsVar(dr.Item("DEFADR")) = "1" Then Me._defAdresse = True
                Me._parzelleID = Check.IsVar(dr.Item("PARZNR"))
                Me._anteilNenner = Check.IsVar(dr.Item("ANTEILNENNER"))
                Me._anteilZähler = Check.IsVar(dr.Item("ANTEILZAEHLER"))
                Me._name = Check.IsVar(dr.Item("Adr_BEZ1"))
                Me._nameZusatz = Check.IsVar(dr.Item("Adr_BEZ2"))
                Me._nachname = Check.IsVar(dr.Item("Adr_NACHNAME"))
                Me._vorname = Check.IsVar(dr.Item("Adr_VORNAME"))
                Me._strasse = Check.IsVar(dr.Item("Adr_STRASSE"))
                Me._plz = Check.IsVar(dr.Item("Adr_PLZ"))
                Me._ort = Check.IsVar(dr.Item("Adr_ORT"))
                Me._adrRefID = Check.IsVar(dr.Item("Adr_REFID"))

                '  Modification
                Me._mutiertAm = Check.IsVar(dr.Item("MDATUM"))
                Me._mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Validates the key, optionally refreshes the address snapshot from Adresse, then
            ''' inserts or updates the PenAdr row. It returns a German message naming the first
            ''' missing key field, or else the string returned by DB.RecEdit or DB.RecAdd.
            ''' </summary>
            Public Function Save(ByVal getAdresse As Boolean, _
                                 ByVal benutzerID As String, _
                                 ByVal connectString As String) As String
                ' Checked in this order, so the first missing field decides the message. A
                ' Grundeigentümer link also needs a parcel, because PARZNR becomes part of its key
                ' below.
                If Me._fallID.Length = 0 Then Return "FALLID nicht definiert"
                If Me._fallZNR.Length = 0 Then Return "ZNR nicht definiert"
                If Me._adressID.Length = 0 Then Return "ID nicht definiert"
                If Me._gruppe.Length = 0 Then Return "TYP nicht definiert"
                If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer AndAlso Me._parzelleID.Length = 0 Then Return "PARZNR nicht definiert"
                ' Normalises ZNR to at least two digits before it is used as a key, e.g. "3"
                ' becomes "03"; "12" and "123" stay unchanged. Delete applies the same padding, so
                ' both address the same row.
                Me._fallZNR = Me._fallZNR.PadLeft(2, "0"c)

                ' When requested, overwrites the name and address fields, and for owners the
                ' parcel and shares, with current values from Adresse. If no row matches, the item
                ' keeps the values it already had.
                If getAdresse Then
                    Dim sSql As String
                    ' Owners are joined to Besitzer through Besitzer.ID2 = Adresse.ID, so the
                    ' parcel and share values come from the ownership record and not from the
                    ' item.
                    If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                        sSql = "Select Adresse.BEZ1, Adresse.BEZ2, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, "
                        sSql += "Besitzer.ID As PARZNR, Besitzer.ANTEILNENNER, Besitzer.ANTEILZAEHLER"
                        sSql += " FROM Adresse"
                        sSql += " INNER JOIN Besitzer ON Adresse.ID=Besitzer.ID2"
                        sSql += " WHERE Adresse.ID='" & SqlText(Me._adressID) & "'"
                        If Me._parzelleID.Length <> 0 Then
                            sSql += " AND Besitzer.ID='" & SqlText(Me._parzelleID) & "'"
                        End If
                    Else
                        sSql = "Select BEZ1, BEZ2, STRASSE, PLZ, ORT"
                        sSql += " FROM Adresse"
                        sSql += " WHERE ID='" & SqlText(Me._adressID) & "'"
                    End If
                    ' Takes only a single row. For an owner with several Besitzer rows, the parcel
                    ' filter below decides which one is used.
                    Dim dr As DataRow = DB.GetDataRow(sSql, connectString, DB.ConnectionType.Missing)
                    If dr IsNot Nothing Then
                        Me._name = Check.IsVar(dr.Item("BEZ1"))
                        Me._nameZusatz = Check.IsVar(dr.Item("BEZ2"))
                        Me._strasse = Check.IsVar(dr.Item("STRASSE"))
                        Me._plz = Check.IsVar(dr.Item("PLZ"))
                        Me._ort = Check.IsVar(dr.Item("ORT"))

                        If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                            Me._parzelleID = Check.IsVar(dr.Item("PARZNR"))
                            Me._anteilZähler = Check.IsVar(dr.Item("ANTEILZAEHLER"))
                            Me._anteilNenner = Check.IsVar(dr.Item("ANTEILNENNER"))
                        End If
                    End If
                End If

                ' Empty shares are stored as "0", so the share columns never receive an empty
                ' string.
                If Me._anteilZähler.Length = 0 Then Me._anteilZähler = "0"
                If Me._anteilNenner.Length = 0 Then Me._anteilNenner = "0"

                ' Key columns for the existence check and the update: four entries, or five with
                ' PARZNR for Grundeigentümer. ReDim without Preserve is harmless here because
                ' nothing has been filled yet.
                Dim sIDName() As String = New String(3) {}
                Dim sIDValue() As String = New String(3) {}
                If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                    ReDim sIDName(4)
                    ReDim sIDValue(4)
                End If
                sIDName(0) = gecko.lib.Bau.DossierAdressen.DefTbl.FALLID
                sIDName(1) = gecko.lib.Bau.DossierAdressen.DefTbl.ZNR
                sIDName(2) = gecko.lib.Bau.DossierAdressen.DefTbl.ID
                sIDName(3) = gecko.lib.Bau.DossierAdressen.DefTbl.TYP
                If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                    sIDName(4) = gecko.lib.Bau.DossierAdressen.DefTbl.PARZNR
                End If
                sIDValue(0) = Me._fallID
                sIDValue(1) = Me._fallZNR
                sIDValue(2) = Me._adressID
                sIDValue(3) = Me._gruppe
                If Me._gruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                    sIDValue(4) = Me._parzelleID
                End If

                ' The thirteen column/value pairs written on insert or update. The index positions
                ' of names and values must stay aligned.
                Dim sToFldName() As String = New String(12) {}
                Dim sToFldValue() As String = New String(12) {}
                sToFldName(0) = gecko.lib.Bau.DossierAdressen.DefTbl.FALLID
                sToFldName(1) = gecko.lib.Bau.DossierAdressen.DefTbl.ZNR
                sToFldName(2) = gecko.lib.Bau.DossierAdressen.DefTbl.ID
                sToFldName(3) = gecko.lib.Bau.DossierAdressen.DefTbl.TYP
                sToFldName(4) = gecko.lib.Bau.DossierAdressen.DefTbl.DEFADR
                ' Positions 5 to 9 copy the item's address snapshot into the link row, so PenAdr
                ' keeps its own copy of the text next to the address ID.
                sToFldName(5) = "BEZ"
                sToFldName(6) = "BEZ1"
                sToFldName(7) = "STRASSE"
                sToFldName(8) = "PLZ"
                sToFldName(9) = "ORT"
                sToFldName(10) = gecko.lib.Bau.DossierAdressen.DefTbl.PARZNR
                sToFldName(11) = gecko.lib.Bau.DossierAdressen.DefTbl.ANTEILZAEHLER
                sToFldName(12) = gecko.lib.Bau.DossierAdressen.DefTbl.ANTEILNENNER
                sToFldValue(0) = Me._fallID
                sToFldValue(1) = Me._fallZNR
                sToFldValue(2) = Me._adressID
                sToFldValue(3) = Me._gruppe
                ' DEFADR is stored as "1" or "0", matching the "1" test in the DataRow
                ' constructor.
                If Me._defAdresse Then
                    sToFldValue(4) = "1"
                Else
                    sToFldValue(4) = "0"
                End If
                sToFldValue(5) = Me._name
                sToFldValue(6) = Me._nameZusatz
                sToFldValue(7) = Me._strasse
                sToFldValue(8) = Me._plz
                sToFldValue(9) = Me._ort
                sToFldValue(10) = Me._parzelleID
                sToFldValue(11) = Me._anteilZähler
                sToFldValue(12) = Me._anteilNenner

                Dim ret As String = String.Empty
                ' Upsert: an existing row with the same key is edited, matched on the key arrays,
                ' and otherwise a new row is added. Both calls receive benutzerID.
                If DB.RecIsAdded(mTableName, sIDName, sIDValue, connectString, Nothing) Then
                    ret = DB.RecEdit(mTableName, sToFldName, sToFldValue, _
                                     sIDName, sIDValue, _
                                     benutzerID, connectString, False)
                Else
                    ret = DB.RecAdd(mTableName, sToFldName, sToFldValue, benutzerID, connectString, False)
                End If

                Save = ret
            End Function

        End Class

        ''' <summary>
        ''' Loads links into a typed collection. Items can be added only through Read1 inside this
        ''' assembly, or by replacing List.
        ''' </summary>
        Public Class Items

            Private _items As ItemsCollection = New ItemsCollection()
            ''' <summary>
            ''' Add on ItemsCollection is Friend, so code outside this assembly can fill List only by
            ''' assigning a whole collection.
            ''' </summary>
            Public Property List() As ItemsCollection
                Get
                    Return Me._items

                End Get
                Set(ByVal Value As ItemsCollection)
                    Me._items = Value
                End Set
            End Property

            ''' <summary>
            ''' filterExpression is placed verbatim after WHERE and sortExpression after ORDER BY,
            ''' so callers must quote any literal they embed, as GetItems does with SqlText. Neither
            ''' argument may be Nothing, because both have their Length read.
            ''' </summary>
            Public Sub Read1(ByVal filterExpression As String, _
                             ByVal sortExpression As String, _
                             ByVal connectString As String)
                Dim tbl As String = gecko.lib.Bau.DossierAdressen.mTableName
                Dim adrtbl As String = "Adresse"
                Dim sort As String = sortExpression
                ' Default order: role code first, then surname, first name and Adresse.BEZ.
                If sort.Length = 0 Then
                    sort = tbl & "." & DefTbl.TYP
                    sort += ", " & adrtbl & ".NACHNAME"
                    sort += ", " & adrtbl & ".RUFNAME"
                    sort += ", " & adrtbl & ".BEZ"

                End If
                ' The selected columns and aliases must match the names read by Item's DataRow
                ' constructor; renaming one here without changing the other makes that constructor
                ' throw.
                Dim sSql As String = "SELECT "
                sSql &= tbl & ".FALLID"
                sSql &= ", " & tbl & ".ZNR"
                sSql &= ", " & tbl & ".TYP"
                sSql &= ", " & tbl & ".DEFADR"
                sSql &= ", " & tbl & ".ID"
                sSql &= ", " & tbl & ".PARZNR"
                sSql &= ", " & tbl & ".ANTEILZAEHLER"
                sSql &= ", " & tbl & ".ANTEILNENNER"

                ' Modification
                sSql &= ", " & tbl & ".MDATUM"
                sSql &= ", " & tbl & ".BENUTZER"

                ' Adresse columns get an Adr_ prefix so they do not clash with PenAdr columns of
                ' the same name, such as ID.
                sSql &= ", " & adrtbl & ".REFID As Adr_REFID"
                sSql &= ", " & adrtbl & ".BEZ1 As Adr_BEZ1"
                sSql &= ", " & adrtbl & ".BEZ2 As Adr_BEZ2"
                sSql &= ", " & adrtbl & ".NACHNAME As Adr_NACHNAME"
                sSql &= ", " & adrtbl & ".RUFNAME As Adr_VORNAME"
                sSql &= ", " & adrtbl & ".STRASSE As Adr_STRASSE"
                sSql &= ", " & adrtbl & ".PLZ As Adr_PLZ"
                sSql &= ", " & adrtbl & ".ORT As Adr_ORT"
                sSql &= " FROM " & tbl
                ' LEFT JOIN keeps links whose address ID has no Adresse row; their Adr_ columns
                ' are then null.
                sSql &= " LEFT JOIN " & adrtbl & " ON " & tbl & ".ID=" & adrtbl & ".ID"
                If filterExpression.Length <> 0 Then
                    sSql &= " WHERE " & filterExpression
                End If
                sSql &= " ORDER BY " & sort
                ' If DB.GetDataTable returns Nothing, List is left as it was and no exception is
                ' raised.
                Dim dt As DataTable = DB.GetDataTable(sSql, connectString, DB.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    ' Items are appended to List without clearing it first, so calling Read1 twice on
                    ' one instance yields each link twice.
                    For Each dr As DataRow In dt.Rows
                        Dim adrItem As Item = New Item(dr)
                        Me.List.Add(adrItem)
                    Next
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Typed list of Item over CollectionBase. The indexer casts with DirectCast, so a non-Item
        ''' placed in the underlying list would throw InvalidCastException on read.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return DirectCast(Me.List.Item(index), Item)
                End Get
                Set(ByVal Value As Item)
                    Me.List.Item(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Returns the index of the new entry, as IList.Add does.
            ''' </summary>
            Friend Function Add(ByVal value As Item) As Integer
                Add = Me.List.Add(value)
            End Function

        End Class

        ''' <summary>
        ''' Returns a one-column table ("Adresse") with one formatted address block per link of the
        ''' given case and role. For owners the rows can be narrowed to one parcel.
        ''' </summary>
        Public Shared Function GetItems(ByVal fallID As String, _
                                        ByVal fallZNR As String, _
                                        ByVal pGruppe As String, _
                                        ByVal pParzelleID As String, _
                                        ByVal connectString As String, _
                                        Optional ByVal pFormatForWeb As Boolean = False) As DataTable
            ' The table always has its column, even when no link matches, so callers get an empty
            ' table and not Nothing.
            Dim dt As New DataTable
            With dt
                .Columns.Add("Adresse", Type.GetType("System.String"))
            End With
            Dim col As New gecko.lib.Bau.DossierAdressen.Items
            ' Every argument is escaped here because Read1 inserts the filter text unchanged.
            Dim filter As String = "PenAdr.FALLID='" & SqlText(fallID) & "'"
            filter += " AND PenAdr.ZNR='" & SqlText(fallZNR) & "'"
            filter += " AND PenAdr.TYP='" & SqlText(pGruppe) & "'"
            ' The parcel filter is applied only for the Grundeigentümer role and only when a
            ' parcel ID is given; otherwise every parcel of the case is returned.
            If pGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer And pParzelleID.Length <> 0 Then
                filter += " AND PenAdr.PARZNR='" & SqlText(pParzelleID) & "'"
            End If
            ' An empty sort selects Read1's default order: type, surname, first name, BEZ.
            col.Read1(filter, String.Empty, connectString)
            For Each adrItem As Item In col.List

                Dim dr As DataRow = dt.NewRow
                ' For web output the block is flattened to one line, e.g. "X", "Y 1" and "8000 Z"
                ' become "X, Y 1, 8000 Z".
                If pFormatForWeb Then
                    dr.Item("Adresse") = adrItem.Adresse.Replace(Environment.NewLine, ", ")
                Else
                    dr.Item("Adresse") = adrItem.Adresse
                End If
                dt.Rows.Add(dr)
            Next

            GetItems = dt
        End Function

        ''' <summary>
        ''' Returns the address IDs of the Bauherr, Planverfasser and Grundeigentümer links of a
        ''' case as a ready SQL IN list. Example: IDs A1 and B'2 give "('A1','B''2')". With no match
        ''' the result is an empty string, so callers must check for that before splicing it into a
        ''' query.
        ''' </summary>
        Public Shared Function IdOfAdressen(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
            Dim IdAdressen As String = ""
            Dim sSql As String = "Select ID"
            sSql &= " From PenAdr"
            sSql &= " Where FALLID='" & SqlText(fallID) & "'"
            sSql &= " And ZNR='" & SqlText(fallZNR) & "'"

            ' Only roles H, V and U are included; invoice addresses (R) are left out.
            sSql &= " And TYP In ('H','V','U')"

            Dim alData As ArrayList = Db.LoadDataArray(sSql, connectString)
            If alData IsNot Nothing Then
                Dim sAdressen As String = ""
                Dim i As Integer
                ' Each ID is quoted and escaped, followed by a comma; the trailing comma is
                ' removed below.
                For i = 0 To alData.Count - 1
                    sAdressen &= "'" & SqlText(Check.IsVar(alData.Item(i))) & "',"
                Next
                ' The length check prevents Substring from running on an empty string when the
                ' query returned no rows.
                If sAdressen.Length <> 0 Then
                    sAdressen = sAdressen.Substring(0, sAdressen.Length - 1)
                    IdAdressen = "(" & sAdressen & ")"
                End If
            End If
            IdOfAdressen = IdAdressen
        End Function

        ''' <summary>
        ''' Liest die Id der Rechungsadresse.
        ''' </summary>
        Public Shared ReadOnly Property RechnungsAdresse(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
            Get
                ' Empty string when the case has neither an invoice address nor a Bauherr.
                Dim adrID = ""
                Dim sSql As String = "Select ID"
                sSql += " From PenAdr"
                sSql += " Where FALLID='" & SqlText(fallID) & "'"
                sSql += " And ZNR='" & SqlText(fallZNR) & "'"
                sSql += " And TYP In ('R','H')"
                ' Text ordering puts "R" before "H", so an invoice address wins and the Bauherr is
                ' the fallback. Within a role, DEFADR "1" sorts before "0". Example: rows (H,1)
                ' and (R,0) give the R row's ID.
                sSql += " Order By TYP Desc, DEFADR Desc"
                Dim alData As ArrayList = Db.LoadDataArray(sSql, connectString)
                ' Only the first ID is used; further matches are ignored.
                If alData IsNot Nothing AndAlso alData.Count <> 0 Then
                    adrID = Check.IsVar(alData.Item(0))
                End If
                Return adrID
            End Get
        End Property

        ''' <summary>
        ''' Liest die Id der Bauherrschaft.
        ''' </summary>
        Public Shared Function Bauherrschaft(ByVal fallID As String, _
                                                     ByVal fallZNR As String, _
                                                     ByVal connectString As String) As String
            ' Bauherr
            Dim adrID As String = Hauptadresse(fallID, fallZNR, gecko.lib.Bau.DossierAdressen.Gruppe.Bauherr, connectString)
            Return adrID
        End Function

        ''' <summary>
        ''' Liest die Id des Grundeigtümers.
        ''' </summary>
        Public Shared Function EigentümerBauparzellen(ByVal fallID As String, _
                                                      ByVal fallZNR As String, _
                                                      ByVal connectString As String) As String
            ' Returns just one owner ID, the default-flagged one if present, even when a case has
            ' several owners on different parcels.
            Dim adrID As String = Hauptadresse(fallID, fallZNR, gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer, connectString)
            Return adrID
        End Function

        Public Shared Function Planverfasser(ByVal fallID As String, _
                                             ByVal fallZNR As String, _
                                             ByVal connectString As String) As String

            Dim adrID As String = Hauptadresse(fallID, fallZNR, gecko.lib.Bau.DossierAdressen.Gruppe.Planverfasser, connectString)
            Return adrID
        End Function

        ''' <summary>
        ''' Liest die Id der Hauptadressen.
        ''' </summary>
        Private Shared Function Hauptadresse(ByVal fallID As String, _
                                             ByVal fallZNR As String, _
                                             ByVal adressGruppe As String, _
                                             ByVal connectString As String) As String
            ' Shared lookup behind Bauherrschaft, EigentümerBauparzellen and Planverfasser: the
            ' first ID of the given role, or an empty string if there is none.
            Dim adrID = ""
            Dim sSql As String = "Select ID"
            sSql += " From PenAdr"
            sSql += " Where FALLID='" & SqlText(fallID) & "'"
            sSql += " And ZNR='" & SqlText(fallZNR) & "'"
            sSql += " And TYP='" & SqlText(adressGruppe) & "'"
            ' DEFADR Desc puts the "1" row first, so a default-flagged link is chosen when one
            ' exists.
            sSql += " Order By DEFADR Desc"
            Dim alData As ArrayList = Db.LoadDataArray(sSql, connectString)
            If alData IsNot Nothing AndAlso alData.Count <> 0 Then
                adrID = Check.IsVar(alData.Item(0))
            End If
            Return adrID
        End Function

        ''' <summary>
        ''' Builds an ID/BEZ table for picking addresses of a case: either only the Bauherr links,
        ''' or every role except Bauherr and invoice address.
        ''' </summary>
        Public Shared Function GetAdressList(ByVal fallID As String, ByVal fallZNR As String, ByVal onlyHauptpartei As Boolean, ByVal connectString As String) As DataTable
            Dim newTable As New DataTable
            With newTable
                .Columns.Add("ID", Type.GetType("System.String"))
                .Columns.Add("BEZ", Type.GetType("System.String"))
            End With

            Dim sSql As String = "Select PenAdr.TYP, Adresse.ID, "
            sSql += "Adresse.RUFNAME, Adresse.NACHNAME, Adresse.BEZ1,"
            sSql += "Adresse.STRASSE, Adresse.PLZ, Adresse.ORT"
            ' Inner join through the WHERE clause, so links without an Adresse row do not appear
            ' here, unlike in Read1.
            sSql += " From PenAdr, Adresse"
            sSql += " Where (PenAdr.ID=Adresse.ID)"
            sSql += " And PenAdr.FALLID='" & SqlText(fallID) & "'"
            sSql += " And PenAdr.ZNR='" & SqlText(fallZNR) & "'"
            ' The two modes exclude each other: H alone, or everything but H and R.
            If onlyHauptpartei Then
                sSql += " And PenAdr.TYP='H'"
            Else
                sSql += " And PenAdr.TYP Not In ('H','R')"
            End If
            sSql += " Order By PenAdr.TYP Asc, Adresse.NACHNAME, Adresse.BEZ1"
            Dim dt As DataTable = DB.GetDataTable(sSql, connectString, DB.ConnectionType.Missing)
            If Not dt Is Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim typ As String = Check.IsVar(dr.Item("TYP"))
                    Dim adrText As String = ""
                    ' In the mixed list each entry starts with the role label from
                    ' Adresse.GruppeName, because several roles appear together.
                    If Not onlyHauptpartei Then
                        adrText &= Adresse.GruppeName(typ, True) & ": "
                    End If
                    ' A person is shown as "surname first name"; a row without a surname falls
                    ' back to BEZ1. Street and Ort follow, each with ", " and only when non-empty,
                    ' e.g. "N R, S 1, O".
                    Dim bez As String = Check.IsVar(dr.Item("NACHNAME"))
                    If bez.Length <> 0 Then
                        adrText &= bez & " " & Check.IsVar(dr.Item("RUFNAME"))
                    Else
                        adrText &= Check.IsVar(dr.Item("BEZ1"))
                    End If
                    bez = Check.IsVar(dr.Item("STRASSE"))
                    If bez.Length <> 0 Then adrText &= ", " & bez
                    bez = Check.IsVar(dr.Item("ORT"))
                    If bez.Length <> 0 Then adrText &= ", " & bez
                    Dim newRow As DataRow = newTable.NewRow
                    newRow.Item("ID") = Check.IsVar(dr.Item("ID"))
                    newRow.Item("BEZ") = adrText
                    newTable.Rows.Add(newRow)
                Next
            End If
            GetAdressList = newTable
        End Function

        ''' <summary>
        ''' Liest die Bauherrenadressen.
        ''' </summary>
        Public Shared Function BauherrenAdressen(ByVal connectString As String) As DataTable
            ' Returns every Bauherr link of all cases with FALLID and ZNR. The VORNAME alias is
            ' the column name AdresseFall reads, so this table is meant to be passed to
            ' AdresseFall.
            Dim newTable As DataTable
            Dim sSql As String = "Select PenAdr.FALLID, PenAdr.ZNR, "
            sSql += "Adresse.BEZ1, "
            sSql += "Adresse.RUFNAME As VORNAME, "
            sSql += "Adresse.NACHNAME, "
            sSql += "Adresse.STRASSE, "
            sSql += "Adresse.PLZ, "
            sSql += "Adresse.ORT"
            sSql += " From PenAdr, Adresse"
            sSql += " Where (PenAdr.ID=Adresse.ID)"
            ' Not limited to one case; callers filter in memory through AdresseFall.
            sSql += " And PenAdr.TYP='H'"
            sSql += " Order By Adresse.NACHNAME, Adresse.BEZ1"
            newTable = DB.GetDataTable(sSql, connectString, DB.ConnectionType.Missing)
            BauherrenAdressen = newTable
        End Function

        ''' <summary>
        ''' Liest die Adresse des aufgeführten Bau-Falls (Bauherr)
        ''' </summary>
        Public Shared ReadOnly Property AdresseFall(ByVal strFallID As String, _
                                           ByVal strFallZNR As String, _
                                           ByVal dt As DataTable) As String
            Get
                ' Formats all rows of one case from a table shaped like BauherrenAdressen's
                ' result, one "- name, street, Ort" line per row. Returns an empty string for a
                ' null table or no match.
                Dim adrText As String = ""
                If Not dt Is Nothing Then
                    ' DataTable.Select uses single-quoted literals like SQL, so SqlText's quote
                    ' doubling also works for this filter syntax.
                    Dim sFilter As String = "FALLID='" & SqlText(strFallID) & "'"
                    sFilter &= " And ZNR='" & SqlText(strFallZNR) & "'"
                    Dim rows As DataRow() = dt.Select(sFilter)
                    If rows.Length <> 0 Then
                        Dim row As DataRow
                        Dim s As String
                        For Each row In rows
                            s = Check.IsVar(row.Item("NACHNAME"))
                            If s.Length <> 0 Then
                                adrText &= "- " & s & " " & Check.IsVar(row.Item("VORNAME"))
                            Else
                                adrText &= "- " & Check.IsVar(row.Item("BEZ1"))
                            End If
                            s = Check.IsVar(row.Item("STRASSE"))
                            If s.Length <> 0 Then
                                adrText &= ", " & s
                            End If
                            s = Check.IsVar(row.Item("ORT"))
                            If s.Length <> 0 Then
                                adrText &= ", " & s
                            End If
                            adrText &= Environment.NewLine
                        Next
                        ' Removes the line break after the last entry, so two rows give "- A, S,
                        ' O", a line break, and "- B, T, P" with nothing after it.
                        If adrText.Length >= Environment.NewLine.Length Then
                            adrText = adrText.Substring(0, adrText.Length - Environment.NewLine.Length)
                        End If
                    End If
                End If
                Return adrText
            End Get
        End Property

        ''' <summary>
        ''' True when at least one PenAdr row matches the full key, with PARZNR included only for
        ''' Grundeigentümer. Only row existence matters; the selected LC value is not looked at.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal pFallID As String, _
                                          ByVal pFallZNR As String, _
                                          ByVal pAdressID As String, _
                                          ByVal pAdressGruppe As String, _
                                          ByVal pParzelleID As String, _
                                          ByVal connectString As String) As Boolean
            Get
                Dim blnRet As Boolean = False
                Dim sSql As String = "Select LC From PenAdr"
                sSql &= " Where FALLID='" & SqlText(pFallID) & "'"
                sSql &= " And ZNR='" & SqlText(pFallZNR) & "'"
                sSql &= " And ID='" & SqlText(pAdressID) & "'"
                sSql &= " And TYP='" & SqlText(pAdressGruppe) & "'"
                ' For owners an empty parcel ID is still compared, so it matches only rows whose
                ' PARZNR is empty.
                If pAdressGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                    sSql &= " And PARZNR='" & SqlText(pParzelleID) & "'"
                End If
                Dim alData As ArrayList = Db.LoadDataArray(sSql, connectString)
                If alData IsNot Nothing AndAlso alData.Count <> 0 Then
                    blnRet = True
                End If
                Return blnRet
            End Get
        End Property

        ''' <summary>
        ''' Deletes one link by its key after checking the key parts. It returns a German message
        ''' for the first missing part, or else the string from DB.RecDel.
        ''' </summary>
        Public Shared Function Delete(ByVal pFallID As String, _
                                      ByVal pFallZNR As String, _
                                      ByVal pAdressID As String, _
                                      ByVal pAdressGruppe As String, _
                                      ByVal pParzelleID As String, _
                                      ByVal connectString As String) As String
            If pFallID.Length = 0 Then Return "FALLID nicht definiert"
            If pFallZNR.Length = 0 Then Return "ZNR nicht definiert"
            If pAdressGruppe.Length = 0 Then Return "TYP nicht definiert"
            If pAdressID.Length = 0 Then Return "ADRESS ID nicht definiert"
            If pAdressGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer AndAlso pParzelleID.Length = 0 Then Return "PARZNR nicht definiert"

            ' ZNR is padded the same way Save pads it, so "3" targets the row stored as "03".
            pFallZNR = pFallZNR.PadLeft(2, "0"c)

            ' The key is four columns, or five with PARZNR for Grundeigentümer, built in the same
            ' order as in Save.
            Dim sIDName() As String = New String(3) {}
            Dim sIDValue() As String = New String(3) {}
            If pAdressGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                ReDim sIDName(4)
                ReDim sIDValue(4)
            End If
            sIDName(0) = gecko.lib.Bau.DossierAdressen.DefTbl.FALLID
            sIDName(1) = gecko.lib.Bau.DossierAdressen.DefTbl.ZNR
            sIDName(2) = gecko.lib.Bau.DossierAdressen.DefTbl.ID
            sIDName(3) = gecko.lib.Bau.DossierAdressen.DefTbl.TYP
            If pAdressGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                sIDName(4) = gecko.lib.Bau.DossierAdressen.DefTbl.PARZNR
            End If
            sIDValue(0) = pFallID
            sIDValue(1) = pFallZNR
            sIDValue(2) = pAdressID
            sIDValue(3) = pAdressGruppe
            If pAdressGruppe = gecko.lib.Bau.DossierAdressen.Gruppe.Grundeigentümer Then
                sIDValue(4) = pParzelleID
            End If
            Delete = DB.RecDel(mTableName, sIDName, sIDValue, connectString)
        End Function

        ''' <summary>
        ''' Verdoppelt Hochkommas für die Verwendung in einem SQL-Textliteral.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            ' Doubles every single quote so a value can sit inside a '...' literal, e.g. "a'b"
            ' becomes "a''b". Nothing becomes an empty string, so callers need no null check.
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Role codes stored in PenAdr.TYP. The queries above also use the letters H, V, U and R as
        ''' literals, so a change here must be repeated there.
        ''' </summary>
        Public Structure Gruppe
            ''' <summary>
            ''' A VB Structure must declare at least one instance field, so this field exists only
            ''' to allow a type that carries constants.
            ''' </summary>
            Dim Dummy As String
            Public Const Bauherr As String = "H"
            Public Const Planverfasser As String = "V"
            Public Const Grundeigentümer As String = "U"
            Public Const Rechnungsadresse As String = "R"
        End Structure

        ''' <summary>
        ''' Column names of the PenAdr table, used in the key and field arrays passed to the DB
        ''' helpers.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const FALLID As String = "FALLID"
            Public Const ZNR As String = "ZNR"
            Public Const ID As String = "ID"
            Public Const TYP As String = "TYP"
            Public Const DEFADR As String = "DEFADR"

            Public Const PARZNR As String = "PARZNR"
            Public Const ANTEILZAEHLER As String = "ANTEILZAEHLER"
            Public Const ANTEILNENNER As String = "ANTEILNENNER"

            ' Modification
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"
        End Structure

    End Class

End Namespace
