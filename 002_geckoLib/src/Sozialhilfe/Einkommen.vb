' Reads and writes the rows of the sh_Einkommen table, each keyed by dossier ID, ADRESSID, GRUPPE
' and EINKOMMEN_ID, together with a few flags and monthly amounts stored on sh_Dossier. The shared
' Get functions build a WHERE condition and pass it to Items.Read, which joins sh_Einkommen with
' sh_Dossier and turns each row into an Item through CollectData. An Item is changed through its
' properties and written back with Save, which stores the entry and, for codes 6 and 7, a degree
' field in sh_Personen. SaveOptionen writes dossier columns, and only for group ZE. The other
' shared functions run aggregate queries directly and return totals or a flag, and Delete removes
' all entries of one person in one group. Writing methods report errors as returned message
' strings, where an empty string means success.
Imports gecko.[lib].Runtime

Namespace Sozialhilfe

    Public Class Einkommen

#Region "Data"
        ''' <summary>
        ''' Only Save uses this constant, through RecAdd; every hand-written query in this class
        ''' spells the table name out, so a rename has to touch both.
        ''' </summary>
        Private Const cTableName As String = "sh_Einkommen"

        ''' <summary>
        ''' These lists are pasted raw after IN and hold quoted strings, not numbers. Their values
        ''' match the Integrationszulage enum: 21 MIZ, 22 IZU, 23 EFB. The second list leaves out
        ''' 23.
        ''' </summary>
        Const inRangeIntegrationsZulagen = "('21','22','23')"
        Const inRangeSozialeMassnahmen = "('21','22')"

        ''' <summary>
        ''' Doubles each single quote so that the value can sit inside a '...' SQL literal, for
        ''' example it's becomes it''s. Every query below that wraps a caller value in quotes runs
        ''' it through here first.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            Return Replace(value, "'", "''")
        End Function
#End Region

#Region "Collection object"
        ''' <summary>
        ''' A thin holder for a typed list of Item objects, filled by Read. Each shared Get function
        ''' creates a fresh instance, so each call returns only the rows of that query.
        ''' </summary>
        Public Class Items

            Private _Items As ItemsCollection
            ''' <summary>
            ''' The setter swaps in a whole other collection, and later Read calls then append to
            ''' that collection.
            ''' </summary>
            Public Property List() As ItemsCollection
                Get
                    Return _Items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _Items = Value
                End Set
            End Property

            Public Sub New()
                _Items = New ItemsCollection
            End Sub

            ''' <summary>
            ''' Both expressions are appended to the SQL as they are, so callers must escape any
            ''' values with SqlText first. An empty string adds nothing; Nothing is not allowed
            ''' because .Length is read. Read appends to List and does not clear items that are
            ''' already there.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                Dim sql As String, cData As DataTable, rows As DataRow
                Dim oItem As Einkommen.Item
                'Daten Laden
                sql = "SELECT sh_Einkommen.*,  "
                ' The dossier columns come along in the same row because CollectData reads
                ' VERMOEGENSFREIBETRAG, GUTHABEN_PK and WOHNEIGENTUM from each row to fill the
                ' Item's option flags.
                sql &= "sh_Dossier.BEREICH, sh_Dossier.FALLID, sh_Dossier.ZNR,"
                sql &= "sh_Dossier.VERMOEGENSFREIBETRAG, "
                sql &= "sh_Dossier.GUTHABEN_PK, "
                sql &= "sh_Dossier.WOHNEIGENTUM"
                sql &= " FROM sh_Einkommen, sh_Dossier"
                sql &= " WHERE (sh_Einkommen.ID=sh_Dossier.ID)"
                ' The filter is joined with And, so it must be a bare condition with no leading
                ' AND or WHERE. Both tables have an ID column, so filters have to name columns as
                ' sh_Einkommen.X, which is why the Get functions qualify every column.
                If filterExpression.Length <> 0 Then
                    sql &= " And " & filterExpression
                End If
                If sortExpression.Length <> 0 Then
                    sql &= " Order By " & sortExpression
                End If
                ' A Nothing table, taken here as no result or a failed load, leaves List as it
                ' was, and the caller gets no error signal.
                cData = gecko.[lib].Data.Db.GetDataTable(sql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
                If Not cData Is Nothing Then
                    For Each rows In cData.Rows
                        ' Each row must carry every column that CollectData reads. The
                        ' sh_Einkommen.* part of the select above supplies the entry columns, and
                        ' the join supplies the dossier columns.
                        oItem = New Einkommen.Item(rows)
                        Me.List.Add(oItem)
                    Next
                End If
            End Sub

        End Class

        ''' <summary>
        ''' A typed wrapper over CollectionBase. Add is Friend, so only code in this assembly, such
        ''' as Items.Read, can append. Outside callers can still replace entries by index.
        ''' </summary>
        Public Class ItemsCollection : Inherits System.Collections.CollectionBase
            Friend Function Add(ByVal value As Einkommen.Item) As Integer
                Return MyBase.List.Add(value)
            End Function
            Default Public Property Item(ByVal index As Integer) As Einkommen.Item
                Get
                    ' Casts the stored object back to Item. An index outside 0 to Count-1 throws
                    ' from the underlying list.
                    Return CType(MyBase.List.Item(index), Einkommen.Item)
                End Get
                Set(ByVal Value As Einkommen.Item)
                    MyBase.List.Item(index) = Value
                End Set
            End Property
        End Class
#End Region

#Region "Items Object"
        ''' <summary>
        ''' One sh_Einkommen entry as held in memory, plus dossier-level options. It is built either
        ''' empty, to be filled by setters before Save, or from a joined row through CollectData.
        ''' </summary>
        Public Class Item

            Private _dossierID As String = ""
            Private _dossierNr As String = ""
            Private _versionNr As String = ""
            Private _personID As String = ""
            Private _personType As String = ""
            ''' <summary>
            ''' A new Item starts in group EI, the same value as GruppenCd.Einnahmen, so Save writes
            ''' an Einnahmen entry unless Gruppe is set first.
            ''' </summary>
            Private _gruppe As String = "EI"
            Private _einkommenID As String = ""
            Private _massnahmeGrund As String = ""
            Private _status As String = ""
            Private _betrag As Double = 0
            Private _invaliditätsgrad As String = ""
            Private _gradHilflosigkeit As String = ""
            Private _fallBereichID As String = ""
            ''' <summary>
            ''' These four dossier-level flags are loaded from the joined sh_Dossier columns and
            ''' written back only by SaveOptionen, which uses its non-ALBV/MUBE branch for them.
            ''' </summary>
            Private _vermögensFreibetrag As Boolean = False
            Private _gutenhabenPensionskasse As Boolean = False
            Private _gutenhabenPensionskasseNichtBekannt As Boolean = False
            Private _wohneigentum As Boolean = False
            ''' <summary>
            ''' The four monthly amounts are never loaded by CollectData, so they stay 0 after Read
            ''' until the write-only setters below assign them. They are summed by
            ''' MonatseinkommenTotalUE and saved only in SaveOptionen's ALBV/MUBE branch.
            ''' </summary>
            Private _monatsUE_Erwerbseinkommen As Double = 0
            Private _monatsUE_Sozialversleistungen As Double = 0
            Private _monatsUE_LeistungenBedarf As Double = 0
            Private _monatsUE_Zusatzeinkommen As Double = 0
            ''' <summary>
            ''' These two fields have no initializer and stay Nothing on an Item built with the
            ''' empty constructor. Only CollectData sets them.
            ''' </summary>
            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property DossierID() As String
                Get
                    Return _dossierID
                End Get
                Set(ByVal Value As String)
                    _dossierID = Value
                End Set
            End Property

            Public Property DossierNr() As String
                Get
                    Return _dossierNr
                End Get
                Set(ByVal Value As String)
                    _dossierNr = Value
                End Set
            End Property

            Public Property VersionNr() As String
                Get
                    Return _versionNr
                End Get
                Set(ByVal Value As String)
                    _versionNr = Value
                End Set
            End Property

            Public Property PersonID() As String
                Get
                    Return _personID
                End Get
                Set(ByVal Value As String)
                    _personID = Value
                End Set
            End Property

            Public Property PersonTYP() As String
                Get
                    Return _personType
                End Get
                Set(ByVal Value As String)
                    _personType = Value
                End Set
            End Property

            Public WriteOnly Property FallBereichID() As String
                Set(ByVal Value As String)
                    _fallBereichID = Value
                End Set
            End Property

            Public Property Gruppe() As String
                Get
                    Return _gruppe
                End Get
                Set(ByVal Value As String)
                    _gruppe = Value
                End Set
            End Property

            Public Property EinkommenID() As String
                Get
                    Return _einkommenID
                End Get
                Set(ByVal Value As String)
                    _einkommenID = Value
                End Set
            End Property

            Public Property MassnahmeGrund() As String
                Get
                    Return _massnahmeGrund
                End Get
                Set(ByVal Value As String)
                    _massnahmeGrund = Value
                End Set
            End Property

            Public Property Status() As String
                Get
                    Return _status
                End Get
                Set(ByVal Value As String)
                    _status = Value
                End Set
            End Property

            ''' <summary>
            ''' Derives a display status without changing _status: status "2" with a positive amount
            ''' reads as "1". For example, "2" with Betrag 150 gives "1", "2" with Betrag 0 gives
            ''' "2", and any other status passes through unchanged.
            ''' </summary>
            Public ReadOnly Property StatusCd() As String
                Get
                    Dim sStatus As String
                    sStatus = _status
                    If Me._status = "2" AndAlso Me._betrag > 0 Then
                        sStatus = "1"
                    End If
                    Return sStatus
                End Get
            End Property

            Public Property Betrag() As Double
                Get
                    Return _betrag
                End Get
                Set(ByVal Value As Double)
                    _betrag = Value
                End Set
            End Property

            ''' <summary>
            ''' Passes the amount through gFormat.RundeBetrag. A result below 0.5, which includes
            ''' zero and any negative value, exports as an empty string. Otherwise it returns
            ''' Double.ToString, whose decimal separator follows the current culture.
            ''' </summary>
            Public ReadOnly Property BetragForExport() As String
                Get
                    Dim iReturn As Double
                    iReturn = gFormat.RundeBetrag(_betrag)
                    If iReturn < 0.5 Then Return ""
                    BetragForExport = iReturn.ToString
                End Get
            End Property

            Public WriteOnly Property Invaliditätsgrad() As String
                Set(ByVal Value As String)
                    _invaliditätsgrad = Value
                End Set
            End Property

            Public WriteOnly Property GradHilflosigkeit() As String
                Set(ByVal Value As String)
                    _gradHilflosigkeit = Value
                End Set
            End Property

            Public WriteOnly Property VermögensFreibetrag() As Boolean
                Set(ByVal Value As Boolean)
                    _vermögensFreibetrag = Value
                End Set
            End Property

            Public WriteOnly Property GutenhabenPensionskasse() As Boolean
                Set(ByVal Value As Boolean)
                    _gutenhabenPensionskasse = Value
                End Set
            End Property

            Public WriteOnly Property GutenhabenPensionskasseNichtBekannt() As Boolean
                Set(ByVal Value As Boolean)
                    _gutenhabenPensionskasseNichtBekannt = Value
                End Set
            End Property

            Public WriteOnly Property Wohneigentum() As Boolean
                Set(ByVal Value As Boolean)
                    _wohneigentum = Value
                End Set
            End Property

            ''' <summary>
            ''' Adds the four monthly amounts, for example 1000 + 200 + 0 + 50 = 1250. The result is
            ''' 0 for a freshly read Item, because CollectData does not load them.
            ''' </summary>
            Public ReadOnly Property MonatseinkommenTotalUE() As Double
                Get
                    Return _monatsUE_Zusatzeinkommen + _monatsUE_Erwerbseinkommen + _monatsUE_Sozialversleistungen + _monatsUE_LeistungenBedarf
                End Get
            End Property

            Public WriteOnly Property MonatsZusatzeinkommen() As Double
                Set(ByVal Value As Double)
                    _monatsUE_Zusatzeinkommen = Value
                End Set
            End Property

            Public WriteOnly Property MonatsErwerbseinkommen() As Double
                Set(ByVal Value As Double)
                    _monatsUE_Erwerbseinkommen = Value
                End Set
            End Property

            Public WriteOnly Property MonatsSozialversleistungen() As Double
                Set(ByVal Value As Double)
                    _monatsUE_Sozialversleistungen = Value
                End Set
            End Property

            Public WriteOnly Property MonatsLeistungenBedarf() As Double
                Set(ByVal Value As Double)
                    _monatsUE_LeistungenBedarf = Value
                End Set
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

            ''' <summary>
            ''' Every field keeps its declared default. Before Save succeeds, the caller must set
            ''' DossierID, DossierNr, VersionNr, PersonID, PersonTYP and EinkommenID.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(ByVal dr As DataRow)
                CollectData(dr)
            End Sub

            ''' <summary>
            ''' The DataRow indexer throws if a named column is missing. A row from LoadItems, which
            ''' has only four columns, therefore cannot be passed here; only rows shaped like those
            ''' from Items.Read can.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                Dim sValue As String
                _dossierID = Check.IsVar(dr("ID"))
                _dossierNr = Check.IsVar(dr("DOSSIERNR"))
                _versionNr = Check.IsVar(dr("VERSION"))
                _personID = Check.IsVar(dr("ADRESSID"))
                _personType = Check.IsVar(dr("PERSON_TYP"))
                _gruppe = Check.IsVar(dr("GRUPPE"))
                _einkommenID = Check.IsVar(dr("EINKOMMEN_ID"))
                _massnahmeGrund = Check.IsVar(dr("MASSNAHME_GRUND_ID"))
                _status = Check.IsVar(dr("STATUS"))
                sValue = Check.IsVar(dr("BETRAG"))
                ' A BETRAG value that Check.IsNumeric rejects leaves _betrag at 0. The
                ' String-to-Double conversion follows the current culture.
                If Check.IsNumeric(sValue) Then _betrag = CType(sValue, Double)
                ' Rewrites status "3" for entry code 1, which equals EinnahmenCd.Erwerbseinkommen,
                ' based on the amount. For example, Betrag 500 gives status "1", and Betrag 0 or
                ' less gives "2". Other code and status pairs keep the stored value.
                If _einkommenID = "1" And _status = "3" Then
                    If _betrag > 0 Then
                        _status = "1"
                    Else
                        _status = "2"
                    End If
                End If
                sValue = Check.IsVar(dr("VERMOEGENSFREIBETRAG"))
                ' Only the exact value "1" sets the flag. Any other stored value leaves it False.
                If sValue = "1" Then _vermögensFreibetrag = True
                sValue = Check.IsVar(dr("GUTHABEN_PK"))
                ' Maps GUTHABEN_PK: "1" sets the first flag and "3" sets the second. Other values
                ' set neither, and SaveOptionen then writes them back as "0".
                If sValue = "1" Then
                    _gutenhabenPensionskasse = True
                ElseIf sValue = "3" Then
                    _gutenhabenPensionskasseNichtBekannt = True
                End If
                sValue = Check.IsVar(dr("WOHNEIGENTUM"))
                If sValue = "1" Then _wohneigentum = True
                _mutiertAm = Check.IsVar(dr("MDATUM"))
                _mutiertDurch = Check.IsVar(dr("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Returns "" on success, or the first problem found. Key checks run in field order, so
            ''' an Item missing both dossier ID and person ID reports only the dossier ID. Gruppe
            ''' and MassnahmeGrund are not checked.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                Dim dbFields() As String, dbValues() As String, ndx As Integer = 0
                Dim sReturn As String
                Dim wherefields() As String = {"ID", "ADRESSID", "GRUPPE", "EINKOMMEN_ID"}
                Dim wherevalues() As String = {_dossierID, _personID, _gruppe, _einkommenID}

                ' .Length is read on every key field, so any of them set to Nothing throws instead
                ' of returning a message.
                If _dossierID.Length = 0 Then Return "ID DOSSIER nicht definiert"
                If _dossierNr.Length = 0 Then Return "DOSSIERNR nicht definiert"
                If _versionNr.Length = 0 Then Return "VERSION nicht definiert"
                If _personID.Length = 0 Then Return "ADRESSID nicht definiert"
                If _personType.Length = 0 Then Return "PERSON_TYP nicht definiert"
                If _einkommenID.Length = 0 Then Return "ID EINKOMMEN nicht definiert"
                ' Any nonzero amount, negative ones included, forces status "1" on the object
                ' itself, not just in the saved row. A zero amount keeps whatever status was set.
                If _betrag <> 0 Then _status = "1"
                ' ReDim with an upper bound of 9 gives ten slots, 0 to 9, one for each column
                ' written below.
                ReDim dbFields(9) : ReDim dbValues(9)
                dbFields(0) = "ID" : dbValues(0) = _dossierID
                dbFields(1) = "DOSSIERNR" : dbValues(1) = _dossierNr
                dbFields(2) = "VERSION" : dbValues(2) = _versionNr
                dbFields(3) = "ADRESSID" : dbValues(3) = _personID
                dbFields(4) = "PERSON_TYP" : dbValues(4) = _personType
                dbFields(5) = "GRUPPE" : dbValues(5) = _gruppe
                dbFields(6) = "EINKOMMEN_ID" : dbValues(6) = _einkommenID
                ' ToString follows the current culture, so the decimal separator sent to the
                ' database depends on the machine running this code.
                dbFields(7) = "BETRAG" : dbValues(7) = _betrag.ToString
                dbFields(8) = "MASSNAHME_GRUND_ID" : dbValues(8) = _massnahmeGrund
                dbFields(9) = "STATUS" : dbValues(9) = _status
                'Record editieren
                sReturn = ""
                sReturn = gecko.[lib].Data.Db.RecAdd(cTableName, dbFields, dbValues, benutzerID, connectString, False)
                ' A non-empty result from RecAdd is returned unchanged, and the sh_Personen update
                ' below is then skipped.
                If sReturn.Length <> 0 Then Return sReturn
                ' Only entry codes 6 and 7 also write a degree into the person's sh_Personen row.
                ' The comparison is on strings, so a value such as "07" would not match. Code 7
                ' keeps INVALIDITAETSGRAD, and code 6 switches to HILFLOSIGKEITSGRAD.
                If _einkommenID = CStr(Einkommen.EinnahmenCd.Hilflosenentschädigung) Or _einkommenID = CStr(Einkommen.EinnahmenCd.IV) Then
                    Dim sSQL As String, feldname As String, feldvalue As String
                    feldname = "INVALIDITAETSGRAD" : feldvalue = _invaliditätsgrad
                    If _einkommenID = CStr(Einkommen.EinnahmenCd.Hilflosenentschädigung) Then
                        feldname = "HILFLOSIGKEITSGRAD" : feldvalue = _gradHilflosigkeit
                    End If
                    sSQL = "UPDATE sh_Personen"
                    ' The column name comes only from the two fixed names above, so only the value
                    ' and the key need escaping.
                    sSQL &= " SET " & feldname & "='" & SqlText(feldvalue) & "'"
                    sSQL &= " WHERE ID='" & SqlText(_dossierID) & "'"
                    sSQL &= " AND ADRESSID='" & SqlText(_personID) & "'"
                    ' The update's result is returned as is, so "" here means that both the entry
                    ' and the degree were stored.
                    sReturn = gecko.[lib].Data.Db.DbsExecuteNoneQuery(sSQL, connectString)
                    Return sReturn
                End If

                Return ""
            End Function

            ''' <summary>
            ''' Does nothing and returns "" unless the Item is in group ZE. The sh_Dossier update is
            ''' keyed by ID alone, so it changes the options for the whole dossier, whichever person
            ''' this Item belongs to.
            ''' </summary>
            Public Function SaveOptionen(ByVal pFilter As Dossier.FilterMix, ByVal benutzerID As String, ByVal connectString As String) As String
                Dim sReturn As String = ""
                If _dossierID.Length = 0 Then Return "ID DOSSIER nicht definiert"
                If _gruppe = Einkommen.GruppenCd.ZusatzeinkommenUE Then
                    Dim fields() As String = {"ID"}, values() As String = {_dossierID}
                    Dim dbFields() As String, dbValues() As String
                    ' For the ALBV and MUBE filters, only the four monthly amounts are written;
                    ' every other filter writes only the three flags. Each call therefore updates
                    ' exactly one of the two column sets.
                    If pFilter = Dossier.FilterMix.ALBV Or pFilter = Dossier.FilterMix.MUBE Then
                        ReDim dbFields(3), dbValues(3)
                        dbFields(0) = "UE_MONATS_ERWERBSEINKOMMEN" : dbValues(0) = _monatsUE_Erwerbseinkommen.ToString
                        dbFields(1) = "UE_MONATS_SOZIALVERSLEISTUNGEN" : dbValues(1) = _monatsUE_Sozialversleistungen.ToString
                        dbFields(2) = "UE_MONATS_LEISTUNGENBEDARF" : dbValues(2) = _monatsUE_LeistungenBedarf.ToString
                        dbFields(3) = "UE_MONATS_ZUSATZEINKOMMEN" : dbValues(3) = _monatsUE_Zusatzeinkommen.ToString
                        sReturn = gecko.[lib].Data.Db.RecEdit("sh_Dossier", dbFields, dbValues, fields, values, benutzerID, connectString, False)
                    Else
                        ' With an upper bound of 2, the arrays get three slots, one each for
                        ' VERMOEGENSFREIBETRAG, GUTHABEN_PK and WOHNEIGENTUM.
                        Const cnFields = 2
                        ReDim dbFields(cnFields), dbValues(cnFields)
                        dbFields(0) = "VERMOEGENSFREIBETRAG" : dbValues(0) = "0"
                        If _vermögensFreibetrag = True Then dbValues(0) = "1"
                        dbFields(1) = "GUTHABEN_PK" : dbValues(1) = "0"
                        ' If both pension flags are True, "1" wins. This mirrors CollectData's
                        ' mapping, so "1" and "3" survive a read-and-save round trip.
                        If _gutenhabenPensionskasse = True Then
                            dbValues(1) = "1"
                        ElseIf _gutenhabenPensionskasseNichtBekannt = True Then
                            dbValues(1) = "3"
                        End If
                        dbFields(2) = "WOHNEIGENTUM" : dbValues(2) = "0"
                        If _wohneigentum = True Then dbValues(2) = "1"
                        sReturn = gecko.[lib].Data.Db.RecEdit("sh_Dossier", dbFields, dbValues, fields, values, benutzerID, connectString, False)
                    End If
                End If
                Return sReturn
            End Function

        End Class
#End Region

#Region "Bezeichnungen"
        ''' <summary>
        ''' Holds the sh_Einkommen column names as constants. A VB Structure needs at least one
        ''' instance field, which is why it has the otherwise unused Dummy member; GruppenCd has one
        ''' for the same reason.
        ''' </summary>
        Structure DefTbl
            Private Dummy As String
            Const ID As String = "ID"
            Const DOSSIERNR As String = "DOSSIERNR"
            Const VERSION As String = "VERSION"
            Const ADRESSID As String = "ADRESSID"
            Const PERSON_TYP As String = "PERSON_TYP"
            Const EINKOMMEN_ID As String = "EINKOMMEN_ID"
            Const MASSNAHME_GRUND_ID As String = "MASSNAHME_GRUND_ID"
            Const STATUS As String = "STATUS"
            Const BETRAG As String = "BETRAG"
            Const GRUPPE As String = "GRUPPE"
        End Structure
#End Region

#Region "Defaults / Vordefinierte Einträge"
        ''' <summary>
        ''' This pseudo person ID is used by HatBedarfsabhängigeLeistungen and by GetItems. GetItems
        ''' also spells the same literal out in one of its IN lists.
        ''' </summary>
        Public Const DefPersonIdUE As String = "UE-999999"
        Public Structure GruppenCd
            Public dummy As String
            ''' <summary>
            ''' These values match the literals 'EI' and 'ZE' written directly into the queries
            ''' below.
            ''' </summary>
            Public Const Einnahmen = "EI"
            Public Const ZusatzeinkommenUE = "ZE"
            Public Const BelastungenUE = "AU"
        End Structure

        ''' <summary>
        ''' These values are the ones listed in inRangeIntegrationsZulagen and
        ''' inRangeSozialeMassnahmen, and TotalEinnahmen also tests them.
        ''' </summary>
        Public Enum Integrationszulage
            MIZ = 21
            IZU = 22
            EFB = 23
        End Enum

        ''' <summary>
        ''' HatBedarfsabhängigeLeistungen queries ten of these codes. Several of them are one- or
        ''' two-digit numbers that also appear in other enums here, so a stored code only has
        ''' meaning together with the group and list it belongs to.
        ''' </summary>
        Public Enum EinnahmenWBSL
            Erwerbseinkommen = 101
            ALV = 102
            Altersrente = 103
            Witwenrente = 104
            BVG = 105
            Hilflosenentschädigung = 106
            IV = 107
            SUVA = 108
            Taggelder = 115
            AndereRenten = 112
            IPV = 19
            Arbeitslosenhilfe = 3
            ErgänzungsleistungAHV = 4
            Wohnkostenzuschuss = 5
            Mutterschaftsbeihilfen = 6
            Erziehungsgeld = 7
            Stipendien = 9
            Alimentenbevorschussung = 114
            KantonaleBeihilfe = 15
            AndereBedarfsabhängige = 11
        End Enum

        Public Enum ZusatzeinkommenWBSL
            AusVermögen = 1
            Kinderzulage = 2
            Unterhaltsbeiträge = 113
            ÜbrigesEinkommen = 20
        End Enum

        Public Enum BelastungenCd
            Versicherungsprämien = 1
            Schuldenbelastung = 2
            Einkommenspfändung = 3
            Unterhaltsbeiträge = 4
        End Enum

        Public Enum ZusatzeinkommenWSH
            AusVermögen = 1
            Kinderzulage = 2
            Arbeitslosenhilfe = 3
            Ergänzungsleistung = 4
            Wohnkostenzuschuss = 5
            Mutterschaftsbeihilfen = 6
            Erziehungsgeld = 7
            Stipendien = 9
            KantonaleBeihilfe = 10
            Andere = 11
            Haushaltsentschädigung = 12
            Verwandtenunterstützung = 13
        End Enum

        ''' <summary>
        ''' Save matches codes 6 and 7 from this enum, ErwerbseinkommenUE queries code 1, and
        ''' CollectData's literal "1" is the same value.
        ''' </summary>
        Public Enum EinnahmenCd
            Erwerbseinkommen = 1
            ALV = 2
            Altersrente = 3
            Witwenrente = 4
            BVG = 5
            Hilflosenentschädigung = 6
            IV = 7
            SUVA = 8
            TaggeldKK = 9
            TaggeldIV = 10
            TaggeldUnfall = 11
            Diverse = 12
            Unterhalt = 13
            Alimente = 14
        End Enum

#End Region

#Region "Load"
        ''' <summary>
        ''' Builds a new list of code and label pairs on each call: codes 1 to 4 for MIZ and 5 to 21
        ''' for IZU. EFB, or any other value, returns an empty list.
        ''' </summary>
        Public Shared Function LoadMassnahmeGrund(ByVal pCode As Einkommen.Integrationszulage) As ArrayList
            Dim cReturn As New ArrayList
            If pCode = Integrationszulage.MIZ Then
                'Bezeichnungen für MIZ
                cReturn.Add(New gecko.[lib].Runtime.myItems("1", "Gesundheitliche Gründe", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("2", "Mangelnde Möglichkeiten für berufliche Integrationsleistung", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("3", "Mangelnde Möglichkeiten für soziale Integrationsleistung", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("4", "Andere Gründe gemäss kantonalen und kommunalen Richtlinien", ""))
            ElseIf pCode = Integrationszulage.IZU Then
                'Bezeichnungen für IZU
                cReturn.Add(New gecko.[lib].Runtime.myItems("5", "Teilnahme an einer arbeitsmarktlichen Massnahme (AVIG)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("6", "Teilnahme an einem Beschäftigungs- oder Integrationsprogramm (nicht AVIG)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("7", "Teilnahme an einer individuellen beruflichen Qualifizierungsmassnahme / Weiterbildung (nicht AVIG)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("8", "Stellensuche (RAV)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("9", "Stellensuche (Sozialdienst)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("10", "10. Schuljahr, (berufsvorbereitendes) Praktikum u.", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("11", "Ausbildung / Berufsattest", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("12", "Ausbildung / Berufslehre", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("13", "Ausbildung /  weiterführende Schule Sekundarstufe 2", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("14", "Ausbildung / Tertiärstufe", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("15", "Anderes (berufliche Leistung)", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("16", "Alleinerziehend", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("17", "Teilnahme an einem Programm zur sozialen Integration", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("18", "Teilnahme an einer individuellen integrativen Massnahme", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("19", "Gemeinnützige oder nachbarschaftliche Hilfe / Freiwilligenarbeit", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("20", "Betreuung / Pflege von Angehörigen", ""))
                cReturn.Add(New gecko.[lib].Runtime.myItems("21", "Anderes (soziale Leistung)", ""))
            End If
            Return cReturn
        End Function

        ''' <summary>
        ''' Sums BETRAG over group EI, entry code 1, for every person of the dossier whose
        ''' PERSON_TYP is not 'AP'. If the query returns no list, an empty list, or a first element
        ''' that Check.IsNumeric rejects, the result is 0.
        ''' </summary>
        Public Shared Function ErwerbseinkommenUE(ByVal pDossierID As String, ByVal connectString As String) As Double
            Dim cData As ArrayList, sSql As String, sValue As String
            Dim dTotEinnahmenErwerbsEi As Double = 0
            sSql = "SELECT Sum(BETRAG) As TOTAL FROM sh_Einkommen"
            sSql &= " WHERE ID='" & SqlText(pDossierID) & "'"
            sSql &= " AND GRUPPE='EI'"
            sSql &= " AND PERSON_TYP<>'AP'"
            sSql &= " AND EINKOMMEN_ID='" & CInt(EinnahmenCd.Erwerbseinkommen) & "'"
            cData = gecko.[lib].Data.Db.LoadDataArray(sSql, connectString)
            If Not cData Is Nothing Then
                If cData.Count <> 0 Then
                    sValue = CStr(Check.IsVar(cData.Item(0)))
                    If Check.IsNumeric(sValue) Then
                        dTotEinnahmenErwerbsEi = CDbl(sValue)
                    End If
                End If
            End If
            Return dTotEinnahmenErwerbsEi
        End Function

        ''' <summary>
        ''' Adds up every EI and ZE amount of the dossier, where MIZ and IZU rows are skipped and
        ''' EFB rows are subtracted. For example, rows (1, 3000), (21, 100), (23, 200) and (2, 500)
        ''' give 3000 + 500 - 200 = 3300.
        ''' </summary>
        Public Shared Function TotalEinnahmen(ByVal pDossierID As String, ByVal connectString As String) As Double
            Dim dTotEinnahmen As Double = 0
            Dim myTbl As DataTable, sSql As String
            Dim rows As DataRow, nEinkommenID As Integer
            sSql = "SELECT EINKOMMEN_ID, BETRAG FROM sh_Einkommen"
            sSql &= " WHERE ID='" & SqlText(pDossierID) & "'"
            sSql &= " AND GRUPPE In ('EI','ZE')"
            myTbl = gecko.[lib].Data.Db.GetDataTable(sSql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
            If Not myTbl Is Nothing Then
                For Each rows In myTbl.Rows
                    nEinkommenID = -1
                    ' A code that is not an integer becomes -1 and falls through to the add
                    ' branch. A null BETRAG makes CDbl throw.
                    If Check.IsInteger(rows("EINKOMMEN_ID")) Then nEinkommenID = CInt(rows("EINKOMMEN_ID"))
                    ' The empty branch is there on purpose: it skips MIZ and IZU rows entirely.
                    If nEinkommenID = Integrationszulage.MIZ Or nEinkommenID = Integrationszulage.IZU Then
                    ElseIf nEinkommenID = Integrationszulage.EFB Then
                        dTotEinnahmen -= CDbl(rows("BETRAG"))
                    Else
                        dTotEinnahmen += CDbl(rows("BETRAG"))
                    End If
                Next
            End If
            Return dTotEinnahmen
        End Function

        ''' <summary>
        ''' Unlike the other totals, this one filters by neither GRUPPE nor ADRESSID, so it sums the
        ''' given code over every person and group of the dossier.
        ''' </summary>
        Public Shared Function TotalIntegrationsZulagen(ByVal pDossierID As String, ByVal pCode As Integrationszulage, ByVal connectString As String) As Double
            Dim dTotalIntegrationsZulagen As Double = 0
            Dim cData As ArrayList, sSql As String, sValue As String
            sSql = "SELECT Sum(BETRAG) FROM sh_Einkommen"
            sSql &= " WHERE ID='" & SqlText(pDossierID) & "'"
            sSql &= " AND EINKOMMEN_ID='" & CInt(pCode) & "'"
            cData = gecko.[lib].Data.Db.LoadDataArray(sSql, connectString)
            If Not cData Is Nothing Then
                If cData.Count <> 0 Then
                    sValue = CStr(Check.IsVar(cData.Item(0)))
                    If Check.IsNumeric(sValue) Then
                        dTotalIntegrationsZulagen = CDbl(sValue)
                    End If
                End If
            End If
            Return dTotalIntegrationsZulagen
        End Function

        ''' <summary>
        ''' Counts the pseudo person's rows that have STATUS '1' and one of ten listed codes. The
        ''' result is True whenever the first element, read as a string, is anything other than "0".
        ''' </summary>
        Public Shared Function HatBedarfsabhängigeLeistungen(ByVal pDossierID As String, ByVal connectString As String) As Boolean
            Dim cData As ArrayList, sSql As String, sValue As String
            sSql = "SELECT COUNT(LC) AS TOTAL FROM sh_Einkommen"
            sSql &= " WHERE ID='" & SqlText(pDossierID) & "'"
            sSql &= " AND ADRESSID='" & DefPersonIdUE & "'"
            sSql &= " AND EINKOMMEN_ID IN ('" & CInt(EinnahmenWBSL.IPV) & "','" & CInt(EinnahmenWBSL.Arbeitslosenhilfe) & "','" & CInt(EinnahmenWBSL.ErgänzungsleistungAHV) & "','" & CInt(EinnahmenWBSL.Wohnkostenzuschuss) & "','" & CInt(EinnahmenWBSL.Mutterschaftsbeihilfen) & "','" & CInt(EinnahmenWBSL.Erziehungsgeld) & "','" & CInt(EinnahmenWBSL.Stipendien) & "','" & CInt(EinnahmenWBSL.KantonaleBeihilfe) & "','" & CInt(EinnahmenWBSL.Alimentenbevorschussung) & "','" & CInt(EinnahmenWBSL.AndereBedarfsabhängige) & "')"
            sSql &= " AND STATUS='1'"
            cData = gecko.[lib].Data.Db.LoadDataArray(sSql, connectString)
            If Not cData Is Nothing Then
                If cData.Count <> 0 Then
                    sValue = CStr(Check.IsVar(cData.Item(0)))
                    If sValue <> "0" Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns the raw table of four columns, or whatever GetDataTable returns when loading
        ''' fails. Its rows lack the columns that Item's row constructor reads.
        ''' </summary>
        Public Shared Function LoadItems(ByVal pDossierID As String, ByVal pPersonID As String, ByVal pGruppeID As String, ByVal connectString As String) As DataTable
            Dim res As DataTable
            Dim sSql As String
            sSql = "SELECT EINKOMMEN_ID, STATUS, BETRAG, MASSNAHME_GRUND_ID FROM sh_Einkommen"
            sSql &= " WHERE ID='" & SqlText(pDossierID) & "'"
            sSql &= " AND ADRESSID='" & SqlText(pPersonID) & "'"
            sSql &= " AND GRUPPE='" & SqlText(pGruppeID) & "'"
            res = gecko.[lib].Data.Db.GetDataTable(sSql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
            Return res
        End Function

        ''' <summary>
        ''' The conditions depend on the group. EI is limited to the one person and leaves out codes
        ''' 21 to 23, which GetIntegrationszulagen returns instead. For ZE and AU, a real person
        ''' also gets the pseudo person's rows, while the pseudo person gets only its own. Any other
        ''' group is limited to the person.
        ''' </summary>
        Public Shared Function GetItems(ByVal pDossierID As String, ByVal pPersonID As String, ByVal pGruppeID As String, ByVal connectString As String) As Einkommen.Items
            Dim strCriteria As String
            strCriteria = "sh_Einkommen.ID='" & SqlText(pDossierID) & "'"
            strCriteria &= " AND sh_Einkommen.GRUPPE='" & SqlText(pGruppeID) & "'"
            If pGruppeID = "EI" Then
                strCriteria &= " AND sh_Einkommen.ADRESSID='" & SqlText(pPersonID) & "'"
                strCriteria &= " AND sh_Einkommen.EINKOMMEN_ID NOT IN " & inRangeIntegrationsZulagen 'Integrationszulagen
            ElseIf pGruppeID = Einkommen.GruppenCd.ZusatzeinkommenUE Or pGruppeID = Einkommen.GruppenCd.BelastungenUE Then
                If pPersonID = DefPersonIdUE Then
                    strCriteria &= " AND sh_Einkommen.ADRESSID='" & SqlText(pPersonID) & "'"
                Else
                    strCriteria &= " AND sh_Einkommen.ADRESSID IN ('" & SqlText(pPersonID) & "','UE-999999')"
                End If
            Else
                strCriteria &= " AND sh_Einkommen.ADRESSID='" & SqlText(pPersonID) & "'"
            End If
            Dim cg As New Einkommen.Items
            ' An empty sort string adds no Order By, so the order of the rows is whatever the
            ' database returns.
            cg.Read(strCriteria, "", connectString)
            Return cg
        End Function

        ''' <summary>
        ''' Returns the same EI rows that GetItems leaves out, that is codes 21, 22 and 23, for one
        ''' person. It goes through the same join and conversion in Items.Read.
        ''' </summary>
        Public Shared Function GetIntegrationszulagen(ByVal pDossierID As String, ByVal pPersonID As String, ByVal connectString As String) As Einkommen.Items
            Dim strCriteria As String
            strCriteria = "sh_Einkommen.ID='" & SqlText(pDossierID) & "'"
            strCriteria &= " AND sh_Einkommen.GRUPPE='" & Einkommen.GruppenCd.Einnahmen & "'"
            strCriteria &= " AND sh_Einkommen.ADRESSID='" & SqlText(pPersonID) & "'"
            strCriteria &= " AND sh_Einkommen.EINKOMMEN_ID IN " & inRangeIntegrationsZulagen 'Integrationszulagen
            Dim cg As New Einkommen.Items
            cg.Read(strCriteria, "", connectString)
            Return cg
        End Function

        ''' <summary>
        ''' Works like GetIntegrationszulagen but with codes 21 and 22 only, so EFB rows are not
        ''' included.
        ''' </summary>
        Public Shared Function GetSozialeMassnahmen(ByVal pDossierID As String, ByVal pPersonID As String, ByVal connectString As String) As Einkommen.Items
            Dim strCriteria As String
            strCriteria = "sh_Einkommen.ID='" & SqlText(pDossierID) & "'"
            strCriteria &= " AND sh_Einkommen.GRUPPE='" & Einkommen.GruppenCd.Einnahmen & "'"
            strCriteria &= " AND sh_Einkommen.ADRESSID='" & SqlText(pPersonID) & "'"
            strCriteria &= " AND sh_Einkommen.EINKOMMEN_ID IN " & inRangeSozialeMassnahmen
            Dim cg As New Einkommen.Items
            cg.Read(strCriteria, "", connectString)
            Return cg
        End Function
#End Region

#Region "Edit"
        ''' <summary>
        ''' Returns two strings: slot 0 holds a message for the user and slot 1 the raw database
        ''' error, and both are "" on success. It removes every entry of the person in the given
        ''' group, not just one code.
        ''' </summary>
        Public Shared Function Delete(ByVal pDossierID As String, ByVal pPersonID As String, ByVal pGruppeID As String, ByVal connectString As String) As String()
            Dim returns(1) As String, stmt As String
            returns(0) = "" : returns(1) = ""
            ' Any empty key stops the delete before SQL is built, so an empty key can never widen
            ' it to more rows. A key that is Nothing throws on .Length.
            If pDossierID.Length = 0 Or pPersonID.Length = 0 Or pGruppeID.Length = 0 Then
                returns(0) = "Schlüsselwerte nicht bekannt."
            Else
                stmt = "DELETE FROM sh_Einkommen"
                stmt &= " WHERE ID='" & SqlText(pDossierID) & "'"
                stmt &= " AND ADRESSID='" & SqlText(pPersonID) & "'"
                stmt &= " AND GRUPPE='" & SqlText(pGruppeID) & "'"
                ' stmt is reused to hold the executor's result, which is an empty string when the
                ' statement succeeds.
                stmt = gecko.[lib].Data.Db.DbsExecuteNoneQuery(stmt, connectString)
                If stmt.Length <> 0 Then
                    returns(0) = "Position konnte nicht gelöscht werden."
                    returns(1) = stmt
                    Return returns
                End If

            End If
            Return returns
        End Function
#End Region

    End Class

End Namespace
