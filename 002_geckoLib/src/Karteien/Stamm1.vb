' Lists, checks and saves records of the Stamm table, keyed by TYP and ID and, for some types,
' BEREICH. ToTable and ToList both call the private Read query for one TYP and an optional
' BEREICH. When only active records are wanted, each caller filters the rows by their
' GULTIGVON/GULTIGBIS values through Validation.StammSatzIsValid. Save1 works on an instance whose
' public fields have been filled by the caller. It checks them, replaces blanks with stored
' defaults in place, then writes the record through UpdateRow under the shared SQL Server provider
' setting.
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Namespace Karteien
Public Class Stamm1
    'Konstruktor
    Public Sub New()
        ' Every string field starts empty rather than Nothing, because Save1 calls Length and
        ' ToUpper on these fields and would throw on Nothing.
        TYP = String.Empty
        BereichID = String.Empty
        ID = String.Empty
        Bezeichnung = String.Empty
        FibuKto = String.Empty
        Verrechnung = String.Empty
        ' The rate starts as "0", the same fallback Save1 writes when the value does not pass
        ' Validation.IsDouble.
        VerrechnungsSatz = "0"
        Gruppe1 = String.Empty
        Gruppe2 = String.Empty
        Gruppe3 = String.Empty
        KoreKontierung = String.Empty
        KoreKonto = String.Empty
        StandardAuftrag = String.Empty
        MengenEinheit = String.Empty
        GültigVon = String.Empty
        GültigBis = String.Empty
        Inaktiv = False
    End Sub

    Public TYP As String
    Public BereichID As String
    Public ID As String
    Public Bezeichnung As String
    Public FibuKto As String
    Public Verrechnung As String
    Public VerrechnungsSatz As String
    Public Gruppe1 As String
    Public Gruppe2 As String
    Public Gruppe3 As String
    Public KoreKontierung As String
    Public KoreKonto As String
    Public StandardAuftrag As String
    Public MengenEinheit As String
    Public GültigVon As String
    Public GültigBis As String
    Public Inaktiv As Boolean

    ''' <summary>
    ''' Every query and update in this class goes through the SQL Server provider.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

    Structure DefTbl

        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, so this field lets
        ''' DefTbl exist as a holder for the Stamm column-name constants below.
        ''' </summary>
        Private Dummy As String


        Const TYP As String = "TYP"
        Const ID As String = "ID"
        Const BEREICH As String = "BEREICH"
        Const BEZ As String = "BEZ"
        Const FIBUKTO As String = "FIBUKTO"
        Const VCODE As String = "VCODE"
        Const VSATZ As String = "VSATZ"
        Const GRUPPE1 As String = "GRUPPE1"
        Const GRUPPE2 As String = "GRUPPE2"
        Const GRUPPE3 As String = "GRUPPE3"
        Const GRUPPE4 As String = "GRUPPE4"
        Const GRUPPE5 As String = "GRUPPE5"
        Const KORE As String = "KORE"
        Const KONTO As String = "KONTO"
        Const AUFTRAG As String = "AUFTRAG"
        ''' <summary>
        ''' The constant name differs from its column name: EINHEIT maps to the column ME, which
        ''' Save1 fills from MengenEinheit.
        ''' </summary>
        Const EINHEIT As String = "ME"
        Const BASIS As String = "BASIS"
        Const TAXID As String = "TAXID"
        Const LOHNKTO As String = "LOHNKTO"
        Const GULTIGVON As String = "GULTIGVON"
        Const GULTIGBIS As String = "GULTIGBIS"
        Const STATUS As String = "STATUS"
        Const BUDGET As String = "BUDGET"
        Const URL As String = "URL"
        Const NOTIZ As String = "NOTIZ"
        Const INFO As String = "INFO"
        Const VIEWORDER As String = "VIEWORDER"
        Const BENUTZER As String = "BENUTZER"
        Const MDATUM As String = "MDATUM"
    End Structure


    ''' <summary>
    ''' Returns the raw DataTable from Read; with onlyAktive set, rows failing the validity check
    ''' are removed before the table is returned.
    ''' </summary>
    Public Shared Function ToTable(ByVal typOfItems As String _
                                   , ByVal bereichID As String _
                                   , ByVal onlyAktive As Boolean _
                                   , ByVal connectString As String _
                                   ) As DataTable
        Dim result As DataTable = Read(typOfItems _
                                , bereichID _
                                , onlyAktive _
                                , connectString _
                                )
        If Not result Is Nothing Then
            'Remove any InActive Stammdatensätze...
            If onlyAktive Then
                For Each row As DataRow In result.Rows
                    If Not Validation.StammSatzIsValid(Format.ToString(row.Item("GULTIGVON")), Format.ToString(row.Item("GULTIGBIS")), "") Then
                        ' Delete only marks the row during the loop; the AcceptChanges call below
                        ' drops the marked rows from the table.
                        row.Delete()
                    End If
                Next
                result.AcceptChanges()
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds ID/description pairs, for example for a selection list. With addNotSelected the first
    ''' pair is ("", "..."). With displayNameWithID, ID "A1" and BEZ "Alpha" give the value "Alpha
    ''' [A1]".
    ''' </summary>
    Public Shared Function ToList(ByVal typOfItems As String _
                                  , ByVal bereichID As String _
                                  , ByVal addNotSelected As Boolean _
                                  , ByVal onlyAktive As Boolean _
                                  , ByVal connectString As String _
                                  , Optional displayNameWithID As Boolean = False _
                                  ) As List(Of KeyValuePair(Of String, String))
        'item1 = ID
        'item2 = BEZ
        '--------------------------------------------------------

        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim id As String
        Dim name As String


        If addNotSelected Then result.Add(New KeyValuePair(Of String, String)("", "..."))

        Dim tbl As DataTable = Read(typOfItems _
                                , bereichID _
                                , onlyAktive _
                                , connectString _
                                )
        If Not tbl Is Nothing Then
            'Skip any InActive Stammdatensätze...
            For Each row As DataRow In tbl.Rows
                ' Unlike ToTable, inactive rows are skipped rather than deleted, so the returned
                ' list simply lacks them. When onlyAktive is False, every row is taken.
                If Not onlyAktive OrElse Validation.StammSatzIsValid(Format.ToString(row.Item("GULTIGVON")), Format.ToString(row.Item("GULTIGBIS")), "") Then
                    id = Format.ToString(row.Item("ID"))
                    name = Format.ToString(row("BEZ"))
                    If displayNameWithID Then
                        name = name & " [" & id & "]"
                    End If
                    result.Add(New KeyValuePair(Of String, String)(id, name))
                End If
            Next
            tbl.AcceptChanges()
        End If
        Return result
    End Function
    ''' <summary>
    ''' Selects ID, BEZ, BEREICH and the two validity columns for one TYP, leaving out rows whose LC
    ''' is 'J', sorted by ID.
    ''' </summary>
    Private Shared Function Read(ByVal typOfItems As String _
                                 , ByVal bereichID As String _
                                 , ByVal onlyAktive As Boolean _
                                 , ByVal connectString As String _
                                 ) As DataTable
        Dim sb As String
        '-----------------------------------------------------------------
        sb = "SELECT ID"
        sb &= ", BEZ"
        sb &= ", BEREICH"
        sb &= ", GULTIGVON"
        sb &= ", GULTIGBIS"
        sb &= " FROM Stamm"
        sb &= " WHERE LC<>'J'"
        ' The SQL is built by concatenation, so each single quote in the value is doubled to keep
        ' the string literal closed. For example, O'Neil becomes 'O''Neil'.
        sb &= " AND TYP='" & Replace(typOfItems, "'", "''") & "'"
        ' An empty bereichID drops the BEREICH filter and returns all areas of the type. A Nothing
        ' bereichID throws here on Length.
        If bereichID.Length <> 0 Then
            sb &= " AND BEREICH='" & Replace(bereichID, "'", "''") & "'"
        End If
        sb &= " ORDER BY ID"

        ' The query is passed with no parameters; which connection to use comes from connectString
        ' together with the shared provider type.
        Return GetData(sb, Nothing, connectString, pt, "", Nothing)
    End Function
    Public Shared ReadOnly Property IsExisting(ByVal strID As String _
                                               , ByVal strTYP As String _
                                               , ByVal bereichID As String _
                                               , ByVal connectString As String _
                                               ) As Boolean
        Get
            Dim whereExt As String = ""
            ' Delegates to Basis.IsExisting for the Stamm kartei with an empty where-extension,
            ' passing TYP and BEREICH along with the ID.
            Dim result As Boolean = Basis.IsExisting(Basis.typeOfKartei.Stamm _
                                                     , strID _
                                                     , whereExt _
                                                     , connectString _
                                                     , strTYP _
                                                     , bereichID _
                                                     )
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns a German error text when ID, TYP or (for types K, Z, C) BEREICH is missing;
    ''' otherwise returns the ErrorMessage of the update result. The instance fields are changed in
    ''' place by the defaulting below.
    ''' </summary>
    Public Function Save1(ByVal benutzerID As String _
                         , ByVal connectString As String _
                         ) As String

        Const errMessage1 As String = "ID nicht definiert"
        ' Or evaluates all three tests; "-" and "--" count as undefined just like an empty ID.
        If Me.ID.Length = 0 Or Me.ID = "-" Or Me.ID = "--" Then Return errMessage1

        Const errMessage2 As String = "TYP nicht definiert"
        If Me.TYP.Length = 0 Or Me.TYP = "-" Or Me.TYP = "--" Then Return errMessage2

        ' An empty description falls back to the ID, so BEZ is never stored empty.
        If Me.Bezeichnung.Length = 0 Then Me.Bezeichnung = Me.ID
        '-------------------------------------------------------------------------------
        If Me.GültigVon.Length = 0 Then
            Me.GültigVon = "-"
        Else
            ' Only values that Validation.IsDate accepts are rewritten as dd.MM.yyyy. Other
            ' non-empty text is stored unchanged, and an empty value becomes "-".
            If Validation.IsDate(Me.GültigVon) Then
                Me.GültigVon = Convert.ToDateTime(Me.GültigVon).ToString("dd.MM.yyyy")
            End If
        End If
        If Me.GültigBis.Length = 0 Then
            Me.GültigBis = "-"
        Else
            If Validation.IsDate(Me.GültigBis) Then
                Me.GültigBis = Convert.ToDateTime(Me.GültigBis).ToString("dd.MM.yyyy")
            End If
        End If

        ' Empty optional columns are stored as "-", and KORE as "N", so the row never gets empty
        ' strings for these fields.
        If Me.FibuKto.Length = 0 Then Me.FibuKto = "-"
        If Me.Gruppe1.Length = 0 Then Me.Gruppe1 = "-"
        If Me.Gruppe2.Length = 0 Then Me.Gruppe2 = "-"
        If Me.Gruppe3.Length = 0 Then Me.Gruppe3 = "-"
        If Me.KoreKontierung.Length = 0 Then Me.KoreKontierung = "N"
        If Me.KoreKonto.Length = 0 Then Me.KoreKonto = "-"
        If Me.StandardAuftrag.Length = 0 Then Me.StandardAuftrag = "-"
        If Me.MengenEinheit.Length = 0 Then Me.MengenEinheit = "-"
        ' A rate that does not pass Validation.IsDouble, including an empty one, is stored as "0".
        If Not Validation.IsDouble(Me.VerrechnungsSatz) Then Me.VerrechnungsSatz = "0"

        ' For types S and T the settlement code is forced to J or N: "n" or "N" gives "N", while
        ' "", "x" or "j" all give "J". Other types keep any text, uppercased, or "-" when empty.
        If Me.TYP = "S" Or Me.TYP = "T" Then
            If Me.Verrechnung.ToUpper <> "N" Then
                Me.Verrechnung = "J"
            Else
                Me.Verrechnung = "N"
            End If
        Else
            If Me.Verrechnung.Length = 0 Then
                Me.Verrechnung = "-"
            Else
                Me.Verrechnung = Me.Verrechnung.ToUpper
            End If
        End If
        '-------------------------------------------------------------------------------
        Dim keyFields(1) As String
        Dim keyValues(1) As String

        Dim isIDWithinBereich As Boolean = False
        Select Case Me.TYP
            ' Types K, Z and C hold IDs per area, so BEREICH is required and becomes a third key
            ' column. ReDim (2) resizes both key arrays to indices 0 to 2.
            Case "K", "Z", "C"
                Const errMessage3 As String = "BEREICH nicht definiert"
                If Me.BereichID.Length = 0 Or Me.BereichID = "-" Or Me.BereichID = "--" Then Return errMessage3

                isIDWithinBereich = True
                ReDim keyFields(2)
                ReDim keyValues(2)
                keyFields(0) = "ID"
                keyFields(1) = "TYP"
                keyFields(2) = "BEREICH"
                keyValues(0) = Me.ID
                keyValues(1) = Me.TYP
                keyValues(2) = Me.BereichID
            Case Else
                keyFields(0) = "ID"
                keyFields(1) = "TYP"
                keyValues(0) = Me.ID
                keyValues(1) = Me.TYP
        End Select

        ' updFields and updValues are parallel arrays: the value at each index is written to the
        ' column named at the same index, so both must be changed together.
        Dim updFields(12) As String
        Dim updValues(12) As String
        updFields(0) = "BEZ"
        updFields(1) = "FIBUKTO"
        updFields(2) = "VCODE"
        updFields(3) = "VSATZ"
        updFields(4) = "GRUPPE1"
        updFields(5) = "GRUPPE2"
        updFields(6) = "GRUPPE3"
        updFields(7) = "KORE"
        updFields(8) = "KONTO"
        updFields(9) = "AUFTRAG"
        updFields(10) = "ME"
        updFields(11) = "GULTIGVON"
        updFields(12) = "GULTIGBIS"

        updValues(0) = Me.Bezeichnung
        updValues(1) = Me.FibuKto
        updValues(2) = Me.Verrechnung
        updValues(3) = Me.VerrechnungsSatz
        updValues(4) = Me.Gruppe1
        updValues(5) = Me.Gruppe2
        updValues(6) = Me.Gruppe3
        updValues(7) = Me.KoreKontierung
        updValues(8) = Me.KoreKonto
        updValues(9) = Me.StandardAuftrag
        updValues(10) = Me.MengenEinheit
        updValues(11) = Me.GültigVon
        updValues(12) = Me.GültigBis

        ' The key arrays select the row in table Stamm, and the thirteen update pairs supply the
        ' values written to it, along with benutzerID and the connection settings.
        Dim result As DataLayer.DbOperationResult = UpdateRow("Stamm" _
                                                              , keyFields _
                                                              , keyValues _
                                                              , updFields _
                                                              , updValues _
                                                              , benutzerID _
                                                              , connectString _
                                                              , pt _
                                                              , False _
                                                              , False _
                                                              )

        Return result.ErrorMessage
    End Function

End Class
End Namespace
