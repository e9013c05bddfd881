' Records bookings in sh_FibuImport and reads them back. An instance carries user login, area and
' connection, and AddBuchung copies them into a new Item together with dossier data and saves it
' as a new row. The shared HatBuchung tests whether a booking with the same key values already
' exists, and SetVerbucht1 sets VERBUCHT to '1' for one row. Item maps one row in both directions:
' CollectData fills it from a DataRow, and Save writes it with derived date columns. Items.Read
' runs a filtered, sorted select and appends the resulting Item objects to its ItemsCollection.
Namespace Sozialhilfe
''' <summary>''' übergangs ZUÄHLUNG IM SH TABELLE'''
''' </summary>
Public Class FibuImport

    ''' <summary>
    ''' Target table of Item.Save; the shared SQL in this class names sh_FibuImport literally.
    ''' </summary>
    Private Const cTableName As String = "sh_FibuImport"

#Region "MEMBERS"
    ''' <summary>
    ''' These three values are set only by the constructor. AddBuchung uses them for the new row's
    ''' AREAID, the saving user and the connection.
    ''' </summary>
    Private mUserLogin As String = ""
    Private mConnectString As String = ""
    Private mAreaID As String = ""
#End Region


#Region "PROPERTIES"
#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' No value is checked here. An empty areaID shows up only later, when Item.Save rejects the
    ''' booking with "MANDANT nicht definiert".
    ''' </summary>
    Sub New(ByVal userLogin As String, ByVal areaID As String, ByVal connectString As String)
        mUserLogin = userLogin
        mAreaID = areaID
        mConnectString = connectString
    End Sub

#End Region


    ''' <summary>'''   Buchung vorhanden?
    ''' </summary>
    Public Shared Function HatBuchung(ByVal pDossierID As String _
                                     , ByVal pBuchungsTyp As String _
                                     , ByVal pKontoID As String _
                                     , ByVal pBuchungsDatum As Date _
                                     , ByVal pBetrag As Double _
                                     , ByVal pAreaID As String _
                                     , ByVal connectString As String) As Boolean

        ' True when at least one row whose LC is not 'J' matches type, dossier, account, booking
        ' date, amount and area. The date is compared as dd.MM.yyyy text, and the amount goes in
        ' unquoted through Double.ToString, which uses the current culture's decimal separator.
        ' This is a shared function, so the area comes from pAreaID and not from an instance.
        HatBuchung = False

        Dim mSql As String = ""
        mSql = "SELECT LC"
        mSql &= " FROM sh_FibuImport"
        mSql &= " WHERE TYP='" & Replace(pBuchungsTyp, "'", "''") & "'"
        mSql &= " AND DOSSIER_ID='" & Replace(pDossierID, "'", "''") & "'"
        mSql &= " AND KONTO='" & Replace(pKontoID, "'", "''") & "'"
        mSql &= " AND BUCHDT='" & pBuchungsDatum.ToString("dd.MM.yyyy") & "'"
        mSql &= " AND BETRAG=" & pBetrag.ToString
        mSql &= " AND AREAID='" & Replace(pAreaID, "'", "''") & "'"
        mSql &= " AND LC<>'J'"

        ' Any returned row counts as an existing booking; a Nothing list leaves the result False.
        Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mSql, connectString)
        If Not myList Is Nothing Then
            If myList.Count Then
                HatBuchung = True
            End If
        End If

    End Function

    ''' <summary>'''  data hinzufügen
    ''' </summary>
    Public Function AddBuchung(ByVal pDossier As Buchhaltung.GetDossierInfoResult _
                               , ByVal pDebitorAdressID As String _
                               , ByVal pBuchungsTyp As String _
                               , ByVal pKontoID As String _
                               , ByVal pKlientenkontoFremd As String _
                               , ByVal pBuchungsDatum As Date _
                               , ByVal pBetrag As Double _
                               , ByVal pBuchungsText As String) As String

        ' Builds and saves one new booking, and the result is Save's message, empty on success.
        ' The ID comes from GetNewID and the area from the instance. DossierID, DossierNr,
        ' VersionNr, FallBereichID, FallID and FallZNR come from pDossier. Both dates are stored
        ' as dd.MM.yyyy text, with DatumImport set to today. AddBuchung itself does not call
        ' HatBuchung, so every call inserts a row if Save's checks pass.
        Dim myItem As Item = New Item

        With myItem
            .BuchungsID = gecko.lib.Data.Db.GetNewID()
            .AreaID = mAreaID
            .DossierID = pDossier.DossierID
            .DossierNr = pDossier.DossierNr
            .VersionNr = pDossier.DossierVersion
            .FallBereichID = pDossier.FallBereichID
            .FallID = pDossier.FallID
            .FallZNR = pDossier.FallZNR
            .AdressID = pDebitorAdressID
            .BuchungsTyp = pBuchungsTyp
            .KontoFIBU1 = pKontoID
            .KlientenkontoFremd = pKlientenkontoFremd
            .BuchungsDatum = pBuchungsDatum.ToString("dd.MM.yyyy")
            .Betrag = pBetrag
            .BuchungsText = pBuchungsText
            .DatumImport = Date.Today.ToString("dd.MM.yyyy")
        End With

        ' Save runs with the login and connection given to the constructor.
        AddBuchung = myItem.Save(mUserLogin, mConnectString)

    End Function

    ''' <summary>'''  VERBUCHEN
    ''' </summary>
    Public Shared Function SetVerbucht1(ByVal pImportID As String, ByVal connectString As String) As String

        ' Sets VERBUCHT to '1' for the row whose ID matches, without a condition on LC. It returns
        ' whatever DbsExecuteNoneQuery returns.
        Dim mSql As String = "UPDATE sh_FibuImport"
        mSql &= " SET VERBUCHT='1'"
        mSql &= " WHERE ID='" & Replace(pImportID, "'", "''") & "'"
        SetVerbucht1 = gecko.lib.Data.Db.DbsExecuteNoneQuery(mSql, connectString)

    End Function


#Region "ITEM"

    ''' <summary>
    ''' One booking row. The setters store values unchanged, and validation and derived columns
    ''' happen only in Save. MutiertAm and MutiertDurch are read-only and get their values only
    ''' through CollectData.
    ''' </summary>
    Public Class Item

#Region "MEMBERS"
        Private _buchungsID As String = ""
        Private _areaID As String = ""
        Private _dossierID As String = ""
        Private _dossierNr As String = ""
        Private _versionNr As String = ""

        Private _fallID As String = ""
        Private _fallZNR As String = ""
        Private _fallBereichID As String = ""
        Private _adressID As String = ""
        Private _klientenKonto_Fremd As String = ""
        Private _buchungsTyp As String = ""
        Private _kontoFIBU As String = ""
        ''' <summary>
        ''' Kept as text. Save converts it with CType to a DateTime, so it must be text that
        ''' converts to a date under the current culture.
        ''' </summary>
        Private _buchungsDatum As String = ""
        Private _buchungsText As String = ""
        ''' <summary>
        ''' Defaults to 0 and stays 0 when CollectData finds a non-numeric BETRAG.
        ''' </summary>
        Private _betrag As Double = 0
        Private _verbucht As Boolean = False
        Private _datumImport As String = ""

        ''' <summary>
        ''' Nothing until CollectData fills them from MDATUM and BENUTZER; an item built with the
        ''' empty constructor keeps them Nothing.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String
#End Region

#Region "PROPERTIES"
        Public Property BuchungsID() As String
            Get
                Return _buchungsID
            End Get
            Set(ByVal Value As String)
                _buchungsID = Value
            End Set
        End Property

        Public Property AreaID() As String
            Get
                Return _areaID
            End Get
            Set(value As String)
                _areaID = value
            End Set
        End Property
        Public Property DossierID() As String
            Get
                Return _dossierID
            End Get
            Set(ByVal Value As String)
                _dossierID = Value
            End Set
        End Property

        Public Property VersionNr() As String
            Get
                Return _versionNr
            End Get
            Set(value As String)
                _versionNr = value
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

        Public Property FallID() As String
            Get
                Return _fallID
            End Get
            Set(ByVal Value As String)
                _fallID = Value
            End Set
        End Property

        Public Property FallZNR() As String
            Get
                Return _fallZNR
            End Get
            Set(ByVal Value As String)
                _fallZNR = Value
            End Set
        End Property

        Public Property FallBereichID() As String
            Get
                Return _fallBereichID
            End Get
            Set(ByVal Value As String)
                _fallBereichID = Value
            End Set
        End Property

        Public Property AdressID() As String
            Get
                Return _adressID
            End Get
            Set(ByVal Value As String)
                _adressID = Value
            End Set
        End Property


        Public Property BuchungsTyp() As String
            Get
                Return _buchungsTyp
            End Get
            Set(ByVal Value As String)
                _buchungsTyp = Value
            End Set
        End Property

        ''' <summary>
        ''' Backed by _kontoFIBU, which is read from and written to the column KONTO.
        ''' </summary>
        Public Property KontoFIBU1() As String
            Get
                Return _kontoFIBU
            End Get
            Set(ByVal Value As String)
                _kontoFIBU = Value
            End Set
        End Property

        Public Property KlientenkontoFremd() As String
            Get
                Return _klientenKonto_Fremd
            End Get
            Set(ByVal Value As String)
                _klientenKonto_Fremd = Value
            End Set
        End Property
        Public Property BuchungsDatum() As String
            Get
                Return _buchungsDatum
            End Get
            Set(ByVal Value As String)
                _buchungsDatum = Value
            End Set
        End Property

        Public Property BuchungsText() As String
            Get
                Return _buchungsText
            End Get
            Set(ByVal Value As String)
                _buchungsText = Value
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

        Public Property Verbucht() As Boolean
            Get
                Return _verbucht
            End Get
            Set(ByVal Value As Boolean)
                _verbucht = Value
            End Set
        End Property


        Public Property DatumImport() As String
            Get
                Return _datumImport
            End Get
            Set(ByVal Value As String)
                _datumImport = Value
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

#Region "CONSTRUCTOR"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fills every field from a row of sh_FibuImport. The row must carry all the columns
        ''' CollectData reads by name, because indexing a DataRow by a missing column name throws.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)
            CollectData(dr)
        End Sub

#End Region

#Region "PRIVATE Methods"

        Private Sub CollectData(ByVal dr As DataRow)
            Dim myStr As String

            _buchungsID = gecko.lib.Runtime.Check.IsVar(dr("ID"))
            _areaID = gecko.lib.Runtime.Check.IsVar(dr("AREAID"))
            _dossierID = gecko.lib.Runtime.Check.IsVar(dr("DOSSIER_ID"))
            _dossierNr = gecko.lib.Runtime.Check.IsVar(dr("DOSSIERNR"))
            _versionNr = gecko.lib.Runtime.Check.IsVar(dr("VERSION"))
            _fallID = gecko.lib.Runtime.Check.IsVar(dr("FALLID"))
            _fallZNR = gecko.lib.Runtime.Check.IsVar(dr("ZNR"))
            _fallBereichID = gecko.lib.Runtime.Check.IsVar(dr("BEREICH"))
            _adressID = gecko.lib.Runtime.Check.IsVar(dr("ADRESSID"))

            _buchungsTyp = gecko.lib.Runtime.Check.IsVar(dr("TYP"))
            _kontoFIBU = gecko.lib.Runtime.Check.IsVar(dr("KONTO"))
            _klientenKonto_Fremd = gecko.lib.Runtime.Check.IsVar(dr("KLIENTENKONTO_FREMD"))
            _buchungsDatum = gecko.lib.Runtime.Check.IsVar(dr("BUCHDT"))
            _buchungsText = gecko.lib.Runtime.Check.IsVar(dr("BUCHTXT"))
            _datumImport = gecko.lib.Runtime.Check.IsVar(dr("DDATIMP"))

            ' BETRAG is read as text first. Only text that Check.IsNumeric accepts is converted
            ' with CDbl; anything else leaves _betrag unchanged, which is 0 for a new item.
            myStr = gecko.lib.Runtime.Check.IsVar(dr("BETRAG"))
            If gecko.lib.Runtime.Check.IsNumeric(myStr) Then
                _betrag = CDbl(myStr)
            End If

            ' Only the exact text "1" counts as booked. "0", an empty value or any other text
            ' leaves _verbucht False.
            myStr = gecko.lib.Runtime.Check.IsVar(dr("VERBUCHT"))
            If myStr = "1" Then
                _verbucht = True
            End If

            _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr("MDATUM"))
            _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr("BENUTZER"))

        End Sub

#End Region

#Region "PUBLIC Methods"

        ''' <summary>
        ''' Always inserts through RecAdd; there is no update path. The checks run in the order
        ''' area, dossier ID, dossier number, version, address ID and booking type, and the first
        ''' empty one returns its message. BuchungsID is not among the checked fields.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

            If _areaID.Length = 0 Then
                Return "MANDANT nicht definiert"
            ElseIf _dossierID.Length = 0 Then
                Return "ID DOSSIER nicht definiert"
            ElseIf _dossierNr.Length = 0 Then
                Return "DOSSIERNR nicht definiert"
            ElseIf _versionNr.Length = 0 Then
                Return "VERSION nicht definiert"
            ElseIf _adressID.Length = 0 Then
                Return "ID KONTAKT nicht definiert"
            ElseIf _buchungsTyp.Length = 0 Then
                Return "TYP Buchung nicht definiert"
            End If

            Dim fehlertext As String
            Dim fields() As String
            Dim values() As String
            Dim pkFld() As String = {"ID"}
            Dim pkWert() As String = {_buchungsID}

            ' ReDim to 19 gives indices 0 to 19, which is 20 columns. Fields and values are paired
            ' by position, so a new column needs an entry at the same index in both arrays and a
            ' larger ReDim.
            ReDim fields(19)
            ReDim values(19)

            fields(0) = "ID"
            fields(1) = "DOSSIER_ID"
            fields(2) = "DOSSIERNR"
            fields(3) = "VERSION"
            fields(4) = "BEREICH"
            fields(5) = "FALLID"
            fields(6) = "ZNR"
            fields(7) = "ADRESSID"
            fields(8) = "KONTO"
            fields(9) = "TYP"
            fields(10) = "BUCHDT"
            fields(11) = "BUCHTXT"
            fields(12) = "DDATIMP"
            fields(13) = "BETRAG"
            fields(14) = "KLIENTENKONTO_FREMD"
            fields(15) = "VERBUCHT"
            fields(16) = "DATSORT"
            fields(17) = "JAHR"
            fields(18) = "MONAT"
            fields(19) = "AREAID"

            values(0) = _buchungsID
            values(1) = _dossierID
            values(2) = _dossierNr
            values(3) = _versionNr

            values(4) = _fallBereichID
            values(5) = _fallID
            values(6) = _fallZNR
            values(7) = _adressID
            values(8) = _kontoFIBU
            values(9) = _buchungsTyp

            values(10) = _buchungsDatum
            values(11) = _buchungsText
            values(12) = _datumImport
            ' Double.ToString formats the amount with the current culture.
            values(13) = _betrag.ToString
            values(14) = _klientenKonto_Fremd
            ' VERBUCHT is written as "0" whatever the Verbucht property holds, so a new row starts
            ' unbooked until SetVerbucht1 changes it.
            values(15) = "0"
            ' DATSORT, JAHR and MONAT are derived from the booking date text. MONAT is padded to
            ' two digits, e.g. month 3 gives "03" and month 11 stays "11". If _buchungsDatum
            ' cannot be converted to a date, the CType calls throw, and Save ends with an
            ' exception instead of a message.
            values(16) = gecko.lib.Runtime.gFormat.ConvDatum(_buchungsDatum, True)
            values(17) = CType(_buchungsDatum, DateTime).Year.ToString
            values(18) = CType(_buchungsDatum, DateTime).Month.ToString.PadLeft(2, "0"c)
            values(19) = _areaID

            ' An error text from RecAdd is passed back as it is; an empty text means the row was
            ' added.
            fehlertext = gecko.lib.Data.Db.RecAdd(cTableName, fields, values, benutzerID, connectString, False)
            If fehlertext.Length Then Return fehlertext

            Return fehlertext
        End Function

#End Region

    End Class


#End Region

#Region "ITEMS"

    ''' <summary>
    ''' Loads rows into List. Read appends, so calling it twice on one instance keeps the rows from
    ''' the first call.
    ''' </summary>
    Public Class Items

#Region "MEMBERS"
        ''' <summary>
        ''' Created empty with each Items instance; the List setter can replace it with another
        ''' collection.
        ''' </summary>
        Private _Items As New ItemsCollection
#End Region

#Region "PROPERTIES"
        Public Property List() As ItemsCollection
            Get
                Return _Items
            End Get
            Set(ByVal Value As ItemsCollection)
                _Items = Value
            End Set
        End Property
#End Region

#Region "PRIVATE Methods"

#End Region

#Region "PUBLIC Methods"
        ''' <summary>
        ''' Builds SELECT sh_FibuImport.* with an optional WHERE and ORDER BY taken verbatim from
        ''' the arguments, and an empty string leaves that clause out. For example, filter
        ''' "VERBUCHT='0'" and sort "BUCHDT" give "... From sh_FibuImport WHERE VERBUCHT='0' Order
        ''' By BUCHDT". Each returned row becomes an Item through CollectData, and a Nothing table
        ''' adds nothing.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim mySql As String
            Dim myTable As DataTable
            Dim dr As DataRow
            Dim myItem As Item

            mySql = "Select sh_FibuImport.* "
            mySql &= " From sh_FibuImport"

            If filterExpression.Length Then
                mySql &= " WHERE " & filterExpression
            End If
            If sortExpression.Length Then
                mySql &= " Order By " & sortExpression
            End If

            myTable = gecko.lib.Data.Db.GetDataTable(mySql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If Not myTable Is Nothing Then
                For Each dr In myTable.Rows
                    myItem = New Item(dr)
                    List.Add(myItem)
                Next
            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase: the indexer casts stored objects to Item. Add is Friend,
    ''' so only code in the same assembly can call it.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        ''' <summary>
        ''' The index must lie between 0 and Count - 1; otherwise CollectionBase throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return CType(List(index), Item)
            End Get
            Set(ByVal Value As Item)
                List(index) = Value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function

    End Class

#End Region

#Region "DefTbl"

    ''' <summary>
    ''' Column-name constants for sh_FibuImport. The private field satisfies VB's rule that a
    ''' structure must declare an instance member.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID = "ID"
        Public Const AREAID = "AREAID"
        Public Const DOSSIER_ID = "DOSSIER_ID"
        Public Const DOSSIERNR = "DOSSIERNR"
        Public Const VERSION = "VERSION"
        Public Const BEREICH = "BEREICH"
        Public Const FALLID = "FALLID"
        Public Const ZNR = "ZNR"
        Public Const ADRESSID = "ADRESSID"
        Public Const KLIENTENKONTO_FREMD = "KLIENTENKONTO_FREMD"
        Public Const TYP = "TYP"
        Public Const KONTO = "KONTO"
        Public Const BETRAG = "BETRAG"
        Public Const BUCHTXT = "BUCHTXT"
        Public Const BUCHDT = "BUCHDT"
        Public Const DATSORT = "DATSORT"
        Public Const JAHR = "JAHR"
        Public Const MONAT = "MONAT"
        Public Const VERBUCHT = "VERBUCHT"
        Public Const DDATIMP = "DDATIMP"
        Public Const FIBU_ID = "FIBU_ID"
    End Structure

#End Region

End Class
End Namespace
