Imports gecko.runtime
Imports gecko.runtime.DataLayer


Namespace Registerkontrolle
Partial Public Class Notizen

    ''' <summary>
    ''' One note row. It is either built from a DataRow by Items.Read or created empty by callers,
    ''' and Save1 writes it back.
    ''' </summary>
    Public Class Item
#Region " Members "
        ' Fields
        Private _itemID As String = String.Empty
        ''' <summary>
        ''' Key fields default to empty strings, so Save1 reports a missing value on an unset new
        ''' Item instead of failing on Nothing.Length. _mutiertAm and _mutiertDurch start as
        ''' Nothing.
        ''' </summary>
        Private _modul As String = String.Empty
        Private _gruppe As String = ""
        Private _id As String = String.Empty
        Private _id2 As String = String.Empty
        Private _datum As String = String.Empty
        Private _notiz As String = String.Empty
        ''' <summary>
        ''' MutiertAm and MutiertDurch are filled from MDATUM and BENUTZER but are never sent by
        ''' Save1; the user is passed to UpdateRow separately as benutzerID.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        ' Properties
        Public Property ItemID() As String
            Get
                Return _itemID
            End Get
            Set(ByVal Value As String)
                _itemID = Value
            End Set
        End Property
        Public Property ModulID() As String
            Get
                Return _modul
            End Get
            Set(ByVal Value As String)
                _modul = Value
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
        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property
        Public Property ID2() As String
            Get
                Return _id2
            End Get
            Set(ByVal Value As String)
                _id2 = Value
            End Set
        End Property
        Public Property Datum() As String
            Get
                Return _datum
            End Get
            Set(ByVal Value As String)
                _datum = Value
            End Set
        End Property
        Public Property Notiz() As String
            Get
                Return _notiz
            End Get
            Set(ByVal Value As String)
                _notiz = Value
            End Set
        End Property
        Public Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
            Set(ByVal Value As String)
                _mutiertAm = Value
            End Set
        End Property
        Public Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
            Set(ByVal Value As String)
                _mutiertDurch = Value
            End Set
        End Property

#End Region
#Region " Constructors "
        ''' <summary>
        ''' Creates an empty item for a new note. Leaving ItemID empty makes Save1 assign a fresh
        ''' GUID.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly creates items from rows.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow)
            Call CollectData(dr)
        End Sub

#End Region
#Region " Methods "
        ''' <summary>
        ''' Each column is read by name, so the row must contain all nine columns, or the DataRow
        ''' indexer throws. Items.Read uses SELECT *, which supplies them.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _itemID = gecko.runtime.Format.ToString(dr(DefTbl.ItemID))
            _modul = gecko.runtime.Format.ToString(dr(DefTbl.MODUL))
            _gruppe = gecko.runtime.Format.ToString(dr(DefTbl.GRUPPE))
            _id = gecko.runtime.Format.ToString(dr(DefTbl.ID))
            _id2 = gecko.runtime.Format.ToString(dr(DefTbl.ID2))
            _datum = gecko.runtime.Format.ToString(dr(DefTbl.DATUM))
            _notiz = gecko.runtime.Format.ToString(dr(DefTbl.NOTIZ))
            _mutiertAm = gecko.runtime.Format.ToString(dr(DefTbl.MDATUM))
            _mutiertDurch = gecko.runtime.Format.ToString(dr(DefTbl.BENUTZER))
        End Sub

        ''' <summary>
        ''' Schreibt die Werte in die DB
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Rückgabewert: errorMessage. Bei einem Fehler wird eine Meldung im Format 'Sub erweitem: Text und (ADO Message)' zurückgegeben</remarks>
        Public Function Save1(ByVal benutzerID As String, areaID As String, ByVal connectString As String) As String

            ' Prüfen Pflichtfelder: GRUPPE,DATUM,ID,ID2
            If _modul.Length = 0 Then Return "MODUL nicht definiert"
            If _gruppe.Length = 0 Then Return "GRUPPE nicht definiert"
            If _id.Length = 0 Then Return "ID nicht definiert"
            If _id2.Length = 0 Then Return "ID2 nicht definiert"
            If _datum.Length = 0 Then Return "DATUM nicht definiert"

            ' The date check follows the emptiness checks so an empty DATUM gets its own message.
            ' The CDate calls below depend on this check having passed.
            If Not Validation.IsDate(_datum) Then Return "DATUM nicht korrekt"

            ' AREAID matters only for ANBU. For other modules it is reset to empty, so an empty
            ' value is what gets written.
            If _modul = "ANBU" Then
                If areaID.Length = 0 Then Return "AREAID nicht definiert"
            Else
                areaID = ""
            End If
            'Neues Item?
            If _itemID.Length = 0 Then
                ' A blank ItemID marks a new note. The GUID is stored on the instance before the
                ' write, so a later Save1 on the same object reuses it.
                _itemID = FormatValue.NewGUID
            End If

            Dim aDbResult As DbOperationResult

            ' The branches differ in which columns go into the first array pair. ANBU uses the key
            ' plus AREAID. EVENT uses ItemID alone and passes the key columns as data. All others
            ' use the key without AREAID and send AREAID with the data.
            If _modul = "ANBU" Then
                ' DATSORT is the parsed DATUM reformatted as yyyy.MM.dd, so that string ordering
                ' matches date ordering in the queries.
                aDbResult = DataLayer.UpdateRow(cTableName,
                                                        New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.ID2, DefTbl.DATUM, DefTbl.AREAID},
                                                        New String() {_modul, _gruppe, _id, _id2, _datum, areaID},
                                                        New String() {DefTbl.ItemID, DefTbl.NOTIZ, DefTbl.DATSORT},
                                                        New String() {_itemID, _notiz, CDate(_datum).ToString("yyyy.MM.dd")},
                                                        benutzerID, connectString, pt, False, False)

            ElseIf _modul = "EVENT" Then
                aDbResult = DataLayer.UpdateRow(cTableName,
                                                        New String() {DefTbl.ItemID},
                                                        New String() {_itemID},
                                                        New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.ID2, DefTbl.DATUM, DefTbl.NOTIZ, DefTbl.DATSORT, DefTbl.AREAID},
                                                        New String() {_modul, _gruppe, _id, _id2, _datum, _notiz, CDate(_datum).ToString("yyyy.MM.dd"), areaID},
                                                        benutzerID, connectString, pt, False, False)
            Else
                aDbResult = DataLayer.UpdateRow(cTableName,
                                                        New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.ID2, DefTbl.DATUM},
                                                        New String() {_modul, _gruppe, _id, _id2, _datum},
                                                        New String() {DefTbl.ItemID, DefTbl.NOTIZ, DefTbl.DATSORT, DefTbl.AREAID},
                                                        New String() {_itemID, _notiz, CDate(_datum).ToString("yyyy.MM.dd"), areaID},
                                                        benutzerID, connectString, pt, False, False)

            End If

            ' Rückgabe
            Return aDbResult.ErrorMessage
        End Function


#End Region
    End Class

End Class
End Namespace
