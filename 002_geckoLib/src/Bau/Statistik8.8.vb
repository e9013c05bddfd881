' Reads, writes and deletes rows of the BauBuilding, BauBuildEnt and BauDwelling tables through
' gecko.runtime.DataLayer, building the SQL as plain strings. For Gebäude and Eingang the pattern
' is the same: a filter fragment is built from the case keys FALLID and ZNR, then an Items.Read
' runs a joined SELECT that leaves out rows whose LC is 'J'. Each result row becomes an Item whose
' constructor copies the columns, and a typed ItemsCollection holds these Items. Single values
' come from a private GetValue, while existence checks and deletes go through DataLayer helpers
' keyed by column and value arrays. Eingang.Item.Save first checks whether its key row exists and
' then chooses between update and insert. Failures travel as strings: methods return a fixed
' message or the DataLayer ErrorMessage, and the code treats a non-empty message as failure.
Imports gecko.runtime 'Format, Validation, DataLayer

Namespace Bau
Partial Public Class Statistik8

    Partial Public Class Gebäude

#Region "Items Definitions"

        Partial Public Class Items


            '********* Procedure: Read *******************************************************************
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal params As gecko.[lib].Karteien.Mandant.CurrentParameter, ByVal connectString As String)
                '(C)
                Dim strSQL As String
                Dim tbl As DataTable
                Dim dr As DataRow
                Dim newItem As Item
                Dim sortExpr As String

                ' Builds one Item per matching BauBuilding row and appends it to List; every Item
                ' also receives params and connectString. An empty sortExpression gives the
                ' default order "BauBuilding.FALLID, BauBuilding.ZNR, Gebaeude.EGID", which sorts
                ' by case, then ZNR, then building EGID.
                sortExpr = sortExpression
                If sortExpr.Length = 0 Then
                    sortExpr = "BauBuilding.FALLID"
                    sortExpr = sortExpr + ", BauBuilding.ZNR"
                    sortExpr = sortExpr + ", Gebaeude.EGID"
                End If

                ' Columns from BauBuilding and BauPRO are named one by one. Gebaeude.* adds every
                ' column of the joined building row, so each result row carries the building's own
                ' column names next to the case columns.
                strSQL = "SELECT BauBuilding.FALLID"
                strSQL = strSQL + ", BauBuilding.ZNR"
                strSQL = strSQL + ", BauBuilding.JAHR"
                strSQL = strSQL + ", BauBuilding.VERBUCHT"
                strSQL = strSQL + ", BauBuilding.NEU"
                strSQL = strSQL + ", BauBuilding.ArtDerArbeiten"
                strSQL = strSQL + ", BauBuilding.GDATEXP"
                strSQL = strSQL + ", BauPRO.PROJBEZ"
                strSQL = strSQL + ", BauPRO.EPROID"
                strSQL = strSQL + ", BauPRO.ARBEIT"
                strSQL = strSQL + ", BauPRO.KONTROLLE"
                strSQL = strSQL + ", Gebaeude.*"
                strSQL = strSQL + " FROM BauBuilding"
                ' Both joins are INNER. A BauBuilding row with no Gebaeude row (GEBID=ID), or with
                ' no BauPRO row sharing both FALLID and ZNR, is not returned. One BauBuilding row
                ' gives one result row per matching BauPRO row.
                strSQL = strSQL + " INNER JOIN Gebaeude ON (BauBuilding.GEBID=Gebaeude.ID)"
                strSQL = strSQL + " INNER JOIN BauPRO ON (BauBuilding.FALLID=BauPRO.FALLID"
                strSQL = strSQL + " And BauBuilding.ZNR=BauPRO.ZNR)"
                ' Rows with LC='J' are always excluded. The caller's filter is ANDed after this
                ' condition, so it must be a complete boolean SQL expression with table-qualified
                ' columns, e.g. "BauBuilding.FALLID='12'".
                strSQL = strSQL + " WHERE BauBuilding.LC<>'J'"
                If filterExpression.Length <> 0 Then
                    strSQL = strSQL + " And " + filterExpression
                End If
                strSQL = strSQL + " ORDER BY " + sortExpr
                ' If GetData returns Nothing, List is left as it was. Otherwise the rows are
                ' appended and do not replace earlier content.
                tbl = gecko.runtime.DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
                If Not tbl Is Nothing Then
                    For Each dr In tbl.Rows
                        newItem = New Item(dr, params, connectString)
                        List.Add(newItem)
                    Next dr
                End If

            End Sub
            '********* Procedure: Read *******************************************************************

        End Class

        ''' <summary>
        ''' Typed wrapper over CollectionBase for Gebäude.Item. The indexer casts each element back
        ''' with CType, Add is Friend so only code in this assembly can call it, and Add returns the
        ''' index of the new element.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Default Public Property Item(ByVal index As Integer) As Gebäude.Item
                Get
                    Return CType(List.Item(index), Gebäude.Item)
                End Get
                Set(ByVal Value As Gebäude.Item)
                    List.Item(index) = Value
                End Set
            End Property

            Friend Function Add(ByVal value As Gebäude.Item) As Integer
                Return List.Add(value)
            End Function

        End Class

        'Fields definition
        Public Structure DefTbl
            ''' <summary>
            ''' A VB Structure must declare at least one instance field, and this private field
            ''' fills that need; the constants give column names.
            ''' </summary>
            Private Dummy As String
            '(A) 
            Public Const GEBID As String = "GEBID"
            Public Const EGID As String = "EGID"
            Public Const GDATEXP As String = "GDATEXP"
            '(B) BauBuilding
            Public Const ArtDerArbeiten As String = "ArtDerArbeiten"
            Public Const ARBID As String = "ARBID"
            Public Const LC As String = "LC"

        End Structure

#End Region

    End Class

#Region "Eingang"
    ''' <summary>
    ''' Groups the BauBuildEnt rows, which tie a case (FALLID, ZNR) to a GebEingang row through
    ''' EINGID and to a Gebaeude row through GEBID. It offers shared helpers for lookup, listing and
    ''' delete, plus Item, Items and ItemsCollection for loading and saving.
    ''' </summary>
    Public Class Eingang

        ''' <summary>
        ''' Table name used by every query in Eingang and its nested classes. Items.Read also uses
        ''' it as the column prefix, so filters passed to it must use the "BauBuildEnt." prefix.
        ''' </summary>
        Private Const cConstructionProjectBuildingEntrance As String = "BauBuildEnt"


        '********* Procedure: CreateTableBfs *****************************************************
        Public Shared Function CreateTableBfs() As DataTable
            Dim tbl As DataTable

            ' Returns an empty table named "Entrance" whose columns are all typed System.String.
            ' No rows are added, and the columns appear in the order they are added here.
            tbl = New DataTable("Entrance")
            '(A) identification
            tbl.Columns.Add("EGID", Type.GetType("System.String"))
            tbl.Columns.Add("EDID", Type.GetType("System.String"))
            tbl.Columns.Add("DESTNR", Type.GetType("System.String"))
            tbl.Columns.Add("DBABID", Type.GetType("System.String"))
            tbl.Columns.Add("DBAGID", Type.GetType("System.String"))
            tbl.Columns.Add("DBADID", Type.GetType("System.String"))
            tbl.Columns.Add("GGDENR", Type.GetType("System.String"))
            '(B) main definitions
            tbl.Columns.Add("DSTAT", Type.GetType("System.String"))
            tbl.Columns.Add("DSTR", Type.GetType("System.String"))
            tbl.Columns.Add("DEINR", Type.GetType("System.String"))
            tbl.Columns.Add("DSTRANR", Type.GetType("System.String"))
            tbl.Columns.Add("DSTRID", Type.GetType("System.String"))
            tbl.Columns.Add("DADRC", Type.GetType("System.String"))
            tbl.Columns.Add("DPLZ4", Type.GetType("System.String"))
            tbl.Columns.Add("DPLZZ", Type.GetType("System.String"))
            '(C) coordinates
            tbl.Columns.Add("DKODE", Type.GetType("System.String"))
            tbl.Columns.Add("DKODN", Type.GetType("System.String"))
            tbl.Columns.Add("DKODX", Type.GetType("System.String"))
            tbl.Columns.Add("DKODY", Type.GetType("System.String"))
            '(C) logs
            tbl.Columns.Add("DPLAUS", Type.GetType("System.String"))
            tbl.Columns.Add("DMUTDAT", Type.GetType("System.String"))
            tbl.Columns.Add("DEXPDAT", Type.GetType("System.String"))
            Return tbl
        End Function
        '********* Procedure: CreateTableBfs *****************************************************

        '********* Procedure: IsExisting *********************************************************
        Public Shared Function IsExisting(ByVal fallID As String, ByVal fallZNR As String, ByVal eingangsID As String, ByVal connectString As String) As Boolean
            '(C)
            Dim fields As String()
            Dim values As String()

            fields = New String() {"FALLID", "ZNR", "EINGID"}
            values = New String() {fallID, fallZNR, eingangsID}

            ' True when DataLayer finds a BauBuildEnt row matching all three key values. Item.Save
            ' uses the same key triple to choose between update and insert.
            Return gecko.runtime.DataLayer.RowIsAdded(cConstructionProjectBuildingEntrance, fields, values, connectString, pt, False)

        End Function
        '********* Procedure: IsExisting *********************************************************


        '********* Procedure: IsPublished ********************************************************
        Public Shared ReadOnly Property IsPublished(ByVal fallID As String, ByVal fallZNR As String, ByVal eingangsID As String, ByVal connectString As String) As Boolean
            Get
                Dim strDate As String

                ' Reads DDATEXP through GetValue, which ignores rows with LC='J'. The result is
                ' True only when Validation.IsDate accepts the returned string.
                strDate = GetValue(fallID, fallZNR, "DDATEXP", eingangsID, connectString)
                If Validation.IsDate(strDate) Then Return True
                Return False
            End Get
        End Property
        '********* Procedure: IsPublished ********************************************************

        '********* Procedure: GetValue ***********************************************************
        Private Shared Function GetValue(ByVal fallID As String, ByVal fallZNR As String, ByVal strColumnBEZ As String, ByVal eingangsID As String, ByVal connectString As String) As String
            Dim tableName As String
            Dim strSQL As String
            Dim value As String

            tableName = cConstructionProjectBuildingEntrance

            ' strColumnBEZ goes into the SQL unquoted as a column name, so it must name a
            ' BauBuildEnt column such as "DDATEXP". Each key value is quoted with its single
            ' quotes doubled, e.g. a ZNR of 1'2 becomes '1''2'.
            strSQL = "Select " + strColumnBEZ + " From " + tableName
            strSQL = strSQL + " Where FALLID='" + Replace(fallID, "'", "''") + "'"
            strSQL = strSQL + " And ZNR='" + Replace(fallZNR, "'", "''") + "'"
            strSQL = strSQL + " And EINGID='" + Replace(eingangsID, "'", "''") + "'"
            strSQL = strSQL + " And LC<>'J'"
            value = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)

            Return value
        End Function
        '********* Procedure: GetValue ***********************************************************

        '********* Function: GetItems ************************************************************
        Public Shared Function GetItems( _
        ByVal fallID As String, _
        ByVal fallZNR As String, _
        ByVal gebäudeID As String, _
        ByVal connectString As String) _
        As Eingang.Item()
            Dim filterExpression As String
            Dim itemList As Eingang.Items
            Dim ret As Eingang.Item() = Nothing

            ' The BauBuildEnt. prefix matches the table name Items.Read uses for its main table,
            ' which it joins with GebEingang, Gebaeude and Strasse. Quotes inside the values are
            ' doubled the same way as in GetValue.
            filterExpression = "BauBuildEnt.FALLID='" + Replace(fallID, "'", "''") + "'"
            filterExpression = filterExpression + " AND BauBuildEnt.ZNR='" + Replace(fallZNR, "'", "''") + "'"
            filterExpression = filterExpression + " AND BauBuildEnt.GEBID='" + Replace(gebäudeID, "'", "''") + "'"

            'read items
            itemList = New Eingang.Items
            ' Passing an empty sortExpression selects Items.Read's default order, so the array
            ' comes back sorted by FALLID, ZNR, EGID and EINGNR.
            itemList.Read(filterExpression, "", connectString)
            If Not itemList Is Nothing Then
                ' ReDim to Count-1 gives exactly Count slots, e.g. 3 rows give indices 0 to 2,
                ' filled in List order. With no matching rows this becomes ReDim ret(-1), a
                ' zero-length array rather than Nothing.
                ReDim ret(itemList.List.Count - 1)
                Dim ii As Integer = 0
                Dim entry As Eingang.Item
                For Each entry In itemList.List
                    ret(ii) = entry
                    ii = ii + 1
                Next entry
            End If

            Return ret

        End Function
        '********* Function: GetItems ************************************************************

        '********* Procedure: Delete *************************************************************
        Public Shared Function Delete(ByVal fallID As String, ByVal fallZNR As String, ByVal strEingangsID As String, ByVal boolDeleteWohnungen As Boolean, ByVal connectString As String) As String
            Dim fields As String()
            Dim values As String()
            Dim dbRes As gecko.runtime.DataLayer.DbOperationResult
            Dim sql As String

            ' An empty entrance ID returns a fixed message before any SQL runs. Otherwise the
            ' result is the first non-empty DataLayer error message, or the final DeleteRow
            ' message.
            If strEingangsID.Length = 0 Then
                Return "Eingang-ID nicht definiert"
            End If

            'delete wohnungen first
            If boolDeleteWohnungen Then
                ' With boolDeleteWohnungen set, every BauDwelling row of this case and entrance is
                ' deleted first, whatever its LC value. If that statement reports an error, the
                ' method returns it at once and the BauBuildEnt row is not deleted.
                sql = "DELETE FROM BauDwelling"
                sql = sql + " WHERE FALLID='" + Replace(fallID, "'", "''") + "'"
                sql = sql + " And ZNR='" + Replace(fallZNR, "'", "''") + "'"
                sql = sql + " And EINGID='" + Replace(strEingangsID, "'", "''") + "'"
                dbRes = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                If dbRes.ErrorMessage.Length <> 0 Then
                    Return dbRes.ErrorMessage
                End If
            End If

            'delete definition
            fields = New String() {"FALLID", "ZNR", "EINGID"}
            values = New String() {fallID, fallZNR, strEingangsID}

            ' Removes the BauBuildEnt row by the same three keys IsExisting checks; DeleteRow's
            ' ErrorMessage is returned as the result.
            dbRes = gecko.runtime.DataLayer.DeleteRow(cConstructionProjectBuildingEntrance, fields, values, connectString, pt)

            Return dbRes.ErrorMessage
        End Function
        '********* Procedure: Delete *************************************************************

#Region "item"
        '********* Item **************************************************************************
        Public Class Item

            ''' <summary>
            ''' String fields start as empty strings, so an Item built with New() can be filled
            ''' through its setters and then saved. Save tests only FallID, FallZNR, GebäudeID and
            ''' ID for emptiness.
            ''' </summary>
            Private _fallID As String = ""
            Private _fallZNR As String = ""
            Private _letztePublikation As String = "" 'ddatexp
            Private _gebäudeID As String = ""
            Private _gebäudeEGID As String = ""
            Private _parzelleID As String = ""
            Private _id As String = ""
            Private _edid As String = ""
            ''' <summary>
            ''' Default entrance number. An Item whose EingangsNr is never set is inserted by Save
            ''' with EINGNR "00".
            ''' </summary>
            Private _eingangsNr As String = "00"
            Private _externalEntranceID As String = ""
            Private _status As String = ""
            Private _strassenName As String = ""
            Private _hausNr As String = ""
            Private _koordinateE As Double = 0.0
            Private _koordinateN As Double = 0.0
            Private _plz4 As String = ""
            Private _plzz As String = ""
            Private _estrid1 As String = ""
            Private _esid As String = ""
            Private _amtlicherAdressCode As String = ""
            Private _amtlicheStrassenNr As String = ""
            Private _gemeindeNr As String = ""
            ''' <summary>
            ''' Created in New() and replaced in CollectData only when the STRID lookup finds
            ''' exactly one street. Strasse therefore holds a Strasse.Item after either constructor.
            ''' </summary>
            Private _strasse As gecko.[lib].Karteien.Strasse.Item
            Private __estrid As String

            ''' <summary>
            ''' FallID, FallZNR, GebäudeID, GebäudeEGID, ID, EDID and EingangsNr have setters
            ''' because Save writes exactly these seven values. The remaining properties are
            ''' read-only and are filled only by CollectData.
            ''' </summary>
            Public Property FallID() As String
                Get
                    Return Me._fallID
                End Get
                Set(ByVal Value As String)
                    Me._fallID = Value
                End Set
            End Property

            Public Property FallZNR() As String
                Get
                    Return Me._fallZNR
                End Get
                Set(ByVal Value As String)
                    Me._fallZNR = Value
                End Set
            End Property
            ''' <summary>
            ''' Holds DDATEXP as read from BauBuildEnt, without parsing. IsPublished applies
            ''' Validation.IsDate to the same column.
            ''' </summary>
            Public ReadOnly Property LetztePublikation() As String
                Get
                    Return Me._letztePublikation
                End Get
            End Property

            Public Property GebäudeID() As String
                Get
                    Return Me._gebäudeID
                End Get
                Set(ByVal Value As String)
                    Me._gebäudeID = Value
                End Set
            End Property
            Public Property GebäudeEGID() As String
                Get
                    Return Me._gebäudeEGID
                End Get
                Set(ByVal Value As String)
                    Me._gebäudeEGID = Value
                End Set
            End Property

            Public Property ID() As String
                Get
                    Return Me._id
                End Get
                Set(ByVal Value As String)
                    Me._id = Value
                End Set
            End Property

            Public Property EDID() As String
                Get
                    Return Me._edid
                End Get
                Set(ByVal Value As String)
                    Me._edid = Value
                End Set
            End Property

            Public Property EingangsNr() As String
                Get
                    Return Me._eingangsNr
                End Get
                Set(ByVal Value As String)
                    Me._eingangsNr = Value
                End Set
            End Property

            ''' <summary>
            ''' Filled from column DBADID, which CreateTableBfs also lists among the Entrance
            ''' columns.
            ''' </summary>
            Public ReadOnly Property ExternalEntranceID() As String
                Get
                    Return Me._externalEntranceID
                End Get
            End Property
            Public ReadOnly Property Status() As String
                Get
                    Return Me._status
                End Get
            End Property

            Public ReadOnly Property StrassenName() As String
                Get
                    Return Me._strassenName
                End Get
            End Property

            Public ReadOnly Property HausNr() As String
                Get
                    Return Me._hausNr
                End Get
            End Property

            Public ReadOnly Property KoordinateE() As Double
                Get
                    Return Me._koordinateE
                End Get
            End Property

            Public ReadOnly Property KoordinateN() As Double
                Get
                    Return Me._koordinateN
                End Get
            End Property

            ''' <summary>
            ''' ESID and ESTRID1 come from the LEFT JOINed Strasse row. For an entrance without a
            ''' matching street, they are read from null columns.
            ''' </summary>
            Public ReadOnly Property ESID() As String
                Get
                    Return Me._esid
                End Get
            End Property

            Public ReadOnly Property ESTRID1() As String
                Get
                    Return Me._estrid1
                End Get
            End Property

            ''' <summary>
            ''' These property names follow column names while their fields use other names. DPLZ4
            ''' and DPLZZ are read from Strasse's SPLZ and SPLZZ, not from GebEingang.
            ''' </summary>
            Public ReadOnly Property GDENR() As String
                Get
                    Return Me._gemeindeNr
                End Get
            End Property

            Public ReadOnly Property GADRC() As String
                Get
                    Return Me._amtlicherAdressCode
                End Get
            End Property

            Public ReadOnly Property DSTRANR() As String
                Get
                    Return Me._amtlicheStrassenNr
                End Get
            End Property

            Public ReadOnly Property DPLZ4() As String
                Get
                    Return Me._plz4
                End Get
            End Property

            Public ReadOnly Property DPLZZ() As String
                Get
                    Return Me._plzz
                End Get
            End Property

            Public ReadOnly Property Strasse() As gecko.[lib].Karteien.Strasse.Item
                Get
                    Return Me._strasse
                End Get
            End Property

            ''' <summary>
            ''' Comes from Gebaeude.PARZNR through the join in Items.Read.
            ''' </summary>
            Public ReadOnly Property ParzelleID() As String
                Get
                    Return Me._parzelleID
                End Get
            End Property

            ''' <summary>
            ''' Creates an empty Strasse.Item up front, so the street reference is set even when
            ''' CollectData finds no unique street.
            ''' </summary>
            Public Sub New()
                Me._strasse = New gecko.[lib].Karteien.Strasse.Item
            End Sub
            ''' <summary>
            ''' Me.New() must run first because it sets _strasse before CollectData may replace it.
            ''' The row must contain every column CollectData reads; a missing column makes the
            ''' DataRow indexer throw.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow, ByVal connectString As String)
                Me.New()
                Me.CollectData(dr, connectString)
            End Sub

            Private Property _estrid() As String
                Get
                    Return Me.__estrid
                End Get
                Set(ByVal Value As String)
                    Me.__estrid = Value
                End Set
            End Property

            ''' <summary>
            ''' FALLID, ZNR and DDATEXP come from BauBuildEnt, PARZNR from Gebaeude, and ESTRID,
            ''' ESID, SPLZ and SPLZZ from Strasse. All other columns come from GebEingang.*;
            ''' BauBuildEnt's own GEBID and EGID are not selected, so those values are the
            ''' GebEingang ones.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow, ByVal connectString As String)
                Me._fallID = Format.ToString(dr("FALLID"))
                Me._fallZNR = Format.ToString(dr("ZNR"))
                Me._letztePublikation = Format.ToString(dr("DDATEXP"))
                Me._gebäudeID = Format.ToString(dr("GEBID"))
                Me._gebäudeEGID = Format.ToString(dr("EGID"))
                Me._parzelleID = Format.ToString(dr("PARZNR"))
                ' ID is GebEingang.ID, which the join makes equal to BauBuildEnt.EINGID. Save
                ' therefore uses it as the EINGID key.
                Me._id = Format.ToString(dr("ID"))
                Me._edid = Format.ToString(dr("EDID"))
                ' Numeric EDIDs go through CInt, which drops leading zeros, e.g. "007" becomes
                ' "7". Other values are kept as read.
                If Validation.IsInteger(Me._edid) Then
                    Me._edid = CInt(Me._edid).ToString()
                End If
                Me._eingangsNr = Format.ToString(dr("EINGNR"))
                Me._externalEntranceID = Format.ToString(dr("DBADID"))
                Me._status = Format.ToString(dr("DSTAT"))
                Me._koordinateE = Validation.ToDouble(dr("DKODE"))
                Me._koordinateN = Validation.ToDouble(dr("DKODN"))
                Me._strassenName = Format.ToString(dr("GSTR"))
                Me._hausNr = Format.ToString(dr("GEINR"))
                Me._esid = Format.ToString(dr("ESID"))
                Me._estrid1 = Format.ToString(dr("ESTRID"))
                Me._plz4 = Format.ToString(dr("SPLZ"))
                Me._plzz = Format.ToString(dr("SPLZZ"))
                Me._amtlicherAdressCode = Format.ToString(dr("GADRC"))
                Me._amtlicheStrassenNr = Format.ToString(dr("DSTRANR"))
                Me._gemeindeNr = Format.ToString(dr("GDENR"))
                '(B) strasse
                Dim strstrid As String = Format.ToString(dr("STRID"))
                If strstrid.Length <> 0 Then
                    Dim strItems As New gecko.[lib].Karteien.Strasse.Items
                    Dim filterExpression As String = "ID='" + Replace(strstrid, "'", "''") + "'"
                    strItems.Read(filterExpression, "", connectString)
                    If Not strItems Is Nothing Then
                        If strItems.List.Count = 1 Then
                            Me._strasse = strItems.List(0)
                        End If
                    End If
                End If

            End Sub
            'save definitions
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                Dim fieldsU As String()
                Dim valuesU As String()
                Dim fieldsIU_add As String() = New String(3) {}
                Dim valuesIU_add As String() = New String(3) {}
                Dim dbRes As gecko.runtime.DataLayer.DbOperationResult
                Dim boolUpdate As Boolean

                ' The four key checks run in this order, and the first empty key returns its
                ' message. In that case nothing is written and the Item is not changed.
                If Me._fallID.Length = 0 Then Return "FALLID nicht definiert"
                If Me._fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
                If Me._gebäudeID.Length = 0 Then Return "GEBID nicht definiert"
                If Me._id.Length = 0 Then Return "EINGID nicht definiert"

                ' An empty EDID is saved as "-", and a numeric one is normalised as in
                ' CollectData, e.g. "012" becomes "12". Both changes also alter this Item's EDID.
                If Me._edid.Length = 0 Then
                    Me._edid = "-"
                End If
                If Validation.IsInteger(Me._edid) Then
                    Me._edid = CInt(Me._edid).ToString()
                End If


                ' The row key is FALLID, ZNR and EINGID, the same triple that IsExisting and
                ' Delete use.
                fieldsU = New String() {"FALLID", "ZNR", "EINGID"}
                valuesU = New String() {Me._fallID, Me._fallZNR, Me._id}

                'update
                boolUpdate = False
                ' Whether the key row exists picks the path. Update keeps the 4-slot arrays (New
                ' String(3) has indices 0 to 3), while insert replaces them with 9-slot arrays
                ' (indices 0 to 8) that hold the extra insert-only columns.
                If gecko.runtime.DataLayer.RowIsAdded(cConstructionProjectBuildingEntrance, fieldsU, valuesU, connectString, pt, False) Then
                    boolUpdate = True
                Else
                    fieldsIU_add = New String(8) {}
                    valuesIU_add = New String(8) {}
                End If

                'detailed definitions
                fieldsIU_add(0) = "EDID"
                fieldsIU_add(1) = "EINGID"
                fieldsIU_add(2) = "GEBID"
                fieldsIU_add(3) = "EGID"
                If Not boolUpdate Then
                    fieldsIU_add(4) = "JAHR"
                    fieldsIU_add(5) = "VERBUCHT"
                    fieldsIU_add(6) = "FALLID"
                    fieldsIU_add(7) = "ZNR"
                    fieldsIU_add(8) = "EINGNR"
                End If

                valuesIU_add(0) = Me._edid
                valuesIU_add(1) = Me._id
                valuesIU_add(2) = Me._gebäudeID
                valuesIU_add(3) = Me._gebäudeEGID
                If Not boolUpdate Then
                    ' A new row starts with JAHR "0000" and VERBUCHT "N"; EINGNR takes
                    ' _eingangsNr, which is "00" unless it was set.
                    valuesIU_add(4) = "0000"
                    valuesIU_add(5) = "N"
                    valuesIU_add(6) = Me._fallID
                    valuesIU_add(7) = Me._fallZNR
                    valuesIU_add(8) = Me._eingangsNr
                End If


                ' UpdateRow locates the row by fieldsU/valuesU and writes
                ' fieldsIU_add/valuesIU_add. Both UpdateRow and AddRow receive benutzerID.
                If boolUpdate Then
                    'try to update
                    dbRes = gecko.runtime.DataLayer.UpdateRow(cConstructionProjectBuildingEntrance, _
                    fieldsU, valuesU, _
                    fieldsIU_add, valuesIU_add, _
                    benutzerID, _
                    connectString, pt, False, False)
                Else
                    dbRes = gecko.runtime.DataLayer.AddRow(cConstructionProjectBuildingEntrance, _
                    fieldsIU_add, valuesIU_add, _
                    benutzerID, _
                    connectString, pt, False)
                End If


                ' The caller gets either a fixed message from the key checks above or the
                ' DataLayer ErrorMessage of the write.
                Return dbRes.ErrorMessage

            End Function

        End Class
#End Region

        'ItemsCollection
#Region "ItemsCollection"


        Public Class Items
            ''' <summary>
            ''' List can be replaced through its setter, and Read appends to whichever collection
            ''' List holds at that moment.
            ''' </summary>
            Private _items As ItemsCollection = New ItemsCollection
            Public Property List() As ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal Value As ItemsCollection)
                    Me._items = Value
                End Set
            End Property
            ''' <summary>
            ''' Fills List with one Item per entrance link that is not flagged LC='J'. Rows are
            ''' appended, so calling Read twice on the same instance collects both results.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                '(C) 
                Dim strTableName As String
                Dim tableNameEingang As String
                Dim tableNameStrasse As String
                Dim tableNameGebäude As String
                Dim strSQL As String
                Dim tbl As DataTable
                Dim dr As DataRow
                Dim newItem As Item
                Dim sortExpr As String

                ' With an empty sortExpression the order is BauBuildEnt.FALLID, ZNR, EGID, then
                ' EINGNR. A non-empty sortExpression replaces this order entirely and is placed
                ' after ORDER BY unchanged.
                strTableName = cConstructionProjectBuildingEntrance
                tableNameEingang = "GebEingang"
                tableNameStrasse = "Strasse"
                tableNameGebäude = "Gebaeude"

                'sort
                sortExpr = sortExpression
                If sortExpr.Length = 0 Then
                    sortExpr = strTableName + ".FALLID"
                    sortExpr = sortExpr + ", " + strTableName + ".ZNR"
                    sortExpr = sortExpr + ", " + strTableName + ".EGID"
                    sortExpr = sortExpr + ", " + strTableName + ".EINGNR"
                End If

                'tables
                strSQL = "SELECT " + strTableName + ".FALLID"
                strSQL = strSQL + ", " + strTableName + ".ZNR"
                strSQL = strSQL + ", " + strTableName + ".JAHR"
                strSQL = strSQL + ", " + strTableName + ".VERBUCHT"
                strSQL = strSQL + ", " + strTableName + ".DDATEXP"
                strSQL = strSQL + ", " + tableNameGebäude + ".PARZNR"
                ' GebEingang.* supplies most of the values Item reads, among them GEBID, EGID and
                ' ID.
                strSQL = strSQL + ", " + tableNameEingang + ".*"
                strSQL = strSQL + ", " + tableNameStrasse + ".ESTRID"
                strSQL = strSQL + ", " + tableNameStrasse + ".ESID"
                strSQL = strSQL + ", " + tableNameStrasse + ".SPLZ"
                strSQL = strSQL + ", " + tableNameStrasse + ".SPLZZ"
                strSQL = strSQL + ", " + tableNameStrasse + ".SPLZNAME"
                strSQL = strSQL + " FROM " + strTableName
                ' The INNER JOINs drop link rows whose GebEingang or Gebaeude row is missing. The
                ' LEFT JOIN keeps entrances without a street, and their Strasse columns are null.
                strSQL = strSQL + " INNER JOIN " + tableNameEingang + " ON (" + strTableName + ".EINGID=" + tableNameEingang + ".ID)"
                strSQL = strSQL + " INNER JOIN " + tableNameGebäude + " ON (" + strTableName + ".GEBID=" + tableNameGebäude + ".ID)"
                strSQL = strSQL + " LEFT JOIN " + tableNameStrasse + " ON (" + tableNameEingang + ".STRID=" + tableNameStrasse + ".ID)"

                ' Rows with LC='J' are excluded before the caller's filter is ANDed on. GetItems
                ' supplies a filter on FALLID, ZNR and GEBID.
                strSQL = strSQL + " WHERE " + strTableName + ".LC<>'J'"
                If filterExpression.Length <> 0 Then
                    strSQL = strSQL + " And " + filterExpression
                End If
                strSQL = strSQL + " Order By " + sortExpr
                ' Each row becomes an Item through New(dr, connectString), which may run one
                ' further Strasse query per row. If GetData returns Nothing, List stays as it was.
                tbl = gecko.runtime.DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
                If Not tbl Is Nothing Then
                    For Each dr In tbl.Rows
                        newItem = New Item(dr, connectString)
                        Me.List.Add(newItem)
                    Next dr
                End If

            End Sub

        End Class

        ''' <summary>
        ''' Same typed CollectionBase wrapper as Gebäude.ItemsCollection, but holding Eingang.Item;
        ''' the indexer's CType throws if another type was put into the list.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

#Region "itemscollection.item(index) as eingang.item"
            Default Public Property Item(ByVal index As Integer) As Eingang.Item
                Get
                    Return CType(List.Item(index), Eingang.Item)
                End Get
                Set(ByVal Value As Eingang.Item)
                    List.Item(index) = Value
                End Set
            End Property
#End Region

#Region "itemscollection.add(Eingang.item) as index"
            Friend Function Add(ByVal value As Eingang.Item) As Integer
                Return List.Add(value)
            End Function

#End Region

        End Class

#End Region

        ''' <summary>
        ''' Column-name constants for BauBuildEnt. Their values match the literals written in the
        ''' queries and key arrays above.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String

            '(A) 
            Public Const EINGID As String = "EINGID"
            Public Const EINGNR As String = "EINGNR"
            Public Const EDID As String = "EDID"

            '(B)
            Public Const DDATEXP As String = "DDATEXP"

            Public Const LC As String = "LC"
            Public Const GEBID As String = "GEBID"
            Public Const EGID As String = "EGID"

        End Structure

    End Class
#End Region


    Partial Public Class Wohnung
        'Haupttabelle
        Private Const cConstructionProjectDwelling As String = "BauDwelling"

        ''' <summary>
        ''' Builds an empty "Dwelling" table whose columns are all System.String, with no rows. EGID
        ''' and GGDENR appear in both this layout and the Entrance layout.
        ''' </summary>
        Public Shared Function CreateTableBfs() As DataTable
            '(C)
            'Datatype: "System.String"  
            Dim tbl As DataTable
            tbl = New DataTable("Dwelling")
            '(A) identification
            tbl.Columns.Add("EGID", Type.GetType("System.String"))
            tbl.Columns.Add("EWID", Type.GetType("System.String"))
            tbl.Columns.Add("WEDID", Type.GetType("System.String"))
            tbl.Columns.Add("WESTNR", Type.GetType("System.String"))
            tbl.Columns.Add("WBABID", Type.GetType("System.String"))
            tbl.Columns.Add("WBAGID", Type.GetType("System.String"))
            tbl.Columns.Add("WBAWID", Type.GetType("System.String"))
            tbl.Columns.Add("WBADID", Type.GetType("System.String"))
            tbl.Columns.Add("GGDENR", Type.GetType("System.String"))
            tbl.Columns.Add("WHGNR", Type.GetType("System.String"))
            tbl.Columns.Add("WSTWK", Type.GetType("System.String"))
            tbl.Columns.Add("WEINR", Type.GetType("System.String"))
            tbl.Columns.Add("WBEZ", Type.GetType("System.String"))
            tbl.Columns.Add("WSTAT", Type.GetType("System.String"))
            tbl.Columns.Add("WBAUJ", Type.GetType("System.String"))
            tbl.Columns.Add("WABBJ", Type.GetType("System.String"))
            tbl.Columns.Add("WAZIM", Type.GetType("System.String"))
            tbl.Columns.Add("WAREA", Type.GetType("System.String"))
            tbl.Columns.Add("WKCHE", Type.GetType("System.String"))
            tbl.Columns.Add("WNART", Type.GetType("System.String"))
            tbl.Columns.Add("WPLAUS", Type.GetType("System.String"))
            tbl.Columns.Add("WMUTDAT", Type.GetType("System.String"))
            tbl.Columns.Add("WEXPDAT", Type.GetType("System.String"))
            Return tbl
        End Function

        '********* Procedure: IsExisting *********************************************************
        Public Shared Function IsExisting(ByVal fallID As String, ByVal fallZNR As String, ByVal wohnungsID As String, ByVal connectString As String) As Boolean
            '(C)
            Dim fields As String()
            Dim values As String()
            ' Matches a BauDwelling row on FALLID, ZNR and WHGID together.
            fields = New String() {"FALLID", "ZNR", "WHGID"}
            values = New String() {fallID, fallZNR, wohnungsID}
            Return gecko.runtime.DataLayer.RowIsAdded(cConstructionProjectDwelling, fields, values, connectString, pt, False)
        End Function
        ''' <summary>
        ''' This overload matches on WHGID alone, so it returns True when that dwelling exists under
        ''' any FALLID and ZNR.
        ''' </summary>
        Public Shared Function IsExisting(ByVal wohnungsID As String, ByVal connectString As String) As Boolean
            '(C)
            Dim fields As String()
            Dim values As String()
            fields = New String() {"WHGID"}
            values = New String() {wohnungsID}
            Return gecko.runtime.DataLayer.RowIsAdded(cConstructionProjectDwelling, fields, values, connectString, pt, False)
        End Function
        '********* Procedure: IsExisting *********************************************************
        '********* Procedure: IsPublished ********************************************************
        Public Shared ReadOnly Property IsPublished(ByVal fallID As String, ByVal fallZNR As String, ByVal wohnungsID As String, ByVal connectString As String) As Boolean
            Get
                Dim strDate As String
                ' Same rule as Eingang.IsPublished, applied to WDATEXP of the BauDwelling row.
                strDate = GetValue(fallID, fallZNR, "WDATEXP", wohnungsID, connectString)
                If Validation.IsDate(strDate) Then
                    Return True
                End If
                Return False
            End Get
        End Property
        '********* Procedure: IsPublished ********************************************************
        '********* Procedure: GetValue ***********************************************************
        Private Shared Function GetValue(ByVal fallID As String, ByVal fallZNR As String, ByVal strColumnBEZ As String, ByVal wohnungsID As String, ByVal connectString As String) As String
            Dim strSQL As String
            Dim value As String
            ' The table name is written literally and equals cConstructionProjectDwelling.
            ' strColumnBEZ is inserted unquoted as a column name, while the key values are quoted
            ' with doubled single quotes.
            strSQL = "SELECT " + strColumnBEZ + " FROM BauDwelling"
            strSQL = strSQL + " WHERE FALLID='" + Replace(fallID, "'", "''") + "'"
            strSQL = strSQL + " AND ZNR='" + Replace(fallZNR, "'", "''") + "'"
            strSQL = strSQL + " AND WHGID='" + Replace(wohnungsID, "'", "''") + "'"
            strSQL = strSQL + " AND LC<>'J'"
            value = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)
            Return value
        End Function
        '********* Procedure: GetValue ***********************************************************
        '********* Function: GetItems ************************************************************
        Public Shared Function GetItems(ByVal fallID As String, ByVal fallZNR As String, ByVal gebäudeID As String, ByVal connectString As String) As Wohnung.Item()
            Dim filterExpression As String
            Dim itemList As Wohnung.Items
            Dim ret As Wohnung.Item() = Nothing
            ' The filter uses BauDwelling.GEBID, so the result holds the building's dwellings for
            ' this case regardless of entrance. An empty sortExpression is passed on to the read.
            filterExpression = "BauDwelling.FALLID='" + Replace(fallID, "'", "''") + "'"
            filterExpression = filterExpression + " AND BauDwelling.ZNR='" + Replace(fallZNR, "'", "''") + "'"
            filterExpression = filterExpression + " AND BauDwelling.GEBID='" + Replace(gebäudeID, "'", "''") + "'"
            'read items
            itemList = New Wohnung.Items
            itemList.Read(filterExpression, "", connectString)
            If Not itemList Is Nothing Then
                ' No matching rows give a zero-length array, as in Eingang.GetItems.
                ReDim ret(itemList.List.Count - 1)
                Dim ii As Integer = 0
                Dim entry As Wohnung.Item
                For Each entry In itemList.List
                    ret(ii) = entry
                    ii = ii + 1
                Next entry
            End If
            Return ret
        End Function
        '********* Function: GetItems ************************************************************
        '********* Procedure: Delete *************************************************************
        Public Shared Function Delete(ByVal fallID As String, ByVal fallZNR As String, ByVal wohnungsID As String, ByVal connectString As String) As String
            Dim fields As String()
            Dim values As String()
            Dim dbRes As gecko.runtime.DataLayer.DbOperationResult
            'delete definition
            fields = New String() {"FALLID", "ZNR", "WHGID"}
            values = New String() {fallID, fallZNR, wohnungsID}
            ' Removes the single BauDwelling row keyed by FALLID, ZNR and WHGID. Eingang.Delete
            ' instead removes all BauDwelling rows of an entrance by EINGID.
            dbRes = gecko.runtime.DataLayer.DeleteRow(cConstructionProjectDwelling, fields, values, connectString, pt)
            Return dbRes.ErrorMessage
        End Function
        '********* Procedure: Delete *************************************************************

#Region "Item"

        Partial Public Class Item
            Private _item As gecko.[lib].Karteien.Wohnung.Item
            ''' <summary>
            ''' Like Eingang.Item, this class exposes the case keys and building keys as settable
            ''' properties, while LetztePublikation and ParzelleID have no setter.
            ''' </summary>
            Public Property FallID() As String
                Get
                    Return Me._fallID
                End Get
                Set(ByVal Value As String)
                    Me._fallID = Value
                End Set
            End Property
            Public Property FallZNR() As String
                Get
                    Return Me._fallZNR
                End Get
                Set(ByVal Value As String)
                    Me._fallZNR = Value
                End Set
            End Property
            Public ReadOnly Property LetztePublikation() As String
                Get
                    Return Me._letztePublikation
                End Get
            End Property
            Public Property GebäudeID() As String
                Get
                    Return Me._gebäudeID
                End Get
                Set(ByVal Value As String)
                    Me._gebäudeID = Value
                End Set
            End Property
            Public Property GebäudeEGID() As String
                Get
                    Return Me._gebäudeEGID
                End Get
                Set(ByVal Value As String)
                    Me._gebäudeEGID = Value
                End Set
            End Property
            Public ReadOnly Property ParzelleID() As String
                Get
                    Return Me._parzelleID
                End Get
            End Property
            Public Property EingangID() As String
                Get
                    Return Me._eingangID
                End Get
                Set(ByVal Value As String)
                    Me._eingangID = Value
                End Set
            End Property
            Public Property EingangEDID() As String
                Get
                    Return Me._eingangEDID
                End Get
                Set(ByVal Value As String)
                    Me._eingangEDID = Value
                End Set
            End Property
            Public Property EingangNr() As String
                Get
                    Return Me._eingangNR
                End Get
                Set(ByVal Value As String)
                    Me._eingangNR = Value
                End Set
            End Property
            Public Property WohnungID() As String
                Get
                    Return Me._wohnungID
                End Get
                Set(ByVal Value As String)
                    Me._wohnungID = Value
                End Set
            End Property
            Public Property WohnungNrGecko() As String
                Get
                    Return Me._wohnungNrGecko
                End Get
                Set(ByVal Value As String)
                    Me._wohnungNrGecko = Value
                End Set
            End Property
            Public Property WohnungEWID() As String
                Get
                    Return Me._wohnungEWID
                End Get
                Set(ByVal Value As String)
                    Me._wohnungEWID = Value
                End Set
            End Property
        End Class

#End Region

    End Class

End Class
End Namespace
