Option Explicit On 
Option Strict On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports gecko.lib.Runtime
Imports gecko.lib.Data
Imports gecko.lib.Sozialhilfe

Namespace Sozialhilfe
''' <summary>
''' Reads, sums, saves and deletes the per-dossier need amounts held in sh_Bedarf. Each row is keyed
''' by dossier ID, group and need type (BEDARFSART_ID). Item maps one row, ItemsCollection holds
''' them, and Items loads them and totals them. The shared methods are the entry points used without
''' an instance.
''' </summary>
Public Class Bedarf

#Region "Table properties and constants"
    ''' <summary>
    ''' Only Item.Save uses this constant. Read, LoadItems and Delete spell "sh_Bedarf" literally in
    ''' their SQL, so renaming the table means changing both places.
    ''' </summary>
    Private Const cTableName = "sh_Bedarf"
    ''' <summary>
    ''' Column-name constants shared by collectData and Save. The unused Dummy field is there
    ''' because a VB Structure must declare at least one instance member.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String

        Public Const ID As String = "ID"             'DossierID
        Public Const DOSSIERNR As String = "DOSSIERNR"
        Public Const VERSION As String = "VERSION"    'VersionsNr
        Public Const BEDARFSART_ID As String = "BEDARFSART_ID"  'Id Bedarfsart (s. Typen)
        Public Const STATUS As String = "STATUS"     'Status (0= Rechengrösse)
        Public Const BETRAG As String = "BETRAG"     'Betrag
        Public Const GRUPPE As String = "GRUPPE"  'Gruppe

    End Structure
    ''' <summary>
    ''' String codes for the two rule sets. They are held as strings because Gruppe is a string
    ''' everywhere in this class. Dummy satisfies the same Structure rule as in DefTbl.
    ''' </summary>
    Public Structure GruppenCd
        Public dummy As String
        Public Const Skos As String = "0"
        Public Const Skos2005 As String = "1"
    End Structure
#End Region

#Region "Ausgabeart-Typen"
    ''' <summary>
    ''' These values are the BEDARFSART_ID codes. LoadBedarfskonten turns them into strings with
    ''' CStr, so Sanktion becomes "14". Items.Read compares BedarfsArtID against the literals "14"
    ''' and "17", so renumbering Sanktion or EFB_Total would silently change BruttoBedarf. Codes 4,
    ''' 5 and 8 to 12 are used by both account lists.
    ''' </summary>
    Enum AusgabeartCd
        Grundbedarf_I = 1
        Grundbedarf_I_Zuschlag = 2
        Grundbedarf_II = 3
        Erwerbsunkosten_Pauschal = 6
        Erwerbsunkosten_Speziell = 7
        Grundbedarf_SkosRev = 13  'Skos revidiert
        Sanktion = 14
        IZ_MIZ_Total = 15
        IZ_IZU_Total = 16
        EFB_Total = 17

        Erwerbsunkosten_Effektiv = 18

        Wohnkosten = 4
        MedizinGrundversorgung = 5
        Kinderbetreuung = 8
        Schule = 9
        Therapie = 10
        Sackgeld = 11
        WeitereLeistungen = 12
    End Enum
#End Region

#Region "Collection properties and methos"
    ''' <summary>
    ''' Typed wrapper over CollectionBase. Add is Friend, so code outside the assembly can read and
    ''' replace entries but cannot append them. The indexer's DirectCast throws if a non-Item was
    ''' stored through the base IList.
    ''' </summary>
    Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return DirectCast(List.Item(index), Item)
            End Get
            Set(ByVal Value As Item)
                List.Item(index) = Value
            End Set
        End Property

        '------------------
        ' Function: Add
        '------------------
        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function
    End Class
#End Region

#Region "Class Properties and  Methods"

    ''' <summary>
    ''' One sh_Bedarf row. All key values are kept as strings and stay "" until set or loaded.
    ''' </summary>
    Public Class Item

        Private _dossierID As String
        Private _dossierNr As String
        Private _versionNr As String
        Private _gruppe As String
        Private _bedarfsArtID As String
        Private _status As String
        Private _betrag As Double
        ''' <summary>
        ''' The change date and user are filled only by collectData, from MDATUM and BENUTZER. They
        ''' are never written by Save. After the parameterless constructor they remain Nothing.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

#Region "Properties"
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
        Public Property Gruppe() As String
            Get
                Return _gruppe
            End Get
            Set(ByVal Value As String)
                _gruppe = Value
            End Set
        End Property
        Public Property BedarfsArtID() As String
            Get
                Return _bedarfsArtID
            End Get
            Set(ByVal Value As String)
                _bedarfsArtID = Value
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
        Public Property Betrag() As Double
            Get
                Return _betrag
            End Get
            Set(ByVal Value As Double)
                _betrag = Value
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
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Initialising every string to "" lets Save call .Length without a Nothing check.
        ''' </summary>
        Public Sub New()
            _dossierID = ""
            _dossierNr = ""
            _versionNr = ""
            _gruppe = ""
            _bedarfsArtID = ""
            _status = ""
            _betrag = 0

        End Sub
        ''' <summary>
        ''' The defaults are set before collectData so that Betrag stays 0 when the row's BETRAG
        ''' value is not numeric.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)
            _dossierID = ""
            _dossierNr = ""
            _versionNr = ""
            _gruppe = ""
            _bedarfsArtID = ""
            _status = ""
            _betrag = 0

            collectData(dr)

        End Sub

#End Region

#Region "Get and translate data"
        ''' <summary>
        ''' The row must contain MDATUM and BENUTZER as well as the DefTbl columns, otherwise
        ''' DataRow.Item throws. Read's "sh_Bedarf.*" supplies them. The three-column table from
        ''' LoadItems does not, so its rows cannot be passed here.
        ''' </summary>
        Private Sub collectData(ByVal dr As DataRow)
            Dim tmpValue As String

            _dossierID = Check.IsVar(dr.Item(Bedarf.DefTbl.ID))
            _dossierNr = Check.IsVar(dr.Item(Bedarf.DefTbl.DOSSIERNR))
            _versionNr = Check.IsVar(dr.Item(Bedarf.DefTbl.VERSION))
            _gruppe = Check.IsVar(dr.Item(Bedarf.DefTbl.GRUPPE))
            _bedarfsArtID = Check.IsVar(dr.Item(Bedarf.DefTbl.BEDARFSART_ID))
            _status = Check.IsVar(dr.Item(Bedarf.DefTbl.STATUS))

            ' The amount is read as a string through Check.IsVar and converted only if
            ' Check.IsNumeric accepts it. Otherwise _betrag keeps whatever value it already had.
            tmpValue = Check.IsVar(dr.Item(Bedarf.DefTbl.BETRAG))
            If Check.IsNumeric(tmpValue) Then
                _betrag = CDbl(tmpValue)
            End If
            _mutiertAm = Check.IsVar(dr.Item("MDATUM"))
            _mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))
        End Sub
#End Region

#Region "Update / Add Record"
        ''' <summary>
        ''' Returns a German message when a required key field is empty, otherwise the string
        ''' returned by Db.RecAdd. Callers therefore have to inspect the returned text.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            Dim err As String

            ' Checks run in this order and the first empty field wins. Gruppe is not checked, so a
            ' row can be written with an empty group.
            If _dossierID.Length = 0 Then
                Return ("ID DOSSIER nicht definiert")
            End If
            If _dossierNr.Length = 0 Then
                Return ("DOSSIERNR nicht definiert")
            End If
            If _versionNr.Length = 0 Then
                Return ("VERSION nicht definiert")
            End If
            If _bedarfsArtID.Length = 0 Then
                Return ("ID BEDARFSART nicht definiert")
            End If
            ' Any nonzero amount forces status "1". A zero amount leaves the status as it was: ""
            ' for a new item, or the loaded value, so a loaded "1" stays "1" even when Betrag
            ' becomes 0.
            If _betrag <> 0 Then
                _status = "1"
            End If

            Dim Key(2), Value(2) As String
            Dim tmpField(6), tmpValue(6) As String

            Key(0) = Bedarf.DefTbl.ID
            Key(1) = Bedarf.DefTbl.GRUPPE
            Key(2) = Bedarf.DefTbl.BEDARFSART_ID

            Value(0) = _dossierID
            Value(1) = _gruppe
            Value(2) = _bedarfsArtID

            ' tmpField and tmpValue are parallel arrays matched by index. Adding a column means
            ' enlarging both declarations and filling the same slot in each.
            tmpField(0) = Bedarf.DefTbl.ID
            tmpField(1) = Bedarf.DefTbl.DOSSIERNR
            tmpField(2) = Bedarf.DefTbl.VERSION
            tmpField(3) = Bedarf.DefTbl.GRUPPE
            tmpField(4) = Bedarf.DefTbl.BEDARFSART_ID
            tmpField(5) = Bedarf.DefTbl.BETRAG
            tmpField(6) = Bedarf.DefTbl.STATUS


            tmpValue(0) = _dossierID
            tmpValue(1) = _dossierNr
            tmpValue(2) = _versionNr
            tmpValue(3) = _gruppe
            tmpValue(4) = _bedarfsArtID
            ' Double.ToString formats with the current culture. The text passed on therefore
            ' depends on the thread's regional settings.
            tmpValue(5) = _betrag.ToString
            tmpValue(6) = _status

            err = ""
            err = Db.RecAdd(cTableName, tmpField, tmpValue, benutzerID, connectString, False)

            Return (err)
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Holds the loaded rows and the running gross total BruttoBedarf. The total is never reset, so
    ''' calling Read twice on one instance appends the rows again and adds their amounts a second
    ''' time.
    ''' </summary>
    Public Class Items
        Private _bruttoBedarf As Double
        Private _Items As ItemsCollection

        Public ReadOnly Property BruttoBedarf() As Double
            Get
                Return _bruttoBedarf
            End Get
        End Property

        ''' <summary>
        ''' Replacing the collection through this setter does not recalculate BruttoBedarf.
        ''' </summary>
        Property List() As ItemsCollection
            Get
                Return _Items
            End Get
            Set(ByVal Value As ItemsCollection)
                _Items = Value
            End Set
        End Property

        Public Sub New()
            _bruttoBedarf = 0
            _Items = New ItemsCollection()
        End Sub

        ''' <summary>
        ''' filterExpression is appended verbatim after "And", so callers must escape quotes
        ''' themselves, as GetItems does. An empty sortExpression falls back to ordering by
        ''' BEDARFSART_ID.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            If sortExpression.Length = 0 Then
                sortExpression = "sh_Bedarf.BEDARFSART_ID"
            End If

            Dim sqlStr As String
            Dim dt As DataTable

            sqlStr = "SELECT sh_Bedarf.*,  "
            sqlStr &= "sh_Dossier.BEREICH, sh_Dossier.FALLID, sh_Dossier.ZNR"
            sqlStr &= " From sh_Bedarf, sh_Dossier"
            ' The inner join on ID drops any sh_Bedarf row that has no matching sh_Dossier row.
            sqlStr &= " WHERE (sh_Bedarf.ID=sh_Dossier.ID)"
            If filterExpression.Length <> 0 Then
                sqlStr &= " And " & filterExpression
            End If
            sqlStr &= " Order By " & sortExpression

            ' If no table comes back, both the list and the total are left unchanged.
            dt = Db.GetDataTable(sqlStr, connectString, Db.ConnectionType.Missing)

            If Not dt Is Nothing Then
                Dim dr As DataRow
                Dim T As Item
                For Each dr In dt.Rows
                    T = New Item(dr)
                    Me.List.Add(T)
                    ' Sanktion (14) is subtracted, EFB_Total (17) is skipped, and every other type
                    ' is added. For example, rows 13:1000, 14:100, 17:400 and 4:800 give 1000 −
                    ' 100 + 800 = 1700.
                    If T.BedarfsArtID = "14" Then
                        _bruttoBedarf += (T.Betrag * -1)
                    ElseIf T.BedarfsArtID = "17" Then
                    Else
                        _bruttoBedarf += T.Betrag
                    End If
                Next
            End If
        End Sub

    End Class
#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Builds the selectable account list as myItems entries, each holding the code string, a label
    ''' and "". The revised variant adds 13 entries and the older variant 12. Both share codes 4, 5
    ''' and 8 to 12, but only the revised list contains 13 to 18 and only the older one contains 1
    ''' to 3, 6 and 7.
    ''' </summary>
    Public Shared Function LoadBedarfskonten(ByVal pAnwendungSkos2005Revidiert As Boolean) As ArrayList
        Dim arrItems As ArrayList
        arrItems = New ArrayList

        If pAnwendungSkos2005Revidiert = True Then
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Grundbedarf_SkosRev), "(15.0413) Grundbedarf", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Sanktion), "(15.0414) Minus: Sanktion", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Wohnkosten), "(15.0404) Angerechnete Miet-/Wohnkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.MedizinGrundversorgung), "(15.0405) Medizinische Grundversorgung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Erwerbsunkosten_Effektiv), "(15.0418) Effektive Erwerbsunkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Kinderbetreuung), "(15.0408) Kosten für Kinderbetreuung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Schule), "(15.0409) Schule und Erstausbildung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Therapie), "(15.0410) Therapie-, Klinik- oder Heimkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Sackgeld), "(15.0411) Pauschale f. Personen in stationären Einrichtungen", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.WeitereLeistungen), "(15.0412) Weitere sonstige Leistungen", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.IZ_MIZ_Total), "(15.0415) Total der Minimalen Integrationszulagen (MIZ)", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.IZ_IZU_Total), "(15.0416) Total Integrationszulage Nichterwerbstätige (IZU)", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.EFB_Total), "(15.0417) Total der Einkommensfreibeträge EFB", ""))
        Else
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Grundbedarf_I), "(15.0401) Grundbedarf I", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Grundbedarf_I_Zuschlag), "(15.0402) Zuschlag zum Grundbedarf I", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Grundbedarf_II), "(15.0403) Grundbedarf II", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Wohnkosten), "(15.0404) Angerechnete Miet-/Wohnkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.MedizinGrundversorgung), "(15.0405) Medizinische Grundversorgung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Erwerbsunkosten_Pauschal), "(15.0406) Allg. Erwerbsunkosten (Pauschale)", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Erwerbsunkosten_Speziell), "(15.0407) Spezielle Erwerbsunkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Kinderbetreuung), "(15.0408) Kosten für Kinderbetreuung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Schule), "(15.0409) Schule und Erstausbildung", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Therapie), "(15.0410) Therapie-, Klinik- oder Heimkosten", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.Sackgeld), "(15.0411) Pauschale f. Personen in stationären Einrichtungen", ""))
            arrItems.Add(New myItems(CStr(Bedarf.AusgabeartCd.WeitereLeistungen), "(15.0412) Weitere sonstige Leistungen", ""))
        End If

        Return arrItems
    End Function
    ''' <summary>
    ''' Returns the raw table with only BEDARFSART_ID, STATUS and BETRAG for one dossier and group.
    ''' There is no join and no ORDER BY. Single quotes in the parameters are doubled before being
    ''' embedded in the SQL literal.
    ''' </summary>
    Public Shared Function LoadItems(ByVal pDossierID As String, ByVal pGruppeID As String, ByVal connectString As String) As DataTable
        Dim sqlstr As String
        Dim dt As DataTable

        sqlstr = "SELECT BEDARFSART_ID, STATUS, BETRAG FROM sh_Bedarf"
        sqlstr &= " WHERE ID='" & Replace(pDossierID, "'", "''") & "'"
        sqlstr &= " AND GRUPPE='" & Replace(pGruppeID, "'", "''") & "'"

        dt = Db.GetDataTable(sqlstr, connectString, Db.ConnectionType.Missing)

        Return dt
    End Function

    ''' <summary>
    ''' Each call creates a new Items, so BruttoBedarf starts at 0. The filter is escaped here
    ''' because Read inserts it unchanged, and the empty sort argument selects Read's default
    ''' ordering.
    ''' </summary>
    Public Shared Function GetItems(ByVal pDossierID As String, ByVal pGruppeID As String, ByVal connectString As String) As Items
        Dim filterExpression As String

        filterExpression = "sh_Bedarf.ID='" & Replace(pDossierID, "'", "''") & "'"
        filterExpression &= " AND sh_Bedarf.GRUPPE='" & Replace(pGruppeID, "'", "''") & "'"

        Dim T As New Items
        T.Read(filterExpression, "", connectString)

        Return T
    End Function

    ''' <summary>
    ''' Returns a two-element array: index 0 holds a German message for the user, index 1 the
    ''' database error text, and both are "" when Db.DbsExecuteNoneQuery returns an empty string.
    ''' All groups and need types of the dossier are deleted. An empty ID returns early, so no
    ''' DELETE without a key is ever sent.
    ''' </summary>
    Public Shared Function Delete(ByVal pDossierID As String, ByVal connectString As String) As String()
        Dim result() As String = {"", ""}
        Dim errStr As String
        Dim sqlStr As String

        If pDossierID.Length = 0 Then
            result(0) = "Schlüsselwerte nicht bekannt."
            Return result
        End If

        sqlStr = "DELETE FROM sh_Bedarf"
        sqlStr &= " WHERE ID='" & Replace(pDossierID, "'", "''") & "'"
        errStr = Db.DbsExecuteNoneQuery(sqlStr, connectString)
        If errStr.Length <> 0 Then
            result(0) = "Positionen konnte nicht gelöscht werden."
            result(1) = errStr
            Return result
        End If

        Return result
    End Function
#End Region

End Class
End Namespace
