' Manages debt claims and their procedure steps in two tables: Inkasso holds one row per claim,
' linked to a case by FALLID, ZNR and BEREICH, and InkassoPos holds that claim's steps, keyed by
' the claim ID plus a FOLGE step code. Forderung and Verfahren each pair an Item (load one row,
' upsert it through RecIsAdded/RecEdit/RecAdd) with an Items loader and a typed collection. Basis
' holds the code tables, picks a procedure type from the claim's codes and walks the step
' sequence. It also derives upcoming deadlines and pushes step dates into the task and Pendenz
' tables. Other modules enter through Basis: AddEingang, UpdateSchritt and DeleteSchritt first
' resolve the claim ID with Forderung.GetItemID and then act on Verfahren rows.
Imports gecko.lib.Data
Imports gecko.lib.Data.Db
Imports gecko.lib.Runtime
Imports gecko.lib.Runtime.Check

Namespace Registerkontrolle
    ''' <summary>
    ''' Container only; all logic lives in the nested classes Forderung, Basis and Verfahren, which
    ''' call each other by their qualified names.
    ''' </summary>
    Public Class Inkasso

#Region "Schnittstellen zu anderen Modulen"
        ''' <summary>
        ''' Claim rows in the Inkasso table: lookup by case key, delete with its steps, and the
        ''' Item/Items/ItemsCollection trio for loading and saving.
        ''' </summary>
        Public Class Forderung
            ''' <summary>
            ''' Builds one query on the three case-key columns and returns the first matching ID, or
            ''' an empty string when nothing matches or the query result is Nothing; callers such as
            ''' AddEingang and UpdateSchritt read empty as not found. The area comes first in the
            ''' parameter list, unlike most other methods here.
            ''' </summary>
            Public Shared ReadOnly Property GetItemID(ByVal fallBereichID As String,
                                                      ByVal fallID As String,
                                                      ByVal fallZNR As String,
                                                      ByVal connectString As String) As String
                Get
                    '----- ForderungsID ermitteln
                    Dim _sSQL As String = "Select ID From Inkasso"

                    ' Every value is placed inside a quoted SQL literal with its single quotes
                    ' doubled, so a case ID like O'Brien becomes 'O''Brien'.
                    _sSQL &= " Where FALLID='" & Replace(fallID, "'", "''") & "'"
                    _sSQL &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
                    _sSQL &= " And BEREICH='" & Replace(fallBereichID, "'", "''") & "'"

                    Dim _alist As ArrayList = LoadDataArray(_sSQL, connectString)
                    ' Count serves as a Boolean here: any nonzero count is true. If several claims
                    ' share one case key, only the first returned ID is used.
                    If _alist IsNot Nothing AndAlso _alist.Count Then Return IsVar(_alist(0))
                    Return ""

                End Get
            End Property

            ''' <summary>
            ''' Removes a claim in two statements: first the Inkasso row by ID, then every
            ''' InkassoPos step with the same ID. An empty ID is rejected with a message before any
            ''' statement runs.
            ''' </summary>
            Public Shared Function Delete(ByVal strIdent As String,
                                          ByVal connectString As String) As String

                ' Only the empty string is caught; a Nothing argument would throw on .Length.
                If (strIdent.Length = 0) Then
                    Return "ID nicht definiert"
                End If

                '********** Hauptzeile löschen
                Dim DelField(0) As String
                Dim DelFieldValue(0) As String

                DelField(0) = "ID"
                DelFieldValue(0) = strIdent


                ' A non-empty result from RecDel is taken as an error text, and returning here
                ' leaves the claim's steps in place, so steps are only removed once the main row
                ' delete has reported no error.
                Dim response As String = RecDel("Inkasso", DelField, DelFieldValue, connectString)
                If response.Length Then
                    Return response
                End If

                '****_Verfahren löschen
                Dim _sSQL As String = "DELETE FROM InkassoPos"
                _sSQL &= " Where ID='" & Replace(strIdent, "'", "''") & "'"

                ' The caller receives the step delete's response; the main row delete has already
                ' succeeded by this point.
                response = DbsExecuteX(_sSQL, connectString)

                Return response

            End Function


            ''' <summary>
            ''' One claim with debtor address, amounts, security, arrest data and case key. The
            ''' DataRow constructor fills it from an Inkasso row, and Save writes it back by ID.
            ''' Amounts and dates are exposed as formatted strings.
            ''' </summary>
            Class Item

                ''' <summary>
                ''' In VB an auto-property has an implicit backing field named with a leading
                ''' underscore, and names are case-insensitive, so _schuldnerTyp and _forderungsTyp
                ''' in CollectData and Save are these two properties' own storage.
                ''' </summary>
                Public Property SchuldnerTyp As String = String.Empty
                Public Property ForderungsTyp As String = String.Empty

                '------ Forderung
                Private _id As String = String.Empty
                ''' <summary>
                ''' Empty for a new claim; Save assigns a value from GetNewID and keeps it, so a
                ''' second Save of the same object edits that row instead of adding another.
                ''' </summary>
                Public Property ID() As String
                    Get
                        Return _id
                    End Get
                    Set(ByVal value As String)
                        _id = value
                    End Set
                End Property

                ''' <summary>
                ''' Holds a security code; GetBetreibungsArt treats "2", "4" and "5" specially when
                ''' this claim's codes are evaluated. Save writes it as it is, without a "-"
                ''' default.
                ''' </summary>
                Private _sicherheit As String = String.Empty
                Public Property Sicherheit() As String
                    Get
                        Return _sicherheit
                    End Get
                    Set(ByVal value As String)
                        _sicherheit = value
                    End Set
                End Property

                Private _sicherungsObjekt As String = String.Empty
                Public Property SicherungsObjekt() As String
                    Get
                        Return _sicherungsObjekt
                    End Get
                    Set(ByVal value As String)
                        _sicherungsObjekt = value
                    End Set
                End Property

                ''' <summary>
                ''' Stored in BAPLZ and BAORT; Save turns an empty value into "-".
                ''' </summary>
                Private _betreibungsPLZ As String = String.Empty
                Public Property BetreibungsPLZ() As String
                    Get
                        Return _betreibungsPLZ
                    End Get
                    Set(ByVal value As String)
                        _betreibungsPLZ = value
                    End Set
                End Property

                Private _betreibungsOrt As String = String.Empty
                Public Property BetreibungsOrt() As String
                    Get
                        Return _betreibungsOrt
                    End Get
                    Set(ByVal value As String)
                        _betreibungsOrt = value
                    End Set
                End Property

                ''' <summary>
                ''' Kept as Double so Restschuld can compute with it; the public Betrag property
                ''' exposes only formatted text.
                ''' </summary>
                Private _betrag As Double = 0.0
                ''' <summary>
                ''' The getter formats with group separators and two decimals in the current
                ''' culture, e.g. 1234.5 reads back as "1,234.50" under en-US settings. The setter
                ''' accepts anything IsNumeric approves and otherwise sets 0, so non-numeric input
                ''' clears the amount instead of raising an error.
                ''' </summary>
                Public Property Betrag() As String
                    Get
                        Return _betrag.ToString("#,##0.00")
                    End Get
                    Set(ByVal value As String)
                        If IsNumeric(value) Then
                            _betrag = System.Convert.ToDouble(value)
                        Else
                            _betrag = 0.0
                        End If
                    End Set
                End Property

                ''' <summary>
                ''' Filled in CollectData from the booking module for this case key; Save never
                ''' writes it to the Inkasso table.
                ''' </summary>
                Private _zahlungen As Double = 0.0
                Public Property Zahlungen() As Double
                    Get
                        Return _zahlungen
                    End Get
                    Set(ByVal value As Double)
                        _zahlungen = value
                    End Set
                End Property
                ''' <summary>
                ''' Amount minus payments, e.g. Betrag 1000 and Zahlungen 250 give 750. Nothing
                ''' clamps the result, so overpayment yields a negative value.
                ''' </summary>
                Public ReadOnly Property Restschuld() As Double
                    Get
                        Return _betrag - _zahlungen
                    End Get

                End Property


                ''' <summary>
                ''' Single, unlike the Double amount; Zins parses and formats the same way as
                ''' Betrag, with a fallback to 0 for non-numeric text.
                ''' </summary>
                Private _zins As Single = 0.0
                Public Property Zins() As String
                    Get
                        Return _zins.ToString("#,##0.00")
                    End Get
                    Set(ByVal value As String)
                        If IsNumeric(value) Then
                            _zins = System.Convert.ToSingle(value)
                        Else
                            _zins = 0.0
                        End If
                    End Set
                End Property

                Private _fälligkeitsdatum As String = String.Empty
                ''' <summary>
                ''' The setter normalises any parseable date to dd.MM.yyyy and stores "-" for
                ''' anything else, including an empty string. CollectData writes the DATUM column
                ''' straight into the field, so a loaded value keeps whatever text the table held.
                ''' </summary>
                Public Property Fälligkeit() As String
                    Get
                        Return _fälligkeitsdatum
                    End Get
                    Set(ByVal value As String)
                        If IsDate(value) Then
                            _fälligkeitsdatum = System.Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                        Else
                            _fälligkeitsdatum = "-"
                        End If
                    End Set
                End Property

                Private _grund As String = String.Empty
                Public Property Grund() As String
                    Get
                        Return _grund
                    End Get
                    Set(ByVal value As String)
                        _grund = value
                    End Set
                End Property


                ''' <summary>
                ''' True exactly when the ARREST column reads "1"; Save writes "1" or "0" back.
                ''' </summary>
                Private _arrestCode As Boolean
                Public Property Arrest() As Boolean
                    Get
                        Return _arrestCode
                    End Get
                    Set(ByVal value As Boolean)
                        _arrestCode = value
                    End Set
                End Property

                Private _arrestObjekt As String = String.Empty
                Public Property ArrestObjekt() As String
                    Get
                        Return _arrestObjekt
                    End Get
                    Set(ByVal value As String)
                        _arrestObjekt = value
                    End Set
                End Property

                Private _arrestGrund As String = String.Empty
                Public Property ArrestGrund() As String
                    Get
                        Return _arrestGrund
                    End Get
                    Set(ByVal value As String)
                        _arrestGrund = value
                    End Set
                End Property

                ''' <summary>
                ''' Saved into the ADRESSID column, not a column named after the property.
                ''' </summary>
                Private _schuldnerID As String = String.Empty
                Public Property SchuldnerID() As String
                    Get
                        Return _schuldnerID
                    End Get
                    Set(ByVal value As String)
                        _schuldnerID = value
                    End Set
                End Property

                Private _schuldnerName As String = String.Empty
                Public Property SchuldnerName() As String
                    Get
                        Return _schuldnerName
                    End Get
                    Set(ByVal value As String)
                        _schuldnerName = value
                    End Set
                End Property

                Private _schuldnerZusatz As String = String.Empty
                Public Property SchuldnerZusatz() As String
                    Get
                        Return _schuldnerZusatz
                    End Get
                    Set(ByVal value As String)
                        _schuldnerZusatz = value
                    End Set
                End Property

                Private _schuldnerStrasse As String = String.Empty
                Public Property SchuldnerStrasse() As String
                    Get
                        Return _schuldnerStrasse
                    End Get
                    Set(ByVal value As String)
                        _schuldnerStrasse = value
                    End Set
                End Property

                Private _schuldnerPLZ As String = String.Empty
                Public Property SchuldnerPLZ() As String
                    Get
                        Return _schuldnerPLZ
                    End Get
                    Set(ByVal value As String)
                        _schuldnerPLZ = value
                    End Set
                End Property

                Private _schuldnerOrt As String = String.Empty
                Public Property SchuldnerOrt() As String
                    Get
                        Return _schuldnerOrt
                    End Get
                    Set(ByVal value As String)
                        _schuldnerOrt = value
                    End Set
                End Property

                ''' <summary>
                ''' Saved into HRNR.
                ''' </summary>
                Private _schuldnerHR As String = String.Empty
                Public Property SchuldnerHR() As String
                    Get
                        Return _schuldnerHR
                    End Get
                    Set(ByVal value As String)
                        _schuldnerHR = value
                    End Set
                End Property

                ''' <summary>
                ''' A second name and address set, stored in NAME2, STRASSE2, PLZ2 and ORT2.
                ''' </summary>
                Private _schuldnerName2 As String = String.Empty
                Public Property SchuldnerName2() As String
                    Get
                        Return _schuldnerName2
                    End Get
                    Set(ByVal value As String)
                        _schuldnerName2 = value
                    End Set
                End Property

                Private _schuldnerStrasse2 As String = String.Empty
                Public Property SchuldnerStrasse2() As String
                    Get
                        Return _schuldnerStrasse2
                    End Get
                    Set(ByVal value As String)
                        _schuldnerStrasse2 = value
                    End Set
                End Property

                Private _schuldnerPLZ2 As String = String.Empty
                Public Property SchuldnerPLZ2() As String
                    Get
                        Return _schuldnerPLZ2
                    End Get
                    Set(ByVal value As String)
                        _schuldnerPLZ2 = value
                    End Set
                End Property

                Private _schuldnerOrt2 As String = String.Empty
                Public Property SchuldnerOrt2() As String
                    Get
                        Return _schuldnerOrt2
                    End Get
                    Set(ByVal value As String)
                        _schuldnerOrt2 = value
                    End Set
                End Property


                '******** Key zum Fall 
                Private _fallID As String = String.Empty
                ''' <summary>
                ''' FallID, FallZNR and FallBEREICH together link the claim to its case. It is the
                ''' same triple that GetItemID searches on and that Buchung.Zahlungen receives.
                ''' </summary>
                Public Property FallID() As String
                    Get
                        Return _fallID
                    End Get
                    Set(ByVal value As String)
                        _fallID = value
                    End Set
                End Property

                Private _fallZNR As String = String.Empty
                ''' <summary>
                ''' Save pads this to two digits with leading zeros, so "7" is stored as "07".
                ''' </summary>
                Public Property FallZNR() As String
                    Get
                        Return _fallZNR
                    End Get
                    Set(ByVal value As String)
                        _fallZNR = value
                    End Set
                End Property

                Private _fallBEREICH As String = String.Empty
                Public Property FallBEREICH() As String
                    Get
                        Return _fallBEREICH
                    End Get
                    Set(ByVal value As String)
                        _fallBEREICH = value
                    End Set
                End Property

                '******** Zugriffs Info
                Private _mutiertAm As String
                ''' <summary>
                ''' Read-only and filled only by CollectData from MDATUM and BENUTZER. They stay
                ''' Nothing for an Item built with New(), and Save does not write them.
                ''' </summary>
                Public ReadOnly Property MutiertAm() As String
                    Get
                        Return _mutiertAm
                    End Get
                End Property

                Private _mutiertDurch As String
                Public ReadOnly Property MutiertDurch() As String
                    Get
                        Return _mutiertDurch
                    End Get
                End Property

                ''' <summary>
                ''' All text fields start empty and amounts at 0; before Save succeeds,
                ''' ForderungsTyp must be set.
                ''' </summary>
                Public Sub New()
                End Sub

                ''' <summary>
                ''' The connection string is needed here because loading a row also queries the
                ''' payments for the case.
                ''' </summary>
                Public Sub New(ByVal dr As System.Data.DataRow,
                               ByVal connectString As String)
                    CollectData(dr, connectString)
                End Sub

                ''' <summary>
                ''' Copies columns by name; the row must contain every listed column, because the
                ''' DataRow indexer throws for a name the table lacks. Items.Read supplies rows from
                ''' Select * on Inkasso.
                ''' </summary>
                Private Sub CollectData(ByVal dr As System.Data.DataRow,
                                        ByVal connectString As String)
                    Dim _s As String

                    _id = IsVar(dr("ID"))
                    _forderungsTyp = IsVar(dr("SCHULDFORM"))
                    _schuldnerTyp = IsVar(dr("RECHTSFORM"))
                    _sicherheit = IsVar(dr("SICHERHEIT"))
                    _sicherungsObjekt = IsVar(dr("OBJEKT"))
                    _betreibungsPLZ = IsVar(dr("BAPLZ"))
                    _betreibungsOrt = IsVar(dr("BAORT"))
                    _fälligkeitsdatum = IsVar(dr("DATUM"))
                    _grund = IsVar(dr("GRUND"))

                    If IsVar(dr("ARREST")) = "1" Then
                        _arrestCode = True
                    Else
                        _arrestCode = False
                    End If
                    _arrestObjekt = IsVar(dr("ARRESTOBJ"))
                    _arrestGrund = IsVar(dr("ARRESTGRUND"))

                    ' A non-numeric BETRAG or ZINS leaves the field at its initial 0 rather than
                    ' failing.
                    _s = IsVar(dr("BETRAG"))
                    If IsNumeric(_s) Then _betrag = CType(_s, Double)

                    _s = IsVar(dr("ZINS"))
                    If IsNumeric(_s) Then _zins = CType(_s, Single)

                    _fallID = IsVar(dr("FALLID"))
                    _fallZNR = IsVar(dr("ZNR"))
                    _fallBEREICH = IsVar(dr("BEREICH"))

                    _schuldnerID = IsVar(dr("ADRESSID"))
                    _schuldnerName = IsVar(dr("NAME"))
                    _schuldnerZusatz = IsVar(dr("ZUSATZ"))
                    _schuldnerStrasse = IsVar(dr("STRASSE"))
                    _schuldnerPLZ = IsVar(dr("PLZ"))
                    _schuldnerOrt = IsVar(dr("ORT"))
                    _schuldnerHR = IsVar(dr("HRNR"))
                    _schuldnerName2 = IsVar(dr("NAME2"))
                    _schuldnerStrasse2 = IsVar(dr("STRASSE2"))
                    _schuldnerPLZ2 = IsVar(dr("PLZ2"))
                    _schuldnerOrt2 = IsVar(dr("ORT2"))

                    ' One extra query per loaded claim, keyed by module "PEKO" and the case
                    ' triple, so Items.Read over n rows issues n payment lookups.
                    _zahlungen = gecko.lib.Basis.Buchung.Zahlungen("PEKO", _fallID, _fallZNR, _fallBEREICH, connectString)

                    _mutiertAm = IsVar(dr("MDATUM"))
                    _mutiertDurch = IsVar(dr("BENUTZER"))

                End Sub

                ''' <summary>
                ''' Validates the claim, fills placeholders, then updates the row with this ID if it
                ''' exists or adds it otherwise. It returns an empty string on success or the error
                ''' text from the data layer.
                ''' </summary>
                Public Function Save(ByVal benutzerID As String,
                                     ByVal connectString As String) As String

                    ' ForderungsTyp is the only field whose absence stops the save.
                    If _forderungsTyp.Length = 0 Then
                        Return "TYP nicht definiert"
                    End If

                    If _id.Length = 0 Then
                        _id = GetNewID()
                    End If

                    ' Empty text fields become "-" before writing, and this changes the object
                    ' itself: after Save the properties return "-" rather than an empty string.
                    ' SchuldnerTyp, Sicherheit and the amounts get no such default.
                    If _sicherungsObjekt.Length = 0 Then _sicherungsObjekt = "-"
                    If _grund.Length = 0 Then _grund = "-"
                    If _arrestObjekt.Length = 0 Then _arrestObjekt = "-"
                    If _arrestGrund.Length = 0 Then _arrestGrund = "-"
                    If _schuldnerID.Length = 0 Then _schuldnerID = "-"
                    If _schuldnerName.Length = 0 Then _schuldnerName = "-"
                    If _schuldnerZusatz.Length = 0 Then _schuldnerZusatz = "-"
                    If _schuldnerStrasse.Length = 0 Then _schuldnerStrasse = "-"
                    If _schuldnerPLZ.Length = 0 Then _schuldnerPLZ = "-"
                    If _schuldnerOrt.Length = 0 Then _schuldnerOrt = "-"
                    If _schuldnerHR.Length = 0 Then _schuldnerHR = "-"
                    If _schuldnerName2.Length = 0 Then _schuldnerName2 = "-"
                    If _schuldnerStrasse2.Length = 0 Then _schuldnerStrasse2 = "-"
                    If _schuldnerPLZ2.Length = 0 Then _schuldnerPLZ2 = "-"
                    If _schuldnerOrt2.Length = 0 Then _schuldnerOrt2 = "-"

                    If _betreibungsPLZ.Length = 0 Then _betreibungsPLZ = "-"
                    If _betreibungsOrt.Length = 0 Then _betreibungsOrt = "-"

                    If _fallID.Length = 0 Then _fallID = "-"
                    ' "7" becomes "07", "123" stays "123", and an empty ZNR becomes "-" without
                    ' padding.
                    If _fallZNR.Length = 0 Then _fallZNR = "-" Else _fallZNR = _fallZNR.PadLeft(2, "0"c)
                    If _fallBEREICH.Length = 0 Then _fallBEREICH = "-"

                    Dim response As String

                    Dim whereField(0) As String
                    Dim whereFieldValue(0) As String
                    whereField(0) = "ID"
                    whereFieldValue(0) = _id

                    ' Columns 0 to 28 (29 entries) pair by index with chgFieldValue below. Adding
                    ' a column means enlarging both arrays and using the same index in each.
                    Dim chgField(28) As String
                    Dim chgFieldValue(28) As String

                    chgField(0) = "ID"
                    chgField(1) = "SCHULDFORM"
                    chgField(2) = "RECHTSFORM"
                    chgField(3) = "SICHERHEIT"
                    chgField(4) = "OBJEKT"
                    chgField(5) = "BETRAG"
                    chgField(6) = "ZINS"
                    chgField(7) = "DATUM"
                    chgField(8) = "DATSORT"
                    chgField(9) = "GRUND"
                    chgField(10) = "ARREST"
                    chgField(11) = "ARRESTOBJ"
                    chgField(12) = "ARRESTGRUND"
                    chgField(13) = "BAPLZ"
                    chgField(14) = "BAORT"
                    chgField(15) = "NAME"
                    chgField(16) = "ZUSATZ"
                    chgField(17) = "STRASSE"
                    chgField(18) = "PLZ"
                    chgField(19) = "ORT"
                    chgField(20) = "HRNR"
                    chgField(21) = "NAME2"
                    chgField(22) = "STRASSE2"
                    chgField(23) = "PLZ2"
                    chgField(24) = "ORT2"
                    chgField(25) = "FALLID"
                    chgField(26) = "ZNR"
                    chgField(27) = "BEREICH"
                    chgField(28) = "ADRESSID"

                    chgFieldValue(0) = _id
                    chgFieldValue(1) = _forderungsTyp
                    chgFieldValue(2) = _schuldnerTyp
                    chgFieldValue(3) = _sicherheit
                    chgFieldValue(4) = _sicherungsObjekt
                    ' Double.ToString without a format gives the current culture's decimal
                    ' separator and no grouping, unlike the Betrag property getter.
                    chgFieldValue(5) = _betrag.ToString
                    chgFieldValue(6) = _zins.ToString
                    chgFieldValue(7) = _fälligkeitsdatum
                    ' DATSORT is derived from the display date through ConvDatum, so it follows
                    ' whatever _fälligkeitsdatum holds at this point, including "-" or
                    ' unnormalised text from CollectData.
                    chgFieldValue(8) = gecko.lib.Runtime.gFormat.ConvDatum(_fälligkeitsdatum, True)
                    chgFieldValue(9) = _grund
                    If _arrestCode Then chgFieldValue(10) = "1" Else chgFieldValue(10) = "0"
                    chgFieldValue(11) = _arrestObjekt
                    chgFieldValue(12) = _arrestGrund
                    chgFieldValue(13) = _betreibungsPLZ
                    chgFieldValue(14) = _betreibungsOrt
                    chgFieldValue(15) = _schuldnerName
                    chgFieldValue(16) = _schuldnerZusatz
                    chgFieldValue(17) = _schuldnerStrasse
                    chgFieldValue(18) = _schuldnerPLZ
                    chgFieldValue(19) = _schuldnerOrt
                    chgFieldValue(20) = _schuldnerHR
                    chgFieldValue(21) = _schuldnerName2
                    chgFieldValue(22) = _schuldnerStrasse2
                    chgFieldValue(23) = _schuldnerPLZ2
                    chgFieldValue(24) = _schuldnerOrt2
                    chgFieldValue(25) = _fallID
                    chgFieldValue(26) = _fallZNR
                    chgFieldValue(27) = _fallBEREICH
                    chgFieldValue(28) = _schuldnerID

                    response = String.Empty
                    ' Whether the ID already exists decides edit versus add; both paths receive
                    ' benutzerID.
                    If RecIsAdded("Inkasso", whereField, whereFieldValue, connectString) Then
                        response = RecEdit("Inkasso", chgField, chgFieldValue, whereField, whereFieldValue, benutzerID, connectString)
                    Else
                        response = RecAdd("Inkasso", chgField, chgFieldValue, benutzerID, connectString)
                    End If

                    Return response

                End Function


            End Class

            ''' <summary>
            ''' Loads Inkasso rows into List as Forderung items.
            ''' </summary>
            Class Items

                Private _items As ItemsCollection
                Public Property List() As ItemsCollection
                    Get
                        Return _items
                    End Get
                    Set(ByVal value As ItemsCollection)
                        _items = value
                    End Set
                End Property

                ''' <summary>
                ''' The collection exists from construction, so Read can add to it directly.
                ''' </summary>
                Public Sub New()
                    _items = New ItemsCollection
                End Sub

                ''' <summary>
                ''' The filter and sort texts are inserted verbatim after Where and Order By, so
                ''' callers must double quotes in values themselves, as Verfahren.GetItem does for
                ''' its expression. An empty text leaves its clause out, and two empty strings load
                ''' the whole table.
                ''' </summary>
                Public Sub Read(ByVal filterExpression As String,
                                ByVal sortExpression As String,
                                ByVal connectString As String)

                    Dim _sSQL As String = "Select * From Inkasso"
                    Dim _dt As System.Data.DataTable

                    If (filterExpression.Length) Then
                        _sSQL &= " Where " & filterExpression
                    End If

                    If (sortExpression.Length) Then
                        _sSQL &= " Order By " & sortExpression
                    End If

                    ' Read appends to List without clearing it, so calling Read twice on one Items
                    ' lists the rows twice.
                    _dt = GetDataTable(_sSQL, connectString)
                    ' When GetDataTable returns Nothing, the list is left unchanged and no error
                    ' reaches the caller.
                    If _dt IsNot Nothing Then

                        For Each _dr As System.Data.DataRow In _dt.Rows

                            ' Each row goes through the Item constructor, which also runs the
                            ' payment query for that row.
                            Dim _item As Item = New Item(_dr, connectString)
                            List.Add(_item)

                        Next
                    End If


                End Sub

            End Class

            ''' <summary>
            ''' Typed wrapper over CollectionBase's untyped List. Add is Friend, so code outside
            ''' this assembly can read and replace entries through the indexer but cannot append.
            ''' </summary>
            Public Class ItemsCollection
                Inherits CollectionBase

                Public Default Property Item(ByVal index As Integer) As Item
                    Get
                        ' List.Item returns Object and is converted to Item on return, so an
                        ' element of another type would fail here rather than on insertion.
                        Return List.Item(index)
                    End Get
                    Set(ByVal value As Item)
                        List.Item(index) = value
                    End Set
                End Property

                Friend Function Add(ByVal value As Item) As Integer
                    Return (MyBase.List.Add(value))
                End Function

            End Class

        End Class
#End Region

#Region "Auftragsmeldungen"
        ''' <summary>
        ''' Shared code tables for drop-down lists, the rule that picks a procedure type, the step
        ''' sequence and deadlines, and the entry points other modules call to record or delete
        ''' steps and update tasks.
        ''' </summary>
        Public Class Basis

            ''' <summary>
            ''' Label for a step code, or an empty string for unknown codes. For Abschluss it
            ''' returns "Abschluss", while GetVerfahrensbezeichnung returns "Verteilung,
            ''' Verlustschein" for the same code.
            ''' </summary>
            Public Shared ReadOnly Property SchrittName(ByVal index As Integer) As String
                Get
                    Select Case index
                        Case Schritt.Betreibungsbegehren
                            Return "Betreibungsbegehren"
                        Case Schritt.Zahlungsbefehl
                            Return "Zahlungsbefehl"
                        Case Schritt.Rechtsvorschlag
                            Return "Rechtsvorschlag"
                        Case Schritt.Rechtsöffnung
                            Return "Rechtsöffnung"
                        Case Schritt.Fortsetzungsbegehren
                            Return "Fortsetzungsbegehren"
                        Case Schritt.Pfändigungsankündigung
                            Return "Pfändigungsankündigung"
                        Case Schritt.Pfändung
                            Return "Pfändung"
                        Case Schritt.Verwertungsbegehren
                            Return "Verwertungsbegehren"
                        Case Schritt.Abschluss
                            Return "Abschluss"
                        Case Else
                            Return ""
                    End Select
                End Get
            End Property


#Region "Tabelle SchuldnerTyp"
            ''' <summary>
            ''' Debtor codes "1" to "13", identical to the values LoadSchuldnerTypen offers;
            ''' GetBetreibungsArt compares against four of them.
            ''' </summary>
            Public Structure SchuldnerTyp
                Dim dummy As String

                Public Const ErwachsenePerson As String = "1"
                Public Const ErwachsenePersVerheiratet As String = "2"
                Public Const ErwachsenePersBevormundet As String = "3"
                Public Const Jugendlicher As String = "4"
                Public Const Erbengemeinschaft As String = "5"
                Public Const ErwachsenePersonGestorben As String = "6"
                Public Const EinfacheGesellschaft As String = "7"
                Public Const VereinOhneHR As String = "8"
                Public Const VereinMitHR As String = "9"
                Public Const StiftungOhneHR As String = "10"
                Public Const StiftungMitHR As String = "11"
                Public Const Personengesellschaft As String = "12"
                Public Const Kapitalgesellschaft As String = "13"
            End Structure

            ''' <summary>
            ''' Builds a fresh list on every call. The first entry has an empty code and a
            ''' "Selektioniere..." label, so a list left unselected yields "", which
            ''' GetBetreibungsArt treats like any non-listed debtor type.
            ''' </summary>
            Public Shared Function LoadSchuldnerTypen() As ArrayList

                Dim _list As New ArrayList
                _list.Add(New myItems("", "Selektioniere...", ""))
                _list.Add(New myItems("1", "Erwachsene Person", ""))
                _list.Add(New myItems("2", "Erwachsene Person, verheiratet", ""))
                _list.Add(New myItems("3", "Erwachsene Person, bevormundet", ""))
                _list.Add(New myItems("4", "Unmündiges Kind, Jugendlicher", ""))
                _list.Add(New myItems("5", "Erbengemeinschaft", ""))
                _list.Add(New myItems("6", "Erbschaft, gestorbene Person", ""))
                _list.Add(New myItems("7", "Einfache Gesellschaft wie Konsortium", ""))
                _list.Add(New myItems("8", "Verein ohne HR-Eintrag", ""))
                _list.Add(New myItems("9", "Verein mit HR-Eintrag", ""))
                _list.Add(New myItems("10", "Stiftung ohne HR-Eintrag", ""))
                _list.Add(New myItems("11", "Stiftung mit HR-Eintrag", ""))
                _list.Add(New myItems("12", "Personengesellschaft (Kollektiv, Kommandit, Einzel)", ""))
                _list.Add(New myItems("13", "AG, Kommandit-AG, GmbH, Genossenschaft", ""))

                Return _list
            End Function
#End Region

#Region "Tabelle ForderungsTyp"
            ''' <summary>
            ''' Claim codes "1" to "6", matching LoadForderungsTypen; only Wechsel ("6") changes the
            ''' outcome of GetBetreibungsArt.
            ''' </summary>
            Public Structure ForderungsTyp
                Dim dummy As String

                Public Const RechnungMitLieferschein As String = "1"
                Public Const OhneSchuldanerkennung As String = "2"
                Public Const AusVertrag As String = "3"
                Public Const AusMietPachtvertrag As String = "4"
                Public Const ÖffentlicheSchuld As String = "5"
                Public Const Wechsel As String = "6"
            End Structure

            ''' <summary>
            ''' Same layout as LoadSchuldnerTypen: an empty placeholder first, then the codes in the
            ''' order of the constants.
            ''' </summary>
            Public Shared Function LoadForderungsTypen() As ArrayList

                Dim _list As New ArrayList
                _list.Add(New myItems("", "Selektioniere...", ""))
                _list.Add(New myItems("1", "Rechnung mit Lieferschein", ""))
                _list.Add(New myItems("2", "Sonst. Forderung ohne Schuldanerkennung", ""))
                _list.Add(New myItems("3", "Forderung aus Verträgen oder Schuldscheinen", ""))
                _list.Add(New myItems("4", "Forderung aus Miet- und Pachtverträgen", ""))
                _list.Add(New myItems("5", "Steuern, Gebühren, Bussen", ""))
                _list.Add(New myItems("6", "Wechsel oder Check", ""))

                Return _list
            End Function
#End Region

#Region "Tabelle Sicherheit"
            ''' <summary>
            ''' Security codes "1" to "5"; GetBetreibungsArt maps "2" to Faustpfand and "4" and "5"
            ''' to Grundpfand, and leaves the other codes to the debtor-type rule.
            ''' </summary>
            Public Structure Sicherheit
                Dim dummy As String

                Public Const OhneMassnahme As String = "1"
                Public Const Faustpfand As String = "2"
                Public Const Bürgschaft As String = "3"
                Public Const Grundpfand As String = "4"
                Public Const GrundpfandMitMietern As String = "5"
            End Structure

            Public Shared Function LoadSicherheiten() As ArrayList

                Dim _list As New ArrayList
                _list.Add(New myItems("", "Selektioniere...", ""))
                _list.Add(New myItems("1", "ohne Sicherungsmassnahmen", ""))
                _list.Add(New myItems("2", "Faustpfandgesichert", ""))
                _list.Add(New myItems("3", "Bürgschaft", ""))
                _list.Add(New myItems("4", "Grundpfandgesichert", ""))
                _list.Add(New myItems("5", "Grundpfandgesichert mit Mietern/Pächtern im Objekt", ""))

                Return _list
            End Function
#End Region

#Region "Betreibungsarten"
            ''' <summary>
            ''' Unlike the other tables, each value is the display text itself and serves as both
            ''' code and label, so comparisons such as the one in GetNextStep need the exact text.
            ''' </summary>
            Public Structure Inkassoverfahren
                Dim dummy As String

                Public Const Konkurs As String = "Konkurs"
                Public Const Pfändung As String = "Pfändung"
                Public Const VerwertungGrundpfand As String = "Pfandverwertung Grundpfand"
                Public Const VerwertungFaustpfand As String = "Pfandverwertung Faustpfand"
                Public Const Wechselbetreibung As String = "Wechselbetreibung"
            End Structure

            ''' <summary>
            ''' The list order differs from the declaration order (Pfändung first, Konkurs fourth);
            ''' each entry uses the same constant for code and label.
            ''' </summary>
            Public Shared Function LoadInkassoverfahren() As ArrayList

                Dim _list As New ArrayList
                _list.Add(New myItems("", "Selektioniere...", ""))
                _list.Add(New myItems(Inkassoverfahren.Pfändung, Inkassoverfahren.Pfändung, ""))
                _list.Add(New myItems(Inkassoverfahren.VerwertungGrundpfand, Inkassoverfahren.VerwertungGrundpfand, ""))
                _list.Add(New myItems(Inkassoverfahren.VerwertungFaustpfand, Inkassoverfahren.VerwertungFaustpfand, ""))
                _list.Add(New myItems(Inkassoverfahren.Konkurs, Inkassoverfahren.Konkurs, ""))
                _list.Add(New myItems(Inkassoverfahren.Wechselbetreibung, Inkassoverfahren.Wechselbetreibung, ""))

                Return _list
            End Function
#End Region

#Region "Tabellendefinition Aufgaben"
            'Bezug ist Tabelle PROGRAMM
            Structure DefTbl_Aufgabe
                Private Dummy As String 'Visual Basic verlangt, dass strukturen eine daten-defenition haben
                ''' <summary>
                ''' These constants name the columns of the DataTable that GetPendenteFristen
                ''' returns, e.g. Aufgabe refers to BEZ and Schuldner to NAME.
                ''' </summary>
                Public Const ID As String = "ID" 'PEKO
                Public Const FALLID As String = "FALLID" 'zum Beispiel PRNR
                Public Const ZNR As String = "ZNR" 'Subzeilen-Nummer, zum Beispiel Fallnummer
                Public Const BEREICH As String = "BEREICH"
                Public Const Aufgabe As String = "BEZ"
                Public Const Schuldner As String = "NAME"
                Public Const Datum As String = "DATUM"
                Public Const MutiertDurch As String = "BENUTZER"
            End Structure
#End Region

            ''' <summary>
            ''' Integer step codes stored in InkassoPos.FOLGE. The values are not consecutive (1, 3,
            ''' 31, 32, 5, 53, 56, 7, 99), so successors come only from the explicit mapping in
            ''' GetNextStep and never from arithmetic.
            ''' </summary>
            Public Structure Schritt
                Dim dummy As String
                Public Const Betreibungsbegehren As Integer = 1
                Public Const Zahlungsbefehl As Integer = 3
                Public Const Rechtsvorschlag As Integer = 31
                Public Const Rechtsöffnung As Integer = 32
                Public Const Fortsetzungsbegehren As Integer = 5
                Public Const Pfändigungsankündigung As Integer = 53
                Public Const Pfändung As Integer = 56
                Public Const Verwertungsbegehren As Integer = 7
                Public Const Abschluss As Integer = 99
            End Structure

            ''' <summary>
            ''' Maps a step code to its label through a chain of comparisons; unknown codes,
            ''' including 0 from GetNextStep, give an empty string.
            ''' </summary>
            Public Shared Function GetVerfahrensbezeichnung(ByVal folgeNr As Integer) As String
                If folgeNr = Schritt.Betreibungsbegehren Then Return "Betreibungsbegehren"
                If folgeNr = Schritt.Zahlungsbefehl Then Return "Zahlungsbefehl"
                If folgeNr = Schritt.Rechtsvorschlag Then Return "Rechtsvorschlag"
                If folgeNr = Schritt.Rechtsöffnung Then Return "Rechtsöffnung"
                If folgeNr = Schritt.Fortsetzungsbegehren Then Return "Fortsetzungsbegehren"
                If folgeNr = Schritt.Pfändigungsankündigung Then Return "Pfändigungsankündigung"
                If folgeNr = Schritt.Pfändung Then Return "Pfändung"
                If folgeNr = Schritt.Verwertungsbegehren Then Return "Verwertungsbegehren"
                If folgeNr = Schritt.Abschluss Then Return "Verteilung, Verlustschein"
                Return String.Empty
            End Function

            ''' <summary>
            ''' Chooses the procedure type from the three codes in a fixed order: a bill of exchange
            ''' wins outright, then pledged security, then debtor type, and anything left falls to
            ''' Pfändung. Empty or unknown codes also end in Pfändung.
            ''' </summary>
            Public Shared Function GetBetreibungsArt(ByVal forderungsArt As String,
                                                     ByVal schuldnerArt As String,
                                                     ByVal sicherheitArt As String) As String

                'Wechseltyp
                If forderungsArt = Registerkontrolle.Inkasso.Basis.ForderungsTyp.Wechsel Then
                    Return Inkassoverfahren.Wechselbetreibung
                End If

                ' Security is checked before debtor type, so a Grundpfand claim ("4") against a
                ' company with code "13" gives VerwertungGrundpfand, not Konkurs.
                Select Case sicherheitArt

                    Case "4", "5" 'Grundpfand
                        Return Inkassoverfahren.VerwertungGrundpfand

                    Case "2" 'Faustpfand
                        Return Inkassoverfahren.VerwertungFaustpfand

                End Select

                ' Codes "9", "11", "13" and "12" lead to Konkurs; e.g. claim "3", debtor "13",
                ' security "1" passes the earlier checks and returns Konkurs.
                Select Case schuldnerArt
                    Case Registerkontrolle.Inkasso.Basis.SchuldnerTyp.VereinMitHR, Registerkontrolle.Inkasso.Basis.SchuldnerTyp.StiftungMitHR,
                         Registerkontrolle.Inkasso.Basis.SchuldnerTyp.Kapitalgesellschaft, Registerkontrolle.Inkasso.Basis.SchuldnerTyp.Personengesellschaft
                        Return Inkassoverfahren.Konkurs
                    Case Else
                        Return Inkassoverfahren.Pfändung
                End Select

            End Function

            ''' <summary>
            ''' Derives upcoming deadlines from each claim's latest recorded step and returns them
            ''' as a task table. Rows appear only where a next step and a due date can both be
            ''' worked out and the date passes the date filter.
            ''' </summary>
            Public Shared Function GetPendenteFristen(ByVal userLogin As String,
                                                      ByVal datumBis As String,
                                                      ByVal connectString As String) As DataTable

                '   Aufgaben aufgrund bereits zuvor gemachten Verfahrensschitten ableiten
                Dim _dTbl As DataTable = New DataTable
                ' The columns match the DefTbl_Aufgabe constants, and the table is returned even
                ' when empty or when the claim query fails.
                With _dTbl
                    .Columns.Add("ID", Type.GetType("System.String"))
                    .Columns.Add("FALLID", Type.GetType("System.String"))
                    .Columns.Add("ZNR", Type.GetType("System.String"))
                    .Columns.Add("BEREICH", Type.GetType("System.String"))
                    .Columns.Add("NAME", Type.GetType("System.String"))
                    .Columns.Add("BEZ", Type.GetType("System.String"))
                    .Columns.Add("DATUM", Type.GetType("System.String"))
                    .Columns.Add("BENUTZER", Type.GetType("System.String"))
                End With

                '----- pE-Fälle lesen für Übersetzung 
                Dim _sSQL As String = "Select ID, FALLID, ZNR, BEREICH, NAME, SCHULDFORM, RECHTSFORM, SICHERHEIT, BENUTZER"
                _sSQL &= " From Inkasso"
                ' An empty login reads every claim; otherwise only claims whose BENUTZER equals
                ' it.
                If userLogin.Length Then
                    _sSQL &= " Where BENUTZER='" & Replace(userLogin, "'", "''") & "'"
                End If
                _sSQL &= " Order By BEREICH, FALLID, ZNR"

                Dim _dt1 As DataTable
                _dt1 = GetDataTable(_sSQL, connectString)

                If _dt1 IsNot Nothing Then
                    Dim _dr As System.Data.DataRow
                    Dim _fallID As String, _sicherheit As String, _schuldTyp As String, _schuldnerTyp As String
                    Dim _betreibungsArt As String, _nextDate As String
                    Dim _folgeNr As Integer

                    For Each _dr In _dt1.Rows
                        _fallID = IsVar(_dr("ID"))
                        _sicherheit = IsVar(_dr("SICHERHEIT"))
                        _schuldnerTyp = IsVar(_dr("RECHTSFORM"))
                        _schuldTyp = IsVar(_dr("SCHULDFORM"))
                        ' The procedure type is not stored; it is recomputed here from the claim's
                        ' three codes.
                        _betreibungsArt = GetBetreibungsArt(_schuldTyp, _schuldnerTyp, _sicherheit)

                        ' Sorting FOLGE in descending order puts the highest step code first, and
                        ' that one is taken as the claim's current step.
                        _sSQL = "Select FOLGE From InkassoPos"
                        _sSQL &= " Where ID='" & Replace(_fallID, "'", "''") & "'"
                        _sSQL &= " Order By FOLGE Desc"
                        Dim _alist As ArrayList = LoadDataArray(_sSQL, connectString)
                        ' A claim with no steps yet gives no deadline and is skipped.
                        If _alist Is Nothing OrElse _alist.Count = 0 Then Continue For

                        Dim _strFolgeNr As String = IsVar(_alist(0))
                        ' CInt needs a numeric FOLGE value. GetNextStep returns 0 for any
                        ' procedure other than Pfändung and for steps without a successor.
                        _folgeNr = GetNextStep(_betreibungsArt, CInt(_strFolgeNr))
                        ' GetNextDate only yields a date for a Pfändung procedure whose next step
                        ' is Fortsetzungsbegehren, so rows only appear for Pfändung claims whose
                        ' latest step is Zahlungsbefehl. For example, a Zahlungsbefehl on the 5th
                        ' and no Rechtsöffnung give a Fortsetzungsbegehren deadline on the 25th.
                        _nextDate = GetNextDate(_betreibungsArt, _fallID, _folgeNr, connectString)

                        If _nextDate.Length Then
                            Dim _flag As Boolean = False

                            ' With datumBis set, every deadline up to that date is included,
                            ' including overdue ones; without it, only deadlines from today
                            ' onward. Both checks use CDate, which parses in the current culture.
                            If datumBis.Length Then
                                If CDate(_nextDate) <= CDate(datumBis) Then _flag = True
                            Else
                                If CDate(_nextDate) >= Date.Today Then _flag = True
                            End If

                            If _flag Then

                                Dim _drNew As DataRow
                                _drNew = _dTbl.NewRow

                                ' ID here is the claim's own ID from Inkasso; the case reference
                                ' is in FALLID, ZNR and BEREICH.
                                _drNew("ID") = _fallID
                                _drNew("FALLID") = IsVar(_dr("FALLID"))
                                _drNew("ZNR") = IsVar(_dr("ZNR"))
                                _drNew("BEREICH") = IsVar(_dr("BEREICH"))
                                _drNew("NAME") = IsVar(_dr("NAME"))
                                _drNew("BEZ") = GetVerfahrensbezeichnung(_folgeNr)
                                _drNew("DATUM") = _nextDate
                                _drNew("BENUTZER") = IsVar(_dr("BENUTZER"))
                                _dTbl.Rows.Add(_drNew)

                            End If

                        End If


                    Next
                End If

                Return _dTbl

            End Function

            ''' <summary>
            ''' Only the Pfändung procedure has a successor chain: 1 to 3, 3 to 5, 5 to 56 and 56 to
            ''' 7. Every other procedure, and steps such as 31, 32 or 99, return 0.
            ''' </summary>
            Public Shared Function GetNextStep(ByVal verfahren As String,
                                               ByVal currentStep As Integer) As Integer

                Dim folgeNr As Integer = 0

                If verfahren = Inkassoverfahren.Pfändung Then
                    If currentStep = Schritt.Betreibungsbegehren Then
                        folgeNr = Schritt.Zahlungsbefehl
                    ElseIf currentStep = Schritt.Zahlungsbefehl Then
                        folgeNr = Schritt.Fortsetzungsbegehren
                    ElseIf currentStep = Schritt.Fortsetzungsbegehren Then
                        folgeNr = Schritt.Pfändung
                    ElseIf currentStep = Schritt.Pfändung Then
                        folgeNr = Schritt.Verwertungsbegehren
                    End If
                End If

                Return folgeNr

            End Function

            ''' <summary>
            ''' Returns the due date of the given next step as dd.MM.yyyy, or an empty string when
            ''' no rule covers the step or the base date is missing.
            ''' </summary>
            Public Shared Function GetNextDate(ByVal verfahren As String,
                                               ByVal forderungsID As String,
                                               ByVal FolgeNr As Integer,
                                               ByVal connectString As String) As String

                Dim nextDate As String = String.Empty

                Dim previousDate As String = String.Empty
                Dim addDays As Integer = 0

                ' The only rule: a Fortsetzungsbegehren is due 20 days after the Rechtsöffnung
                ' date, or after the Zahlungsbefehl date when no Rechtsöffnung is recorded.
                If verfahren = Inkassoverfahren.Pfändung AndAlso FolgeNr = Schritt.Fortsetzungsbegehren Then
                    addDays = 20
                    previousDate = GetDate(forderungsID, Schritt.Rechtsöffnung, connectString)
                    If previousDate.Length = 0 Then
                        previousDate = GetDate(forderungsID, Schritt.Zahlungsbefehl, connectString)
                    End If
                End If

                If previousDate.Length Then
                    ' CType parses the stored text in the current culture; the result is
                    ' reformatted as dd.MM.yyyy, e.g. base date on the 5th gives the 25th.
                    Dim myDate As Date = CType(previousDate, Date)
                    myDate = myDate.AddDays(addDays)
                    nextDate = myDate.ToString("dd.MM.yyyy")
                End If

                Return nextDate

            End Function

            ''' <summary>
            ''' Returns the date of one step of a claim, but only if exactly one row matches and its
            ''' value passes IsDate; zero or several matches give an empty string.
            ''' </summary>
            Private Shared Function GetDate(ByVal forderungsID As String,
                                            ByVal FolgeNr As Integer,
                                            ByVal connectString As String) As String

                Dim theDate As String = String.Empty
                Dim _sSQL As String

                '---------- Schritt FolgeNr)
                _sSQL = "Select DATUM From InkassoPos"
                _sSQL &= " Where ID='" & Replace(forderungsID, "'", "''") & "'"
                ' The step code is compared as a quoted literal, the same form Verfahren.GetItem
                ' uses in its filter.
                _sSQL &= " And FOLGE='" & FolgeNr.ToString & "'"
                Dim _alist As ArrayList = LoadDataArray(_sSQL, connectString)
                If _alist IsNot Nothing AndAlso _alist.Count = 1 Then
                    Dim _datum As String = IsVar(_alist(0))
                    If IsDate(_datum) Then theDate = _datum
                End If

                Return theDate

            End Function

            ''' <summary>
            ''' Records a task for a step of a case in the task module and, for steps 1, 5 and 7,
            ''' also the matching date column in the case's Pendenz row. It returns the first error
            ''' text or an empty string.
            ''' </summary>
            Public Shared Function UpdateAufgabe(ByVal schrittNr As Integer,
                                                 ByVal fallID As String,
                                                 ByVal fallZNR As String,
                                                 ByVal fallBEREICH As String,
                                                 ByVal datumPer As String,
                                                 ByVal benutzerLogin As String,
                                                 ByVal connectString As String) As String

                ' An empty case ID or the "-" placeholder that Verfahren.Item.Save writes for a
                ' missing case means there is nothing to link, so the call quietly returns.
                If fallID.Length = 0 Or fallID = "-" Then
                    Return String.Empty
                End If

                '------ Pendenz für Aufgabenkontrolle 
                Dim _field_Folge As String = String.Empty
                Dim _field_Datum As String = String.Empty
                Dim _selective As Boolean = True

                ' Steps 1, 5 and 7 each own a pair of header columns (HEAD_FOLGE1/DATUM1 to
                ' HEAD_FOLGE3/DATUM3); every other step code takes the non-selective path below.
                If schrittNr = Schritt.Betreibungsbegehren Then
                    _field_Folge = "HEAD_FOLGE1"
                    _field_Datum = "DATUM1"
                ElseIf schrittNr = Schritt.Fortsetzungsbegehren Then
                    _field_Folge = "HEAD_FOLGE2"
                    _field_Datum = "DATUM2"
                ElseIf schrittNr = Schritt.Verwertungsbegehren Then
                    _field_Folge = "HEAD_FOLGE3"
                    _field_Datum = "DATUM3"
                End If

                '-------- Aufgabe ermitteln
                Dim kCard As String = ""

                ' For other steps the task template is looked up as a control card by module, area
                ' and step code; when none exists the method returns before any query.
                If _field_Folge.Length = 0 Then
                    _selective = False
                    kCard = gecko.lib.Karteien.Verfahrensschritt.Kontrollaufgabe("PEKO", fallBEREICH, schrittNr.ToString, connectString)
                End If

                If _field_Folge.Length = 0 And kCard.Length = 0 Then Return String.Empty

                ' Selective mode finds KPunkt rows whose FOLGE equals the header column chosen
                ' above for the same area. Otherwise it reads the one KPunkt row with the card ID.
                ' Both forms are then restricted to module PEKO and the given area.
                Dim _sSQL As String = "Select KPunkt.ID, KPunkt.BEZ, KPunkt.FOLGE, KPunkt.VERANTW"
                If _selective Then
                    _sSQL &= " From KPunkt,HEADERPEN"
                    _sSQL &= " Where (KPunkt.BEREICH=HEADERPEN.BEREICH)"
                    ' The column name is spliced in as an identifier, and it can only be one of
                    ' the three fixed HEAD_FOLGE names set above.
                    _sSQL &= " And (KPunkt.FOLGE=HEADERPEN." & _field_Folge & ")"
                Else
                    _sSQL &= " From KPunkt"
                    _sSQL &= " Where KPunkt.ID='" & Replace(kCard, "'", "''") & "'"
                End If
                _sSQL &= " And KPunkt.MODUL='PEKO'"
                _sSQL &= " And KPunkt.BEREICH='" & Replace(fallBEREICH, "'", "''") & "'"

                Dim _dt As DataTable
                _dt = GetDataTable(_sSQL, connectString)

                Dim _lastResponse As String = String.Empty

                If _dt IsNot Nothing Then

                    ' At most one task is saved: the loop stops at the first error, after the
                    ' first row in non-selective mode, and after the Pendenz update in selective
                    ' mode.
                    For Each _dr As DataRow In _dt.Rows

                        ' The task carries the case key, the KPunkt template's ID, label, step and
                        ' responsible person, and the step date passed in as datumPer.
                        Dim _item As New gecko.lib.Aufgaben.Termin.Item("PEKO")
                        _item.Bereich = fallBEREICH
                        _item.FALLID = fallID
                        _item.ZNR = fallZNR
                        _item.ID = IsVar(_dr("ID"))
                        _item.Bezeichnung = IsVar(_dr("BEZ"))
                        _item.FolgeNr = IsVar(_dr("FOLGE"))
                        _item.Datum = datumPer
                        _item.Verantwortlich = IsVar(_dr("VERANTW"))

                        _lastResponse = _item.Save(benutzerLogin, connectString)
                        If _lastResponse.Length Then Exit For

                        If _selective = False Then
                            Exit For
                        End If

                        ' Kopfzeile der Pendenz auf neuesten Stand bringen
                        _sSQL = "Update Pendenz"
                        _sSQL &= " Set " & _field_Datum & "='" & Replace(datumPer, "'", "''") & "'"
                        _sSQL &= " Where BEREICH='" & Replace(fallBEREICH, "'", "''") & "'"
                        _sSQL &= " And ID='" & Replace(fallID, "'", "''") & "'"
                        _sSQL &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"

                        _lastResponse = DbsExecuteNoneQuery(_sSQL, connectString)
                        Exit For

                    Next

                    ' Either the save error or the Pendenz update error is passed on; an empty
                    ' table or no matching template gives an empty string.
                    If _lastResponse.Length Then Return _lastResponse


                End If

                Return String.Empty

            End Function

            ''' <summary>
            ''' Records the start of a claim procedure: it takes the case date from Geschäft.Datum
            ''' with index 1 and saves it as a Betreibungsbegehren step on the case's claim.
            ''' </summary>
            Public Shared Function AddEingang(ByVal fallID As String,
                                              ByVal fallZNR As String,
                                              ByVal fallBEREICH As String,
                                              ByVal benutzerLogin As String,
                                              ByVal connectString As String) As String

                If fallID.Length = 0 Or fallID = "-" Then
                    Return String.Empty
                End If

                '----- ForderungsID ermitteln
                Dim _id As String = Registerkontrolle.Inkasso.Forderung.GetItemID(fallBEREICH,
                                                                                  fallID,
                                                                                  fallZNR,
                                                                                  connectString)
                ' Unlike UpdateSchritt, a missing claim is reported as an error text here.
                If _id.Length = 0 Then
                    Return "ItemID konnte nicht gelesen werden."
                End If

                '*********** Eingangsdatum
                Dim _datum As String = Geschäft.Datum(1,
                                                      fallID,
                                                      fallZNR,
                                                      fallBEREICH,
                                                      connectString)
                ' No case date means nothing to record, and this is not treated as an error.
                If _datum.Length = 0 Then Return String.Empty

                '****************************************
                '***** Forderungs-Verfahren datieren
                '****************************************

                '----- FolgeNr ermitteln
                Dim _folgeNr As Integer
                ' Only areas "ALIK" and "IB" get the step; other areas return empty, but only
                ' after the claim and date lookups above have run.
                If fallBEREICH = "ALIK" Or fallBEREICH = "IB" Then
                    _folgeNr = Schritt.Betreibungsbegehren
                Else
                    Return String.Empty
                End If

                ' A new step with amount 0 and empty reference; Verfahren.Item.Save turns the
                ' empty reference into "-" and upserts by claim ID and step code.
                Dim _verfahren As New Verfahren.Item
                _verfahren.ID = _id
                _verfahren.FolgeNr = _folgeNr
                _verfahren.Datum = _datum
                _verfahren.Betrag = "0"
                _verfahren.Referenz = ""
                _verfahren.FallID = fallID
                _verfahren.FallZNR = fallZNR
                _verfahren.FallBEREICH = fallBEREICH

                Dim response As String
                ' False skips the task and case-date updates that Save would otherwise run after
                ' writing.
                response = _verfahren.Save(False, benutzerLogin, connectString)

                Return response

            End Function

            ''' <summary>
            ''' Sets the date of one step of the case's claim, creating the step if it does not
            ''' exist yet. It returns an error text or an empty string.
            ''' </summary>
            Public Shared Function UpdateSchritt(ByVal fallID As String,
                                                 ByVal fallZNR As String,
                                                 ByVal fallBEREICH As String,
                                                 ByVal verfahrensNr As Integer,
                                                 ByVal datumPer As String,
                                                 ByVal benutzerLogin As String,
                                                 ByVal connectString As String) As String

                If fallID.Length = 0 Or fallBEREICH.Length = 0 Then
                    Return String.Empty
                End If

                '----- ForderungsID ermitteln
                Dim _id As String = Registerkontrolle.Inkasso.Forderung.GetItemID(fallBEREICH,
                                                                                  fallID,
                                                                                  fallZNR,
                                                                                  connectString)
                ' A case without a claim is not an error here; the call returns an empty string.
                If _id.Length = 0 Then Return ""

                Dim newVerfahren As Boolean = False
                ' GetItem returns Nothing for zero or several matching rows, so in either case a
                ' new step is built and upserted under the same key.
                Dim _item As Inkasso.Verfahren.Item = Inkasso.Verfahren.GetItem(_id, verfahrensNr, connectString)
                If _item Is Nothing Then
                    newVerfahren = True
                    _item = New Inkasso.Verfahren.Item
                End If

                ' The Datum setter normalises to dd.MM.yyyy; a value that is not a date becomes
                ' "-", which Save still accepts.
                _item.Datum = datumPer

                ' Only a new step gets its key and defaults here; an existing step keeps its
                ' amount, reference and case key and changes only its date.
                If newVerfahren Then
                    _item.ID = _id
                    _item.FolgeNr = verfahrensNr
                    _item.Betrag = "0"
                    _item.Referenz = ""
                    _item.FallID = fallID
                    _item.FallZNR = fallZNR
                    _item.FallBEREICH = fallBEREICH
                End If

                Dim response As String
                response = _item.Save(False, benutzerLogin, connectString)

                Return response

            End Function

            ''' <summary>
            ''' Deletes one step of the case's claim by claim ID and step code. A missing claim is
            ''' reported, but empty case fields simply return.
            ''' </summary>
            Public Shared Function DeleteSchritt(ByVal fallID As String,
                                                 ByVal fallZNR As String,
                                                 ByVal fallBEREICH As String,
                                                 ByVal verfahrensNr As Integer,
                                                 ByVal connectString As String) As String

                If fallID.Length = 0 Or fallBEREICH.Length = 0 Then
                    Return String.Empty
                End If

                '----- ForderungsID ermitteln
                Dim _id As String = Registerkontrolle.Inkasso.Forderung.GetItemID(fallBEREICH,
                                                                                  fallID,
                                                                                  fallZNR,
                                                                                  connectString)
                If _id.Length = 0 Then Return "ItemID konnte nicht gelesen werden."


                Dim response As String
                ' The step code becomes text for the FOLGE condition; Verfahren.Delete rejects
                ' only an empty code.
                response = Verfahren.Delete(_id, CStr(verfahrensNr), connectString)

                Return response

            End Function

            ''' <summary>
            ''' Copies a claim amount into the INFO6 column of the case's Pendenz row. Non-numeric
            ''' input and empty or "-" case IDs return without any update.
            ''' </summary>
            Public Shared Function UpdateForderungsbetrag(ByVal betrag As String,
                                                          ByVal fallID As String,
                                                          ByVal fallZNR As String,
                                                          ByVal fallBEREICH As String,
                                                          ByVal benutzerLogin As String,
                                                          ByVal connectString As String) As String

                If fallID.Length = 0 Or fallID = "-" Then
                    Return String.Empty
                End If

                If Not (IsNumeric(betrag)) Then Return String.Empty

                Dim myBetrag As Double = CType(betrag, Double)

                '---- Pendenz INFO6 updaten
                Dim _field As String = "INFO6"  'Update Forderung
                Dim _sSQL As String = "Update Pendenz"
                ' The amount is written unquoted via Double.ToString, which uses the current
                ' culture's decimal separator and no grouping.
                _sSQL &= " Set " & _field & " = " & myBetrag.ToString
                _sSQL &= " Where BEREICH='" & Replace(fallBEREICH, "'", "''") & "'"
                _sSQL &= " And ID='" & Replace(fallID, "'", "''") & "'"
                _sSQL &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"

                Dim response As String
                response = DbsExecuteX(_sSQL, connectString)

                Return response

            End Function

        End Class

        ''' <summary>
        ''' Step rows in InkassoPos, keyed by claim ID and FOLGE, with lookup, delete and the
        ''' Item/Items/ItemsCollection trio.
        ''' </summary>
        Public Class Verfahren

            ''' <summary>
            ''' Returns the Referenz of the claim's step with FOLGE 3, which equals
            ''' Schritt.Zahlungsbefehl, but only when exactly one such row exists; otherwise empty.
            ''' </summary>
            Public Shared ReadOnly Property BetreibungsNr(forderungsID As String,
                                                          ByVal connectString As String) As String
                Get
                    Dim _betreibungsNr As String = String.Empty
                    Dim _items As New Registerkontrolle.Inkasso.Verfahren.Items
                    Dim _expression As String

                    _expression = "ID='" & Replace(forderungsID, "'", "''") & "'"
                    _expression &= " And FOLGE='" & 3.ToString & "'"
                    _items.Read(_expression, "", connectString)

                    If _items.List.Count = 1 Then
                        _betreibungsNr = _items.List(0).Referenz
                    End If

                    Return _betreibungsNr

                End Get
            End Property

            ''' <summary>
            ''' Returns the single step matching claim ID and step code, or Nothing for zero or
            ''' several matches.
            ''' </summary>
            Public Shared Function GetItem(ByVal forderungsID As String,
                                           ByVal folgeNr As Integer,
                                           ByVal connectString As String) As Item
                Dim _items As New Registerkontrolle.Inkasso.Verfahren.Items
                Dim _expression As String

                _expression = "ID='" & Replace(forderungsID, "'", "''") & "'"
                _expression &= " And FOLGE='" & folgeNr.ToString & "'"
                _items.Read(_expression, "FOLGE", connectString)

                If _items.List.Count = 1 Then Return _items.List(0)

                Return Nothing
            End Function

            ''' <summary>
            ''' Deletes by the composite key ID plus FOLGE; both parts must be non-empty, and
            ''' RecDel's response is passed back unchanged.
            ''' </summary>
            Public Shared Function Delete(ByVal strIdent As String,
                                          ByVal strFolgeNr As String,
                                          ByVal connectString As String) As String

                If (strIdent.Length = 0) Then
                    Return "ID nicht definiert"
                End If

                If strFolgeNr.Length = 0 Then
                    Return "FOLGE nicht definiert"
                End If

                '********** Hauptzeile löschen
                Dim whereField(1) As String
                Dim whereFieldValue(1) As String

                whereField(0) = "ID"
                whereField(1) = "FOLGE"

                whereFieldValue(0) = strIdent
                whereFieldValue(1) = strFolgeNr

                Dim response As String = RecDel("InkassoPos", whereField, whereFieldValue, connectString)

                Return response

            End Function

            ''' <summary>
            ''' One procedure step of a claim: step code, label, date, amount, reference, a
            ''' Rechtsvorschlag flag and the case key. It is loaded by Items.Read and written by
            ''' Save.
            ''' </summary>
            Class Item

                Private _id As String
                Private _folgeNr As Integer
                Private _folgeBez As String
                ''' <summary>
                ''' Single, unlike the Double amount on Forderung.Item; formatting and parsing
                ''' behave the same way.
                ''' </summary>
                Private _betrag As Single
                Private _datum As String
                Private _referenz As String
                Private _rechtsVorschlag As Boolean

                '******** Key zum Fall 
                Private _fallID As String
                Private _fallZNR As String
                Private _fallBEREICH As String

                Private _mutiertAm As String
                Private _mutiertDurch As String

                Public Property ID() As String
                    Get
                        Return _id
                    End Get
                    Set(ByVal value As String)
                        _id = value
                    End Set
                End Property

                Public Property FolgeNr() As Integer
                    Get
                        Return _folgeNr
                    End Get
                    Set(ByVal value As Integer)
                        _folgeNr = value
                    End Set
                End Property

                Public Property FolgeBezeichnung() As String
                    Get
                        Return _folgeBez
                    End Get
                    Set(ByVal value As String)
                        _folgeBez = value
                    End Set
                End Property


                Public Property Betrag() As String
                    Get
                        Return _betrag.ToString("#,##0.00")
                    End Get
                    Set(ByVal value As String)
                        If IsNumeric(value) Then
                            _betrag = System.Convert.ToSingle(value)
                        Else
                            _betrag = 0.0
                        End If
                    End Set
                End Property


                ''' <summary>
                ''' The setter normalises dates to dd.MM.yyyy and stores "-" for anything else, so
                ''' an empty or invalid input still passes Save's non-empty check.
                ''' </summary>
                Public Property Datum() As String
                    Get
                        Return _datum
                    End Get
                    Set(ByVal value As String)
                        If IsDate(value) Then
                            _datum = System.Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                        Else
                            _datum = "-"
                        End If
                    End Set
                End Property

                Public Property Referenz() As String
                    Get
                        Return _referenz
                    End Get
                    Set(ByVal value As String)
                        _referenz = value
                    End Set
                End Property

                ''' <summary>
                ''' Stored as RV: "1" for true, "0" for false.
                ''' </summary>
                Public Property Rechtsvorschlag() As Boolean
                    Get
                        Return _rechtsVorschlag
                    End Get
                    Set(ByVal value As Boolean)
                        _rechtsVorschlag = value
                    End Set
                End Property

                '******** Key zum Fall 
                Public Property FallID() As String
                    Get
                        Return _fallID
                    End Get
                    Set(ByVal value As String)
                        _fallID = value
                    End Set
                End Property

                Public Property FallZNR() As String
                    Get
                        Return _fallZNR
                    End Get
                    Set(ByVal value As String)
                        _fallZNR = value
                    End Set
                End Property

                Public Property FallBEREICH() As String
                    Get
                        Return _fallBEREICH
                    End Get
                    Set(ByVal value As String)
                        _fallBEREICH = value
                    End Set
                End Property

                '******** Infos zur Behandlung dieses Datensatzes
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
                ''' Initialises every text field to an empty string so that Save's .Length checks
                ''' work; MutiertAm and MutiertDurch stay Nothing.
                ''' </summary>
                Public Sub New()
                    _id = String.Empty
                    _folgeNr = 0
                    _folgeBez = String.Empty
                    _betrag = 0
                    _datum = String.Empty
                    _referenz = String.Empty
                    _fallID = String.Empty
                    _fallZNR = String.Empty
                    _fallBEREICH = String.Empty
                End Sub

                Public Sub New(ByVal dr As System.Data.DataRow)
                    _id = String.Empty
                    _folgeNr = 0
                    _folgeBez = String.Empty
                    _betrag = 0
                    _datum = String.Empty
                    _referenz = String.Empty
                    _fallID = String.Empty
                    _fallZNR = String.Empty
                    _fallBEREICH = String.Empty
                    CollectData(dr)
                End Sub

                ''' <summary>
                ''' Reads by column name from an InkassoPos row; DATUM is taken as stored, bypassing
                ''' the Datum setter's normalisation.
                ''' </summary>
                Private Sub CollectData(ByVal dr As System.Data.DataRow)
                    Dim _s As String
                    _id = IsVar(dr("ID"))
                    ' CInt throws if FOLGE is empty or not numeric, so one bad row makes the whole
                    ' Items.Read fail.
                    _folgeNr = CInt(IsVar(dr("FOLGE")))
                    _folgeBez = IsVar(dr("BEZ"))
                    _datum = IsVar(dr("DATUM"))
                    _referenz = IsVar(dr("REFERENZ"))

                    _s = IsVar(dr("BETRAG"))
                    If IsNumeric(_s) Then _betrag = CSng(_s)

                    _rechtsVorschlag = False
                    If IsVar(dr("RV")) = "1" Then _rechtsVorschlag = True

                    _fallID = IsVar(dr("FALLID"))
                    _fallZNR = IsVar(dr("ZNR"))
                    _fallBEREICH = IsVar(dr("BEREICH"))

                    _mutiertAm = IsVar(dr("MDATUM"))
                    _mutiertDurch = IsVar(dr("BENUTZER"))

                End Sub

                ''' <summary>
                ''' Validates the key and date, upserts the step by ID and FOLGE, and optionally
                ''' propagates the date to tasks and to the case's status dates. The first error
                ''' text ends the sequence.
                ''' </summary>
                Public Function Save(ByVal pUpdateAufgabenkontrolle As Boolean,
                                     ByVal benutzerID As String,
                                     ByVal connectString As String) As String

                    If _id.Length = 0 Then
                        Return "ID Forderung nicht definiert"
                    End If

                    If _folgeNr = 0 Then
                        Return "FOLGE nicht definiert"
                    End If

                    If _datum.Length = 0 Then
                        Return "DATUM nicht definiert"
                    End If

                    If _referenz.Length = 0 Then _referenz = "-"
                    If _fallID.Length = 0 Then _fallID = "-"
                    ' Same rule as Forderung.Item.Save: "7" is stored as "07", and empty becomes
                    ' "-".
                    If _fallZNR.Length = 0 Then _fallZNR = "-" Else _fallZNR = _fallZNR.PadLeft(2, "0"c)
                    If _fallBEREICH.Length = 0 Then _fallBEREICH = "-"

                    Dim response As String

                    Dim whereField(1) As String
                    Dim whereFieldValue(1) As String
                    whereField(0) = "ID"
                    whereField(1) = "FOLGE"

                    whereFieldValue(0) = _id
                    whereFieldValue(1) = _folgeNr.ToString

                    ' Columns 0 to 10 (11 entries), pairing by index with chgFieldValue; the
                    ' amount is written with the current culture's decimal separator.
                    Dim chgField(10) As String
                    Dim chgFieldValue(10) As String

                    chgField(0) = "ID"
                    chgField(1) = "FOLGE"
                    chgField(2) = "BEZ"
                    chgField(3) = "DATUM"
                    chgField(4) = "DATSORT"
                    chgField(5) = "BETRAG"
                    chgField(6) = "REFERENZ"
                    chgField(7) = "RV"
                    chgField(8) = "FALLID"
                    chgField(9) = "ZNR"
                    chgField(10) = "BEREICH"

                    chgFieldValue(0) = _id
                    chgFieldValue(1) = _folgeNr.ToString
                    chgFieldValue(2) = _folgeBez
                    chgFieldValue(3) = _datum
                    chgFieldValue(4) = gecko.lib.Runtime.gFormat.ConvDatum(_datum, True)
                    chgFieldValue(5) = _betrag.ToString
                    chgFieldValue(6) = _referenz
                    If _rechtsVorschlag Then chgFieldValue(7) = "1" Else chgFieldValue(7) = "0"
                    chgFieldValue(8) = _fallID
                    chgFieldValue(9) = _fallZNR
                    chgFieldValue(10) = _fallBEREICH

                    response = String.Empty
                    ' Existence is checked on the composite key, so the same step code for another
                    ' claim is a separate row.
                    If RecIsAdded("InkassoPos", whereField, whereFieldValue, connectString) Then
                        response = RecEdit("InkassoPos", chgField, chgFieldValue, whereField, whereFieldValue, benutzerID, connectString)
                    Else
                        response = RecAdd("InkassoPos", chgField, chgFieldValue, benutzerID, connectString)
                    End If

                    '----- Termine updaten
                    If response.Length = 0 AndAlso pUpdateAufgabenkontrolle Then

                        If _fallID.Length = 0 Then Return response

                        '----- Fälligkeiten für alle beteiligten Personen updaten (pE)
                        response = Basis.UpdateAufgabe(_folgeNr, _fallID, _fallZNR, _fallBEREICH, _datum, benutzerID, connectString)
                        If response.Length Then Return response

                        '----- Gibt es einen Schritt in den Geschäftsummständen
                        Dim _schritt As String = gecko.lib.Karteien.Verfahrensschritt.Kontrollaufgabe("PEKO", _fallBEREICH, _folgeNr.ToString, connectString)
                        If _schritt.Length Then

                            Dim statusSchritt As String = gecko.lib.Karteien.Verfahrensschritt.FolgeNr("PEKO", _fallBEREICH, _schritt, connectString)
                            If statusSchritt.Length Then

                                Dim statusIndex As Integer = HeaderItem.FolgeNrIndex(_fallBEREICH, statusSchritt, connectString)
                                ' -1 means the area's header has no column for that step, and
                                ' nothing is written.
                                If statusIndex <> -1 Then

                                    response = Registerkontrolle.Geschäft.UpdateDatum(_fallBEREICH,
                                                                                      _fallID,
                                                                                      _fallZNR,
                                                                                      statusIndex,
                                                                                      _datum,
                                                                                      connectString)
                                    If response.Length Then Return response 'Fehler im SQL
                                End If
                            End If
                        End If
                    End If

                    Return response

                End Function


            End Class

            ''' <summary>
            ''' Loads InkassoPos rows into List as Verfahren items.
            ''' </summary>
            Class Items
                Private _items As ItemsCollection
                Public Property List() As ItemsCollection
                    Get
                        Return _items
                    End Get
                    Set(ByVal value As ItemsCollection)
                        _items = value
                    End Set
                End Property

                Public Sub New()
                    _items = New ItemsCollection
                End Sub

                ''' <summary>
                ''' Works like Forderung.Items.Read (filter and sort inserted verbatim, list
                ''' appended without clearing), but an empty sort defaults to FOLGE so steps load in
                ''' step-code order.
                ''' </summary>
                Public Sub Read(ByVal filterExpression As String,
                                ByVal sortExpression As String,
                                ByVal connectString As String)

                    If sortExpression.Length = 0 Then sortExpression = "FOLGE"

                    Dim _sSQL As String = "Select * From InkassoPos"
                    Dim _dt As System.Data.DataTable

                    If (filterExpression.Length) Then
                        _sSQL &= " Where " & filterExpression
                    End If

                    If (sortExpression.Length) Then
                        _sSQL &= " Order By " & sortExpression
                    End If

                    _dt = GetDataTable(_sSQL, connectString)
                    If _dt IsNot Nothing Then

                        For Each _dr As System.Data.DataRow In _dt.Rows

                            Dim _item As Verfahren.Item = New Verfahren.Item(_dr)
                            List.Add(_item)

                        Next
                    End If
                End Sub
            End Class

            ''' <summary>
            ''' Typed wrapper over CollectionBase for Verfahren items; the Friend Add limits
            ''' appending to this assembly, and the indexer converts the stored Object on read.
            ''' </summary>
            Class ItemsCollection
                Inherits CollectionBase

                Default Public Property Item(ByVal index As Integer) As Verfahren.Item
                    Get
                        Return List.Item(index)
                    End Get
                    Set(ByVal value As Verfahren.Item)
                        List.Item(index) = value
                    End Set
                End Property

                Friend Function Add(ByVal value As Verfahren.Item) As Integer
                    Return (MyBase.List.Add(value))
                End Function

            End Class

        End Class
#End Region

    End Class

End Namespace
