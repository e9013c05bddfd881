Imports gecko.runtime


Namespace Karteien


    ''' <summary>
    ''' Klasse AdressGruppe
    ''' </summary>
    Public Class AdressGruppen

        'Tabellenname
        Private Const cTableName As String = "AdrGruppe"
        ''' <summary>
        ''' Provider type passed to every DataLayer call in this class. It is shared and fixed to
        ''' SqlServer, so all queries, updates and deletes below use the same provider setting.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer


#Region "Private Hilfsdatenstrukturen"

        ''' <summary>
        ''' Hilfsdefinitionen für kompilergeprüfte Aufrufe
        ''' </summary>
        Structure DefTbl

            ''' <summary>
            ''' A Visual Basic Structure must declare at least one instance member. This unused
            ''' field lets a structure that otherwise holds only constants compile, and the two
            ''' structures below use the same device.
            ''' </summary>
            Private Dummy As String

            ''' <summary>
            ''' Column names of the AdrGruppe table. Save and Delete use them to build their key and
            ''' value arrays, and a row is identified by the pair ID plus ADRESSE_ID.
            ''' </summary>
            Const ID As String = "ID"
            Const ADRESSE_ID As String = "ADRESSE_ID"
            Const GRUPPE As String = "GRUPPE"
            ''' <summary>
            ''' The constant is named GÜLTIGAB but its value is the column GULTIGVON, which is the
            ''' column Item.CollectData reads into GültigVon.
            ''' </summary>
            Const GÜLTIGAB As String = "GULTIGVON"
            Const GÜLTIGBIS As String = "GULTIGBIS"

        End Structure

        ''' <summary>
        ''' Hilfsdefinitionen für Verwandschaftsgrad
        ''' </summary>
        Structure Verwandschaftsgrad
            Private Dummy As String
            ''' <summary>
            ''' Relation names as stored in AdrGruppe.GRUPPE. AddRelation compares incoming groups
            ''' against these exact strings and writes the reciprocal one, so the spelling must
            ''' match the stored codes.
            ''' </summary>
            Const Lebenspartner As String = "Lebenspartner"
            Const Familienmitglied As String = "Familienmitglied"
            Const Ehefrau As String = "Ehefrau"
            Const Ehemann As String = "Ehemann"
            Const Schwester As String = "Schwester"
            Const Bruder As String = "Bruder"
            Const Kind As String = "Kind"
            Const Tochter As String = "Tochter"
            Const Sohn As String = "Sohn"
            Const Eltern As String = "Eltern"
            Const Mutter As String = "Mutter"
            Const Vater As String = "Vater"
            Const Grossmutter As String = "Grossmutter"
            Const Grossvater As String = "Grossvater"
            Const Enkelin As String = "Enkelin"
            Const Enkel As String = "Enkel"
            Const Beistand As String = "Beistand"
        End Structure

        ''' <summary>
        ''' Hilfsdefinitionen für Kontaktrelation
        ''' </summary>
        Structure KontaktRelation
            Private Dummy As String
            ''' <summary>
            ''' Company contact groups. AddRelation turns Vorstand or Mitarbeiter on one side into
            ''' Firma on the other side.
            ''' </summary>
            Const Firma As String = "Firma"
            Const Vorstand As String = "Vorstand"
            Const Mitarbeiter As String = "Mitarbeiter"
        End Structure


#End Region
#Region "Item"

        ''' <summary>
        ''' One AdrGruppe row: the owning address (ID column), the related address (ADRESSE_ID
        ''' column), the group and the validity range. It also carries read-only display data that
        ''' Items.Read joins in from other tables.
        ''' </summary>
        Public Class Item

#Region "private properties"

            Private _adressID As String = ""
            Private _adressIdRelated As String = ""
            Private _gruppeID As String = ""
            Private _gültigVon As String = ""
            Private _gültigBis As String = ""
            Private _gruppeName As String = ""
            Private _adresseRelatedName As String = ""
            Private _adresseRelatedStrasse As String = ""
            Private _adresseRelatedPLZ As String = ""
            Private _adresseRelatedOrt As String = ""
            ''' <summary>
            ''' Unlike the fields above, these two have no initializer, so they stay Nothing on an
            ''' Item built with the parameterless constructor.
            ''' </summary>
            Private _mutiertAm As String
            Private _mutiertDurch As String

#End Region
#Region "public properties"

            Public Property AdressID() As String
                Get
                    Return _adressID
                End Get
                Set(ByVal Value As String)
                    _adressID = Value
                End Set
            End Property

            Public Property AdressIdRelated() As String
                Get
                    Return _adressIdRelated
                End Get
                Set(ByVal Value As String)
                    _adressIdRelated = Value
                End Set
            End Property

            Public Property Gruppe() As String
                Get
                    Return _gruppeID
                End Get
                Set(ByVal Value As String)
                    _gruppeID = Value
                End Set
            End Property


            Public Property GültigVon() As String
                Get
                    Return _gültigVon
                End Get
                Set(ByVal Value As String)
                    _gültigVon = Value
                End Set
            End Property

            Public Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal Value As String)
                    _gültigBis = Value
                End Set
            End Property

            ''' <summary>
            ''' The group name and the AdresseRelated values come from joined tables and are never
            ''' written back by Save, hence read-only.
            ''' </summary>
            Public ReadOnly Property GruppeName() As String
                Get
                    Return _gruppeName
                End Get
            End Property

            Public ReadOnly Property AdresseRelatedName() As String
                Get
                    Return _adresseRelatedName
                End Get
            End Property

            Public ReadOnly Property AdresseRelatedStrasse() As String
                Get
                    Return _adresseRelatedStrasse
                End Get
            End Property

            Public ReadOnly Property AdresseRelatedPLZ() As String
                Get
                    Return _adresseRelatedPLZ
                End Get
            End Property

            Public ReadOnly Property AdresseRelatedOrt() As String
                Get
                    Return _adresseRelatedOrt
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

#End Region

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Expects a row shaped like the result of Items.Read. Besides the table's own columns,
            ''' CollectData reads GruppeName, AdrFullName, STRASSE, PLZ, ORT, MDATUM and BENUTZER,
            ''' and DataRow.Item throws for a column the row lacks.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                CollectData(dr)
            End Sub

            Private Sub CollectData(ByVal dr As DataRow)
                _adressID = Format.ToString(dr.Item("ID"))
                _adressIdRelated = Format.ToString(dr.Item("ADRESSE_ID"))
                _gruppeID = Format.ToString(dr.Item("GRUPPE"))
                _gültigVon = Format.ToString(dr.Item("GULTIGVON"))
                _gültigBis = Format.ToString(dr.Item("GULTIGBIS"))
                _gruppeName = Format.ToString(dr.Item("GruppeName"))
                ' Read uses a LEFT JOIN, so a group can lack a description. In that case the raw
                ' group code is shown instead, e.g. GRUPPE "Kind" with no matching MyInternCode
                ' row gives GruppeName "Kind".
                If GruppeName.Length = 0 Then
                    _gruppeName = _gruppeID
                End If
                _adresseRelatedName = Format.ToString(dr.Item("AdrFullName"))
                _adresseRelatedStrasse = Format.ToString(dr.Item("STRASSE"))
                _adresseRelatedPLZ = Format.ToString(dr.Item("PLZ"))
                _adresseRelatedOrt = Format.ToString(dr.Item("ORT"))
                _mutiertAm = Format.ToString(dr.Item("MDATUM"))
                _mutiertDurch = Format.ToString(dr.Item("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Writes back only GRUPPE, GULTIGVON and GULTIGBIS for the row keyed by ID and
            ''' ADRESSE_ID. It returns a message text: a non-empty text from the checks below or
            ''' from DataLayer signals a problem.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

                ' Both key parts are required because the update is matched on the pair. A missing
                ' part returns a message without calling DataLayer.
                If _adressID.Length = 0 Then
                    Return "ID nicht definiert"
                End If
                If _adressIdRelated.Length = 0 Then
                    Return "ADRESSE_ID nicht definiert"
                End If

                Dim keys As String()
                Dim vals As String()
                Dim cols As String()
                Dim fields As String()
                Dim result As DataLayer.DbOperationResult

                ' keys and vals are parallel arrays, as are cols and fields. Position n of one
                ' belongs to position n of the other, so reordering one array alone would write
                ' values into the wrong columns.
                keys = New String() {DefTbl.ID, DefTbl.ADRESSE_ID}
                vals = New String() {_adressID, _adressIdRelated}
                cols = New String() {DefTbl.GRUPPE, DefTbl.GÜLTIGAB, DefTbl.GÜLTIGBIS}
                fields = New String() {_gruppeID, _gültigVon, _gültigBis}

                'Update
                result = DataLayer.UpdateRow(cTableName, keys, vals, cols, fields, _
                                             benutzerID, connectString, pt, False, False)

                ' DataLayer's error text is handed back unchanged, and AddRelation passes it on to
                ' its own caller.
                Return result.ErrorMessage
            End Function

        End Class

#End Region
#Region "Items"

        ''' <summary>
        ''' Loads the relation rows of one address into List. The address ID is fixed by the
        ''' constructor, while each Read call supplies its own filter and sort order.
        ''' </summary>
        Public Class Items

            Public Property List() As ItemsCollection
                Get
                    Return _Items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _Items = Value
                End Set
            End Property

            ''' <summary>
            ''' Read only appends to this collection and never clears it, so calling Read twice on
            ''' the same Items adds the rows a second time.
            ''' </summary>
            Private _Items As New ItemsCollection
            Private _adressID As String = ""

            Public Sub New(ByVal pAdressID As String)
                _adressID = pAdressID
            End Sub

            ''' <summary>
            ''' filterExpression and sortExpression must not be Nothing, since their Length is read.
            ''' An empty string skips the clause; any other text is appended to the SQL exactly as
            ''' given.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String, Optional ByVal getDependingItems As Boolean = True)

                Dim dt As DataTable
                Dim sql As String

                'Kollektionsauflistung bereitstellen
                sql = "SELECT AdrGruppe.*"
                ' The aliases AdrFullName and GruppeName are the column names Item.CollectData
                ' reads, so the two must stay in step.
                sql &= ",Adresse.BEZ1 AS AdrFullName"
                sql &= ",Adresse.STRASSE"
                sql &= ",Adresse.PLZ"
                sql &= ",Adresse.ORT"
                sql &= ", MyInternCode.BEZ AS GruppeName"
                sql &= " FROM (AdrGruppe"
                ' The join column and the WHERE column are chosen together. With getDependingItems
                ' True, rows where AdrGruppe.ID is this address are read and Adresse is joined on
                ' ADRESSE_ID. With False, rows where ADRESSE_ID is this address are read and
                ' Adresse is joined on ID.
                If getDependingItems Then
                    sql &= " INNER JOIN Adresse ON (AdrGruppe.ADRESSE_ID=Adresse.ID))"
                Else
                    sql &= " INNER JOIN Adresse ON (AdrGruppe.ID=Adresse.ID))"
                End If
                ' LEFT JOIN keeps relation rows whose group has no VERWANDT entry in MyInternCode.
                ' Their GruppeName is then empty and Item falls back to the group code.
                sql &= " LEFT JOIN MyInternCode ON (AdrGruppe.GRUPPE=MyInternCode.ID"
                sql &= " AND MyInternCode.GRUPPE='VERWANDT')"
                ' The ID is placed inside a quoted literal with each single quote doubled, so a
                ' value a'b becomes 'a''b' in the statement.
                If getDependingItems Then
                    sql += " WHERE AdrGruppe.ID='" + Replace(_adressID, "'", "''") + "'"
                Else
                    sql += " WHERE AdrGruppe.ADRESSE_ID='" + Replace(_adressID, "'", "''") + "'"
                End If
                ' The filter is joined with AND, so it must be a condition that fits after this
                ' WHERE clause, for example AdrGruppe.GRUPPE='Kind'.
                If filterExpression.Length <> 0 Then
                    sql += " AND " + filterExpression
                End If
                If sortExpression.Length <> 0 Then
                    sql += " ORDER BY " + sortExpression
                End If

                ' When GetData returns Nothing, the list is left as it was and no error is raised.
                dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
                If Not dt Is Nothing Then
                    For Each dr As DataRow In dt.Rows
                        List.Add(New Item(dr))
                    Next
                End If

            End Sub

        End Class

        ''' <summary>
        ''' Kollektion von Typen der Adressbeziehungen
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Indexes into the inner list of CollectionBase and casts the element back to Item.
            ''' </summary>
            Public Default Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List(index), Item)
                End Get
                Set(ByVal Value As Item)
                    List(index) = Value
                End Set
            End Property
            ''' <summary>
            ''' Declared Friend, so only code in this assembly, such as Items.Read, can add entries.
            ''' Returns the index of the new element.
            ''' </summary>
            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function


        End Class

#End Region

        ''' <summary>
        ''' Builds a display table of an address's relations with the columns Beziehung, Name and
        ''' Adresse. The INNER JOIN to MyInternCode drops any relation whose group has no VERWANDT
        ''' entry, unlike Items.Read.
        ''' </summary>
        Public Shared Function ToTable(ByVal pAdressID As String, ByVal connectString As String) As DataTable

            Dim dt As DataTable
            Dim sql As String

            sql = "SELECT MyInternCode.BEZ AS Beziehung"
            sql &= ", Adresse.BEZ1 AS Name"
            sql &= ", Adresse.STRASSE AS Adresse"
            sql &= ", Adresse.PLZ"
            sql &= ", Adresse.ORT"
            sql &= " FROM (AdrGruppe"
            sql &= " INNER JOIN Adresse ON (AdrGruppe.ADRESSE_ID=Adresse.ID))"
            sql &= " INNER JOIN MyInternCode ON (AdrGruppe.GRUPPE=MyInternCode.ID"
            sql &= " AND MyInternCode.GRUPPE='VERWANDT')"
            ' Only rows where this address is in ID are listed, so the names shown are those of
            ' the ADRESSE_ID side.
            sql += " WHERE AdrGruppe.ID='" + Replace(pAdressID, "'", "''") + "'"

            'Kollektion bereitstellen
            dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

            If Not dt Is Nothing Then
                'PLZ und Ort zu Adresse zusammenfassen
                For Each dr As DataRow In dt.Rows
                    ' Merges street, postcode and town into one column, e.g. "Hauptweg 1", "8000"
                    ' and "Stadt" become "Hauptweg 1, 8000 Stadt". The separators are always
                    ' added, so three empty parts give ", ".
                    dr("Adresse") = Format.ToString(dr("Adresse")) + ", " + Format.ToString(dr("PLZ")) _
                                  + " " + Format.ToString(dr("ORT"))
                Next
                'Spalten entfernen
                dt.Columns.Remove("PLZ")
                dt.Columns.Remove("ORT")
                ' PLZ and ORT are folded in and then removed. AcceptChanges marks the edited rows
                ' as unchanged, so the caller receives a table without pending modifications.
                dt.AcceptChanges()
            End If

            ' Returns Nothing when GetData returned Nothing.
            Return dt

        End Function

        ''' <summary>
        ''' Returns a display name for the address related to pKontaktID by the given group,
        ''' optionally followed by its address. Returns "" when no matching row is found.
        ''' </summary>
        Public Shared Function GetName(ByVal pKontaktID As String, ByVal pVerwandschaftsgrad As String, _
                        ByVal pIncludeAdresse As Boolean, ByVal connectString As String) As String

            Dim name As String = ""
            Dim dr As DataRow
            Dim sql As String

            sql = "SELECT MyInternCode.BEZ AS Beziehung"
            sql &= ", Adresse.BEZ1 AS Name"
            sql &= ", Adresse.NACHNAME"
            sql &= ", Adresse.RUFNAME"
            sql &= ", Adresse.VORNAME"
            ' The address columns are selected only when requested, and the block further down
            ' reads them under the same flag, so both conditions must change together.
            If pIncludeAdresse Then
                sql &= ", Adresse.STRASSE"
                sql &= ", Adresse.PLZ"
                sql &= ", Adresse.ORT"
            End If
            sql &= " FROM (AdrGruppe"
            sql &= " INNER JOIN Adresse ON (AdrGruppe.ADRESSE_ID=Adresse.ID))"
            sql &= " INNER JOIN MyInternCode ON (AdrGruppe.GRUPPE=MyInternCode.ID"
            sql &= " AND MyInternCode.GRUPPE='VERWANDT')"
            sql += " WHERE AdrGruppe.ID='" + Replace(pKontaktID, "'", "''") + "'"
            ' Both the address and the relation group are filtered, so the group must be the
            ' stored GRUPPE code, e.g. Verwandschaftsgrad.Mutter.
            sql += " AND AdrGruppe.GRUPPE='" + Replace(pVerwandschaftsgrad, "'", "''") + "'"

            'Kollektion bereitstellen
            dr = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)

            If Not dr Is Nothing Then

                ' Without NACHNAME the full name BEZ1 is used. Otherwise RUFNAME is placed before
                ' the surname, or VORNAME when RUFNAME is empty. Example: NACHNAME "N", RUFNAME
                ' "", VORNAME "V" gives "V N".
                Dim nachname = Format.ToString(dr("NACHNAME"))
                If nachname.Length = 0 Then
                    nachname = Format.ToString(dr("Name"))
                ElseIf Format.ToString(dr("RUFNAME")).Length = 0 Then
                    nachname = Format.ToString(dr("VORNAME")) + " " + nachname
                Else
                    nachname = Format.ToString(dr("RUFNAME")) + " " + nachname
                End If
                name = nachname

                ' Each part is appended only when present. With STRASSE "S 1", PLZ "8000" and ORT
                ' "O", the example above becomes "V N, S 1, 8000 O". ORT is shown only together
                ' with a non-empty PLZ.
                If pIncludeAdresse Then
                    If Format.ToString(dr("STRASSE")).Length <> 0 Then
                        name += ", " + Format.ToString(dr("STRASSE"))
                    End If
                    If Format.ToString(dr("PLZ")).Length <> 0 Then
                        name += ", " + Format.ToString(dr("PLZ")) + " " + Format.ToString(dr("ORT"))
                    End If
                End If

            End If

            Return name

        End Function


        ''' <summary>
        ''' Löschen eines Eintrags in der Beziehungstabelle
        '''     Die Funktion löscht beide Beziehungsrichtungen zwischen Adresse_ID und ID (Related)
        ''' </summary>
        ''' <param name="pAdressID">ID der Adresse</param>
        ''' <param name="pAdressIdRelated">ID der betroffenen Adresse</param>
        ''' <param name="connectString">Connectionstring für DB-Verbindung</param>
        ''' <returns>Errormessage mit Inhalt bzw leer (kein Fehler)</returns>
        Public Shared Function Delete(ByVal pAdressID As String, ByVal pAdressIdRelated As String, _
                                      ByVal connectString As String) As String

            'Prüfen, ob ID und ADRESS_ID gefüllt sind
            If pAdressID.Length = 0 Then
                ' This returns before any database call. An empty result from Delete means that
                ' neither DeleteRow call reported an error.
                Return "ID nicht definiert"
            End If
            If pAdressIdRelated.Length = 0 Then
                Return "ADRESSE_ID nicht definiert"
            End If

            Dim keys, vals As String()

            ' Both deletes use the same key columns; only the value order changes. First the row
            ' ID=pAdressID, ADRESSE_ID=pAdressIdRelated is deleted, then the mirrored row.
            keys = New String() {DefTbl.ID, DefTbl.ADRESSE_ID}
            vals = New String() {pAdressID, pAdressIdRelated}

            'Delete
            Dim result = DataLayer.DeleteRow(cTableName, keys, vals, connectString, pt)
            ' If the first delete reports an error, the mirrored row is not touched and that
            ' message is returned.
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If

            'Umgekehrte Richtung (related)
            vals = New String() {pAdressIdRelated, pAdressID}

            'Delete
            result = DataLayer.DeleteRow(cTableName, keys, vals, connectString, pt)

            Return result.ErrorMessage

        End Function

        ''' <summary>
        ''' Erstellen von beidseitigen Beziehungsdatensätzen
        ''' </summary>
        ''' <param name="pKontaktID">Adresse für die die Beziehungen erfasst wird</param>
        ''' <param name="pKontaktIdRelated">Adresse, die in Beziehung gesetzt werden soll</param>
        ''' <param name="pGruppeKontaktRelated">Gruppe von pKontaktIdRelated</param>
        ''' <param name="pUserLogin">Name des Benutzers</param>
        ''' <param name="connectString">Connectionstring für DB-Verbindung</param>
        ''' <returns>Errormessages, falls ein Fehler passiert ist</returns>
        Public Shared Function AddRelation(ByVal pKontaktID As String, ByVal pKontaktIdRelated As String, _
                ByVal pGruppeKontaktRelated As String, ByVal pUserLogin As String, ByVal connectString As String) As String

            ' Computes the group that pKontaktID has from the viewpoint of pKontaktIdRelated and
            ' stores it through Item.Save in the row keyed ID=pKontaktIdRelated,
            ' ADRESSE_ID=pKontaktID. Save updates only the group and validity columns of that row.
            Dim adrGrp As New Item
            Dim gruppe As String = ""

            ' Maps the related address's group to its reciprocal. Example: related group "Ehemann"
            ' gives "Ehefrau", and "Vater" with Adresse.Geschlecht of pKontaktID returning "1"
            ' gives "Sohn".
            Select Case pGruppeKontaktRelated
                Case KontaktRelation.Vorstand, KontaktRelation.Mitarbeiter
                    'pKontaktIdRelated ist Firma
                    'pKontaktID ist Person
                    gruppe = KontaktRelation.Firma

                ' Symmetric relations keep the same group on both sides.
                Case Verwandschaftsgrad.Lebenspartner, Verwandschaftsgrad.Familienmitglied
                    'Gleiche Gruppe übernehmen
                    gruppe = pGruppeKontaktRelated

                Case Verwandschaftsgrad.Ehemann
                    gruppe = Verwandschaftsgrad.Ehefrau

                Case Verwandschaftsgrad.Ehefrau
                    gruppe = Verwandschaftsgrad.Ehemann

                ' Adresse.Geschlecht is queried for pKontaktID. "2" yields Tochter, "1" yields
                ' Sohn, and any other value yields Kind.
                Case Verwandschaftsgrad.Vater, _
                        Verwandschaftsgrad.Mutter, Verwandschaftsgrad.Eltern
                    'pKontaktIdRelated ist Kind
                    'pKontaktID ist Erziehungsberechtigte(r)
                    Dim geschlecht = Adresse.Geschlecht(pKontaktID, connectString)
                    If geschlecht = "2" Then
                        gruppe = Verwandschaftsgrad.Tochter
                    ElseIf geschlecht = "1" Then
                        gruppe = Verwandschaftsgrad.Sohn
                    Else
                        gruppe = Verwandschaftsgrad.Kind
                    End If

                ' The same lookup, reversed: "2" yields Mutter, "1" yields Vater, and anything
                ' else yields Eltern.
                Case Verwandschaftsgrad.Sohn, _
                        Verwandschaftsgrad.Tochter, Verwandschaftsgrad.Kind
                    'pKontaktIdRelated ist Erziehungsberechtigte(r)
                    'pKontaktID ist Kind
                    Dim geschlecht = Adresse.Geschlecht(pKontaktID, connectString)
                    If geschlecht = "2" Then
                        gruppe = Verwandschaftsgrad.Mutter
                    ElseIf geschlecht = "1" Then
                        gruppe = Verwandschaftsgrad.Vater
                    Else
                        gruppe = Verwandschaftsgrad.Eltern
                    End If

                ' For Bruder, only "1" gives Bruder; every other value gives Schwester. The
                ' Schwester case below defaults the other way, where only "2" gives Schwester.
                Case Verwandschaftsgrad.Bruder
                    'pKontaktIdRelated ist Bruder oder Schwester
                    Dim geschlecht = Adresse.Geschlecht(pKontaktID, connectString)
                    If geschlecht = "1" Then
                        gruppe = Verwandschaftsgrad.Bruder
                    Else
                        gruppe = Verwandschaftsgrad.Schwester
                    End If

                Case Verwandschaftsgrad.Schwester
                    'pKontaktIdRelated ist Bruder oder Schwester
                    Dim geschlecht = Adresse.Geschlecht(pKontaktID, connectString)
                    If geschlecht = "2" Then
                        gruppe = Verwandschaftsgrad.Schwester
                    Else
                        gruppe = Verwandschaftsgrad.Bruder
                    End If

                ' Groups without a reciprocal here, such as Firma, Grossmutter, Enkel or Beistand,
                ' leave gruppe empty, and nothing is written.
                Case Else
                    gruppe = ""

            End Select

            If gruppe.Length <> 0 Then
                ' The IDs are swapped relative to the parameters: the row belongs to
                ' pKontaktIdRelated and points at pKontaktID. This is the direction
                ' GetVerwandtschaftsgrad reads back.
                adrGrp.AdressID = pKontaktIdRelated
                adrGrp.AdressIdRelated = pKontaktID
                adrGrp.Gruppe = gruppe
                Dim mess = adrGrp.Save(pUserLogin, connectString)
                Return mess
            End If

            ' An empty string is returned both after a successful save and for an unmapped group,
            ' so the return value does not distinguish the two.
            Return ""
        End Function

        ''' <summary>
        ''' Liefert den Verwandthschaftsgrad für pKontaktID in Bezug auf pKontaktIdRelated
        ''' </summary>
        ''' <param name="pKontaktID">Hauptadresse, für die die Beziehung bereitgestellt wird</param>
        ''' <param name="pKontaktIdRelated">Betroffene Adresse</param>
        ''' <param name="connectString">Connectionstring für DB-Verbindung</param>
        ''' <returns>Verwandtschaftsgrad</returns>
        Public Shared Function GetVerwandtschaftsgrad(ByVal pKontaktID As String, ByVal pKontaktIdRelated As String, _
                                              ByVal connectString As String) As String

            Dim sql As String

            ' Reads the group stored for pKontaktID in the row owned by pKontaktIdRelated,
            ' matching the rows AddRelation writes. Once AddRelation(a, b, "Ehemann") has stored
            ' Ehefrau, this call with (a, b) gives "Ehefrau".
            sql = "SELECT GRUPPE FROM AdrGruppe"
            sql += " WHERE ADRESSE_ID='" + Replace(pKontaktID, "'", "''") + "'"
            sql += " AND ID='" + Replace(pKontaktIdRelated, "'", "''") + "'"

            ' The value from GetSingleStringValue, including whatever it yields when no row
            ' matches, is passed to the caller unchanged.
            Dim gruppe = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

            Return gruppe

        End Function

    End Class

End Namespace
