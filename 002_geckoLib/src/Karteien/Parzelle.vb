Imports gecko.runtime.DataLayer
Imports gecko.runtime
Namespace Karteien
''' <summary>
''' Data access for the Parzelle table. Shared helpers build SQL text, read single values or rows
''' through gecko.runtime.DataLayer, and rename or delete a parcel together with the rows in the
''' tables that refer to it. Nested types carry filters, rows, ID parsing and the history and
''' neighbour lists. DataLayer calls receive the shared provider type pt.
''' </summary>
Public Class Parzelle
    ''' <summary>
    ''' Table name handed to DataLayer.DeleteRow in Delete and to UpdateRow in Item.Save.
    ''' </summary>
    Private Const cTableName As String = "Parzelle"
    Public Const cStammparzelle As String = "10"

    ''' <summary>
    ''' Returns a SELECT for a list of parcels matching the filter; the caller runs it. Text filters
    ''' are compared only when non-empty and KatasterNr only when non-zero. A new SelectFilter
    ''' therefore selects parcels not marked LC='J', capped as below.
    ''' </summary>
    Public Shared Function SqlSelectCommand(ByVal f As SelectFilter, ByVal sortByColumn As String) As String
        Dim topLines As Int32 = 0
        ' When no filter field is set, the result is capped at 1000 rows. A Status value other
        ' than "true" or "false" still counts as set here. It removes the cap but adds no
        ' condition further down.
        If f.ID.Length = 0 And f.KatasterNr = 0 And f.GrundbuchNr.Length = 0 And f.Strasse.Length = 0 And f.HausNr.Length = 0 And f.Status.Length = 0 And f.Ortsteil.Length = 0 And f.BisherigeParzellenNr.Length = 0 And f.MutiertAm.Length = 0 And f.MutiertDurch.Length = 0 Then
            topLines = 1000
        End If
        Dim strSql = "SELECT "
        If topLines <> 0 Then
            strSql &= "TOP (" & topLines.ToString & ") "
        End If
        strSql &= "Parzelle.ID"
        strSql &= ", Parzelle.BEZ"
        strSql &= ", Parzelle.HAUSNR"
        strSql &= ", Parzelle.ORT"
        strSql &= ", Parzelle.ORTSTEIL"
        strSql &= ", Parzelle.EGRID"
        strSql &= ", Parzelle.KATASTERWERT"
        strSql &= ", Parzelle.M2"
        strSql &= ", Parzelle.ZONE1"
        strSql &= ", Parzelle.STATUS"
        strSql &= ", Parzelle.PARZNR"
        strSql &= ", Parzelle.GBKREISNR"
        strSql &= ", Parzelle.MDATUM"
        strSql &= ", Parzelle.BENUTZER"
        strSql &= " FROM Parzelle"
        ' Rows with LC='J' are treated as logically deleted and left out of this list.
        strSql &= " WHERE Parzelle.LC<>'J'"
        If f.ID.Length <> 0 Then
            ' SqlText doubles apostrophes so that each value fits inside the quoted literal.
            strSql &= " AND Parzelle.ID='" & SqlText(f.ID) & "'"
        End If
        ' KatasterNr is numeric and is appended without quotes; 0 means not set.
        If Not f.KatasterNr = 0 Then
            strSql &= " AND Parzelle.PARZNR=" & f.KatasterNr.ToString
        End If
        If f.GrundbuchNr.Length <> 0 Then
            strSql &= " AND Parzelle.GBKREISNR='" & SqlText(f.GrundbuchNr) & "'"
        End If
        ' Strasse and Ortsteil match by prefix. Strasse "Bahn" yields BEZ LIKE 'Bahn%', so
        ' "Bahnhofstrasse" also matches. The other text fields must match exactly.
        If f.Strasse.Length <> 0 Then
            strSql &= " AND Parzelle.BEZ LIKE '" & SqlText(f.Strasse) & "%'"
        End If
        If f.HausNr.Length <> 0 Then
            strSql &= " AND Parzelle.HAUSNR='" & SqlText(f.HausNr) & "'"
        End If
        If f.Ortsteil.Length <> 0 Then
            strSql &= " AND Parzelle.ORTSTEIL LIKE '" & SqlText(f.Ortsteil) & "%'"
        End If
        If f.BisherigeParzellenNr.Length <> 0 Then
            ' The previous parcel number is kept in column INFO3.
            strSql &= " AND Parzelle.INFO3='" & SqlText(f.BisherigeParzellenNr) & "'"
        End If
        If f.MutiertAm.Length <> 0 Then
            strSql &= " AND Parzelle.MDATUM='" & SqlText(f.MutiertAm) & "'"
        End If
        If f.MutiertDurch.Length <> 0 Then
            strSql &= " AND Parzelle.BENUTZER='" & SqlText(f.MutiertDurch) & "'"
        End If
        ' Status works as a yes/no switch rather than a code. "true" in any case selects codes 1
        ' and 3, which GetStatus labels Aktiv and Projektiert. "false" selects 5 and 9, labelled
        ' Prov. gelöscht and Inaktiv/Verkauft.
        If f.Status.Length <> 0 Then
            If f.Status.ToLower = "true" Then
                strSql &= " And Parzelle.STATUS IN ('1','3')"
            ElseIf f.Status.ToLower = "false" Then
                strSql &= " And Parzelle.STATUS IN ('9','5')"
            End If
        End If
        ' An empty sortByColumn sorts by ID. Otherwise the given column name is prefixed with
        ' "Parzelle." and ID follows as a tie-breaker. For example, "BEZ" gives ORDER BY
        ' Parzelle.BEZ, Parzelle.ID, so rows with the same street keep a fixed order.
        If sortByColumn.Length = 0 Then
            strSql &= " ORDER BY Parzelle.ID"
        Else
            strSql &= " ORDER BY Parzelle." & sortByColumn & ", Parzelle.ID"
        End If
        Return strSql
    End Function

#Region "Fetch-Methoden"
    ''' <summary>
    ''' Builds a new list on each call, pairing each status code with its label. The codes are the
    ''' same as those in the Status structure and those SqlSelectCommand maps for "true" and
    ''' "false".
    ''' </summary>
    Public Shared Function GetStatus() As ArrayList
        Dim alStatus As New ArrayList
        alStatus.Add(New gecko.runtime.myItems("1", "Aktiv"))
        alStatus.Add(New gecko.runtime.myItems("3", "Projektiert"))
        alStatus.Add(New gecko.runtime.myItems("5", "Prov. gelöscht"))
        alStatus.Add(New gecko.runtime.myItems("9", "Inaktiv/Verkauft"))
        Return alStatus
    End Function

    Public Shared Function GetGrundwasserzonen() As ArrayList
        Dim alZonen As New ArrayList
        ' The first entry has no code and the label "...", giving a choice for a parcel without a
        ' zone.
        alZonen.Add(New gecko.runtime.myItems("", "..."))
        alZonen.Add(New gecko.runtime.myItems("A", "Zone A"))
        alZonen.Add(New gecko.runtime.myItems("B", "Zone B"))
        alZonen.Add(New gecko.runtime.myItems("C", "Zone C"))
        alZonen.Add(New gecko.runtime.myItems("S1", "Zone S1"))
        alZonen.Add(New gecko.runtime.myItems("S2", "Zone S2"))
        alZonen.Add(New gecko.runtime.myItems("S3", "Zone S3"))
        Return alZonen
    End Function

    ''' <summary>
    ''' Decides whether parcel IDs carry a Grundbuch district number in addition to the cadastral
    ''' number. It is true when BakoParzelleIdExtend is set or when BakoBfsNr equals
    ''' SpecialGemeinden.Mivivia. ConfigID.Split and ConfigID.Concat use it to choose between plain
    ''' and composite IDs.
    ''' </summary>
    Public Shared Function HasGrundbuchNr(ByVal params As Mandant.CurrentParameter) As Boolean
        If params.BakoParzelleIdExtend Then
            Return True
        End If
        If params.BakoBfsNr = Parzelle.SpecialGemeinden.Mivivia Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks up the LC column of the first row with the given ID, using a bound parameter instead
    ''' of text insertion. The query has no LC filter, so a row marked LC='J' also counts. This lets
    ''' Rename refuse an ID still held by a deleted parcel.
    ''' </summary>
    Public Shared Function IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
        Dim paramPlaceHolder As String = gecko.runtime.DataLayer.GetParameterPlaceholder(connectString, pt)
        Dim lst As List(Of gecko.runtime.DataLayer.GetDataColumnResult)
        lst = New List(Of gecko.runtime.DataLayer.GetDataColumnResult)
        Const cColName As String = "ID"
        Dim strSql As String = "SELECT TOP 1 LC FROM Parzelle"
        lst.Add(gecko.runtime.DataLayer.GetDataColumn(cColName, strID, False))
        ' The placeholder depends on the provider. With "@" the parameter is named after the
        ' column (@ID); otherwise the bare placeholder is used.
        If paramPlaceHolder = "@" Then
            strSql &= " WHERE " & cColName & "=" & paramPlaceHolder & cColName
        Else
            strSql &= " WHERE " & cColName & "=" & paramPlaceHolder
        End If
        ' The key columns carry the value of strID to GetSingleStringValue for the placeholder.
        Dim keys() As System.Data.DataColumn = gecko.runtime.DataLayer.CollectKeyColumns(lst)
        Dim value As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, keys, connectString, pt, "", Nothing)
        ' An empty returned value is read as "no row", so a row whose LC is empty is reported as
        ' absent too.
        If value.Length = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reports whether an active row in one of the listed tables points at the parcel; Delete
    ''' refuses to remove a parcel when this is true. The declaration arTbl(13) holds 14 names, at
    ''' indexes 0 to 13.
    ''' </summary>
    Private Shared ReadOnly Property HasReferenzItems(ByVal strID As String, ByVal connectString As String) As Boolean
        Get
            Dim arTbl(13) As String
            arTbl(0) = "Besitzer"
            arTbl(1) = "Anstoss"
            arTbl(2) = "PenParz"
            arTbl(3) = "PendenzParz"
            arTbl(4) = "PendenzParzMut"
            arTbl(5) = "PendenzAdrParz"
            arTbl(6) = "Gebaeude"
            arTbl(7) = "PenVern"
            arTbl(8) = "PenParzGeb"
            arTbl(9) = "PenAdr"
            arTbl(10) = "Inventar"
            arTbl(11) = "PendenzVern"
            arTbl(12) = "ParzRechte"
            arTbl(13) = "Objekt"
            For i = 0 To arTbl.Length - 1
                ' Tables for which DbTableExists reports false with column LC are skipped, so the
                ' check adapts to databases that lack some of them.
                If gecko.runtime.DataLayer.DbTableExists(arTbl(i), connectString, pt, "LC") Then
                    Dim strSql As String = "SELECT LC FROM " & arTbl(i)
                    ' The column holding the parcel ID differs by table. It is PARZNR in Gebaeude,
                    ' PenVern, PendenzVern, PenParzGeb, PenAdr and Inventar, PARZELLE_ID in
                    ' ParzRechte and Objekt, and ID elsewhere. Rename updates the same columns.
                    If arTbl(i) = "Gebaeude" Or arTbl(i) = "PenVern" Or arTbl(i) = "PendenzVern" Or arTbl(i) = "PenParzGeb" Or arTbl(i) = "PenAdr" Or arTbl(i) = "Inventar" Then
                        strSql &= " WHERE PARZNR='" & SqlText(strID) & "'"
                    ElseIf arTbl(i) = "ParzRechte" Or arTbl(i) = "Objekt" Then
                        strSql &= " WHERE PARZELLE_ID='" & SqlText(strID) & "'"
                    Else
                        strSql &= " WHERE ID='" & SqlText(strID) & "'"
                    End If
                    ' Rows marked LC='J' do not block deletion. The first table that returns a
                    ' value ends the search with True.
                    strSql &= " AND LC<>'J'"
                    Dim strItemID As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                    If Not strItemID.Length = 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the EGRID column through GetValue. The lookup has no LC filter, so parcels marked
    ''' deleted are read too.
    ''' </summary>
    Public Shared ReadOnly Property EGRID(ByVal parzellenID As String, ByVal connectString As String) As String
        Get
            Dim value As String = GetValue(parzellenID, "EGRID", connectString)
            Return value
        End Get
    End Property

    Public Shared ReadOnly Property GrundbuchNr(ByVal parzellenID As String, ByVal connectString As String) As String
        Get
            Dim value As String
            value = GetValue(parzellenID, "GBKREISNR", connectString)
            ' A stored district number of "0" means none and is returned as an empty string: "0"
            ' gives "", and "7" gives "7".
            If value = "0" Then
                value = ""
            End If
            Return value
        End Get
    End Property

    ''' <summary>
    ''' Reads one column of the parcel with the given ID. columnName is inserted as SQL text; the
    ''' callers in this class pass fixed column names.
    ''' </summary>
    Private Shared Function GetValue(ByVal parzellenID As String, ByVal columnName As String, ByVal connectString As String) As String
        Dim strSql = "SELECT " & columnName & " FROM Parzelle"
        strSql &= " WHERE ID='" & SqlText(parzellenID) & "'"
        Dim value As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
        Return value
    End Function

    ''' <summary>
    ''' Formats a parcel ID for display. ConfigID.Split separates the cadastral and district
    ''' numbers, and the district is replaced by its name from grundbuchKreise. Example with
    ''' separator "/" and cadastral number first: "45/7" plus a row ID='7', BEZ 'Nord' gives "45, GB
    ''' Nord"; without that row it gives "45". Missing params or a Split error return the input
    ''' unchanged.
    ''' </summary>
    Public Shared Function ResolveParzelleUndGrundbuchNr(ByVal parzelleId As String, ByVal params As Mandant.CurrentParameter, ByVal grundbuchKreise As System.Data.DataTable) As String
        If params Is Nothing Then
            Return parzelleId
        End If
        Dim cid As New ConfigID
        Dim teile As ConfigID.Parts = cid.Split(parzelleId, params)
        If Not teile.HasError Then
            If Not grundbuchKreise Is Nothing Then
                ' The district table is filtered on its ID column, which holds the district number
                ' as text.
                Dim strFilterExp = "ID='" & teile.ParzelleKreisNr.ToString & "'"
                Dim rows() As System.Data.DataRow = grundbuchKreise.Select(strFilterExp)
                If rows.Length <> 0 Then
                    Return teile.ParzelleNr.ToString & ", GB " & rows(0)("BEZ").ToString
                Else
                    Return teile.ParzelleNr.ToString
                End If
            Else
                Return teile.ParzelleNr.ToString
            End If
        Else
            Return parzelleId
        End If
    End Function


    Public Structure ParzellenParts
        ''' <summary>
        ''' Kataster-Nr.
        ''' </summary>
        Public ParzelleNr As Int64
        ''' <summary>
        ''' Grundbuch-Nr.
        ''' </summary>
        Public ParzelleKreisNr As Integer
    End Structure
    ''' <summary>
    ''' Reads PARZNR and GBKREISNR of a parcel as numbers. Each part stays 0 when the row is missing
    ''' or its value fails IsLong or IsGanzzahl, so callers cannot tell a missing parcel from stored
    ''' zeros.
    ''' </summary>
    Public Shared ReadOnly Property ParzParts(ByVal strID As String, ByVal connectString As String) As ParzellenParts
        Get
            Dim strSql As String
            strSql = "SELECT PARZNR"
            strSql &= ", GBKREISNR"
            strSql &= " FROM Parzelle"
            strSql &= " WHERE ID='" & SqlText(strID) & "'"
            Dim row As System.Data.DataRow = gecko.runtime.DataLayer.GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
            Dim value As New ParzellenParts
            value.ParzelleNr = 0
            value.ParzelleKreisNr = 0
            If Not row Is Nothing Then
                If gecko.runtime.Validation.IsLong(row("PARZNR")) Then
                    value.ParzelleNr = CType(row("PARZNR"), Int64)
                End If
                If gecko.runtime.Validation.IsGanzzahl(row("GBKREISNR")) Then
                    value.ParzelleKreisNr = CType(row("GBKREISNR"), Integer)
                End If
            End If
            Return value
        End Get
    End Property

    ''' <summary>
    ''' Flat result of ParzInfo. Every field starts as an empty string, which is what callers see
    ''' when no parcel was found.
    ''' </summary>
    Public Class ParzellenInfo1
        Public ID As String = ""
        Public Adresse As String = ""
        Public Ortsteil As String = ""
        Public Zone As String = ""
        Public KatasterNr As String = ""
        Public GrundbuchKreisNr As String = ""
    End Class
    ''' <summary>
    ''' The dummy instance field exists because a Visual Basic structure must declare at least one
    ''' instance member; callers use the constant. HasGrundbuchNr compares BakoBfsNr with it.
    ''' </summary>
    Public Structure SpecialGemeinden
        Public dummy As String
        Public Const Mivivia As String = "1032"
    End Structure
    ''' <summary>
    ''' District number constants; the dummy field again only satisfies the structure rule.
    ''' </summary>
    Public Structure GrundbuchKreisNr
        Public dummy As String
        Public Const Mivivia As String = "312"
        Public Const Ixvanex As String = "314"
        Public Const Lanteto As String = "508"
        Public Const Garvalix As String = "513"
    End Structure
    ''' <summary>
    ''' Status codes stored in Parzelle.STATUS, matching GetStatus and the "true"/"false" mapping in
    ''' SqlSelectCommand. Item.Save stores Aktiv ("1") when no status is set.
    ''' </summary>
    Public Structure Status
        Public dummy As String
        Public Const Aktiv As String = "1"
        Public Const Projektiert As String = "3"
        Public Const ProvGelöscht As String = "5"
        Public Const Inaktiv As String = "9"
    End Structure

    ''' <summary>
    ''' Looks up a parcel either by ID or, when the ID is empty, by cadastral number plus district
    ''' number; if both are given, the ID wins. An empty object comes back when neither is given,
    ''' when katasterNr is not numeric, or when no row matches.
    ''' </summary>
    Public Shared ReadOnly Property ParzInfo(ByVal parzellenID As String, ByVal katasterNr As String, ByVal grundbuchKreisNr As String, ByVal connectString As String) As ParzellenInfo1
        Get
            '>>> Parzelle muss bestehen
            Dim oResult As New ParzellenInfo1
            If parzellenID.Length = 0 And katasterNr.Length = 0 Then
                Return oResult
            End If
            ' katasterNr is appended to the SQL without quotes, so it is accepted only when IsLong
            ' holds.
            If katasterNr.Length <> 0 Then
                If Not gecko.runtime.Validation.IsLong(katasterNr) Then
                    Return oResult
                End If
            End If

            Dim strSql As String
            strSql = "SELECT ID"
            strSql &= ", BEZ"
            strSql &= ", HAUSNR"
            strSql &= ", ORTSTEIL"
            strSql &= ", ZONE1"
            strSql &= ", PARZNR"
            strSql &= ", GBKREISNR"
            strSql &= " FROM Parzelle"
            ' A lookup by number must match the district as well; an empty grundbuchKreisNr is
            ' compared as the literal ''.
            If parzellenID.Length = 0 Then
                strSql &= " WHERE PARZNR=" & katasterNr
                strSql &= " AND GBKREISNR='" & SqlText(grundbuchKreisNr) & "'"
            Else
                strSql &= " WHERE ID='" & SqlText(parzellenID) & "'"
            End If


            Dim row As System.Data.DataRow = gecko.runtime.DataLayer.GetDataRow(strSql, Nothing, connectString, pt, False, "", Nothing)
            If Not row Is Nothing Then
                oResult.ID = gecko.runtime.Format.ToString(row("ID"))
                ' Street and house number are joined with a space even when the house number is
                ' empty, giving for example "Dorfweg " with a trailing blank.
                oResult.Adresse = gecko.runtime.Format.ToString(row("BEZ")) & " " & gecko.runtime.Format.ToString(row("HAUSNR"))
                oResult.Ortsteil = gecko.runtime.Format.ToString(row("ORTSTEIL"))
                oResult.Zone = gecko.runtime.Format.ToString(row("ZONE1"))
                oResult.KatasterNr = gecko.runtime.Format.ToString(row("PARZNR"))
                oResult.GrundbuchKreisNr = gecko.runtime.Format.ToString(row("GBKREISNR"))
            End If

            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Builds "street house, place" for the parcel. For example, BEZ "Dorfweg", HAUSNR "5", ORT
    ''' "Oberdorf" with includeOrt set gives "Dorfweg 5, Oberdorf". An empty street makes the whole
    ''' result empty, even when a house number or place exists.
    ''' </summary>
    Public Shared ReadOnly Property Objektadresse(ByVal strID As String, ByVal includeOrt As Boolean, ByVal connectString As String) As String
        Get
            Dim strSql As String
            Dim value As String = String.Empty
            strSql = "SELECT BEZ"
            strSql &= ", HAUSNR"
            strSql &= ", ORT"
            strSql &= " FROM Parzelle"
            strSql &= " WHERE ID='" & SqlText(strID) & "'"
            Dim row As System.Data.DataRow = gecko.runtime.DataLayer.GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
            If Not row Is Nothing Then
                value = gecko.runtime.Format.ToString(row("BEZ"))
                If value.Length <> 0 Then
                    Dim strHausnr As String = gecko.runtime.Format.ToString(row("HAUSNR"))
                    If strHausnr.Length <> 0 Then
                        value &= " " & strHausnr
                    End If
                    If includeOrt Then
                        ' strHausnr is reused here to hold the place.
                        strHausnr = gecko.runtime.Format.ToString(row("ORT"))
                        If strHausnr.Length <> 0 Then
                            value &= ", " & strHausnr
                        End If
                    End If
                End If
            End If
            Return value
        End Get
    End Property
#End Region

#Region "Save-Methoden"
    ''' <summary>
    ''' Stores an EGRID on the parcel identified by cadastral and district number. Without
    ''' BakoParzelleIdExtend, the cadastral number is used directly as the ID. Returns an empty
    ''' string on success or when nothing was updated, otherwise an error text.
    ''' </summary>
    Public Shared Function UpdateEGRID(ByVal pKatasterNr As String, ByVal pGrundbuchNr As String, ByVal pEGRID As String, ByVal pParams As Mandant.CurrentParameter, ByVal connectString As String) As String
        Dim strParzelleID As String = pKatasterNr
        If pParams.BakoParzelleIdExtend Then
            ' With extended IDs, an empty or "0" district yields no ID to update, and the call
            ' ends with an empty string and no error.
            If pGrundbuchNr.Length = 0 Or pGrundbuchNr = "0" Then
                Return String.Empty
            Else
                Dim cid As New Parzelle.ConfigID
                ' A new ConfigID per call keeps error state from an earlier Concat out of this
                ' result.
                Dim configId As Parzelle.ConfigID.Parts = cid.Concat(pKatasterNr, pGrundbuchNr, pParams)
                If configId.HasError Then
                    Return configId.ErrMessage
                Else
                    strParzelleID = configId.ParzelleID
                End If
            End If
        End If
        ' An empty ID here, e.g. an empty pKatasterNr without extended IDs, skips the UPDATE.
        If Not strParzelleID.Length = 0 Then
            Dim strSql As String = "UPDATE Parzelle"
            strSql &= " SET EGRID='" & SqlText(pEGRID) & "'"
            strSql &= " WHERE ID='" & SqlText(strParzelleID) & "'"
            Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Changes a parcel's ID from ID_Old to ID_New in each referring table, then in Parzelle
    ''' itself, also setting PARZNR and GBKREISNR. Returns an empty string on success or the first
    ''' validation or database error. Each statement runs as its own ExecuteSqlCommand call and an
    ''' error returns at once, so updates made before it remain.
    ''' </summary>
    Public Shared Function Rename(ByVal ID_Old As String, ByVal ID_New As String, ByVal katasterNr As String, ByVal grundbuchNr As String, ByVal connectString As String) As String
        Dim strSql As String
        Dim result As gecko.runtime.DataLayer.DbOperationResult

        If ID_Old.Length = 0 Then
            Return "ID ALT nicht definiert"
        End If
        If ID_New.Length = 0 Then
            Return "ID NEU nicht definiert"
        End If
        ' A numeric new ID doubles as the cadastral number when none is given: ID_New "45" with an
        ' empty katasterNr gives PARZNR 45.
        If katasterNr.Length = 0 AndAlso gecko.runtime.Validation.IsLong(ID_New) Then
            katasterNr = ID_New
        End If
        ' An empty district defaults to "0". It must then pass IsGanzzahl because it is written
        ' into GBKREISNR.
        If grundbuchNr.Length = 0 Then grundbuchNr = "0"
        If Not gecko.runtime.Validation.IsLong(katasterNr) Then
            Return "Kataster-Nr. nicht numerisch."
        End If
        If Not gecko.runtime.Validation.IsGanzzahl(grundbuchNr) Then
            Return "Grundbuch-Nr. nicht numerisch."
        End If
        ' CType is reached only after IsLong has succeeded, so the conversion here does not meet a
        ' badly formatted number.
        If CType(katasterNr, Int64) = 0 Then
            Return "Kataster-Nr. darf nicht 0 sein."
        End If
        ' The new ID must not already be in use; IsExisting also counts rows marked LC='J'.
        If IsExisting(ID_New, connectString) Then
            Return "Parzelle '" & ID_New & "' bereits vorhanden."
        End If


        Dim arTbl9(8) As String
        arTbl9(0) = "Besitzer"
        arTbl9(1) = "ParzRechte"
        arTbl9(2) = "Anstoss"
        arTbl9(3) = "PenParz"
        arTbl9(4) = "PendenzParz"
        arTbl9(5) = "PendenzParzMut"
        arTbl9(6) = "ParzMutation"
        arTbl9(7) = "PendenzAdrParz"
        arTbl9(8) = "Objekt"
        ' Updates the main parcel key of each table: PARZELLE_ID for ParzRechte and Objekt, ID for
        ' the rest. Tables for which DbTableExists reports false are skipped.
        For i = 0 To arTbl9.Length - 1
            If DbTableExists(arTbl9(i), connectString, pt, "LC") Then
                Dim strIndexName As String = "ID"
                If arTbl9(i) = "ParzRechte" Or arTbl9(i) = "Objekt" Then
                    strIndexName = "PARZELLE_ID"
                End If
                strSql = "UPDATE " & arTbl9(i)
                strSql &= " SET " & strIndexName & "='" & SqlText(ID_New) & "'"
                strSql &= " WHERE " & strIndexName & "='" & SqlText(ID_Old) & "'"
                result = ExecuteSqlCommand(strSql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
                ' ParzRechte links two parcels, so UEBER_ID and UNTER_ID are renamed as well.
                If arTbl9(i) = "ParzRechte" Then
                    Dim arCol() As String = {"UEBER_ID", "UNTER_ID"}
                    For j = 0 To arCol.Length - 1
                        strSql = "UPDATE " & arTbl9(i)
                        strSql &= " SET " & arCol(j) & "='" & SqlText(ID_New) & "'"
                        strSql &= " WHERE " & arCol(j) & "='" & SqlText(ID_Old) & "'"
                        result = ExecuteSqlCommand(strSql, connectString, pt)
                        If result.ErrorMessage.Length <> 0 Then
                            Return result.ErrorMessage
                        End If
                    Next
                End If
                ' ParzMutation refers to the parcel both as ID and as PARZNEU; History.GetItems
                ' reads by PARZNEU.
                If arTbl9(i) = "ParzMutation" Then
                    strSql = "UPDATE " & arTbl9(i)
                    strSql &= " SET PARZNEU='" & SqlText(ID_New) & "'"
                    strSql &= " WHERE PARZNEU='" & SqlText(ID_Old) & "'"
                    result = ExecuteSqlCommand(strSql, connectString, pt)
                    If result.ErrorMessage.Length <> 0 Then
                        Return result.ErrorMessage
                    End If
                End If
            End If
        Next
        ' PenKopf and Pendenz hold the parcel in PARZSTR1.
        arTbl9 = {"PenKopf", "Pendenz"}
        For i = 0 To arTbl9.Length - 1
            If DbTableExists(arTbl9(i), connectString, pt, "LC") Then
                strSql = "UPDATE " & arTbl9(i)
                strSql &= " SET PARZSTR1='" & SqlText(ID_New) & "'"
                strSql &= " WHERE PARZSTR1='" & SqlText(ID_Old) & "'"
                result = ExecuteSqlCommand(strSql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            End If
        Next
        ' Anstoss and PendenzParzMut hold a second parcel in ID2; Anstösser.GetItems joins on this
        ' column.
        arTbl9 = {"Anstoss", "PendenzParzMut"}
        For i = 0 To arTbl9.Length - 1
            If DbTableExists(arTbl9(i), connectString, pt, "LC") Then
                strSql = "Update " & arTbl9(i)
                strSql &= " Set ID2='" & SqlText(ID_New) & "'"
                strSql &= " Where ID2='" & SqlText(ID_Old) & "'"
                result = ExecuteSqlCommand(strSql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            End If
        Next

        ' These tables store the parcel in PARZNR. PenAdr rows are renamed only for TYP 'U', and
        ' PenVern and PendenzVern rows only for TYP 'A'; rows of other types keep the old value.
        arTbl9 = {"Gebaeude", "GebKataster", "PenVern", "PenAdr", "PenParzGeb", "Inventar", "PendenzVern"}
        For i = 0 To arTbl9.Length - 1
            If DbTableExists(arTbl9(i), connectString, pt, "LC") Then
                strSql = "UPDATE " & arTbl9(i)
                strSql &= " SET PARZNR='" & SqlText(ID_New) & "'"
                strSql &= " WHERE PARZNR='" & SqlText(ID_Old) & "'"
                If arTbl9(i) = "PenAdr" Then
                    strSql &= " And TYP='U'"
                ElseIf arTbl9(i) = "PenVern" Or arTbl9(i) = "PendenzVern" Then
                    strSql &= " And TYP='A'"
                End If
                result = ExecuteSqlCommand(strSql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            End If
        Next
        ' BAUPARZ in PenVern and PendenzVern is renamed for TYP 'A' only.
        arTbl9 = {"PenVern", "PendenzVern"}
        For i = 0 To arTbl9.Length - 1
            If DbTableExists(arTbl9(i), connectString, pt, "LC") Then
                strSql = "UPDATE " & arTbl9(i)
                strSql &= " SET BAUPARZ='" & SqlText(ID_New) & "'"
                strSql &= " WHERE BAUPARZ='" & SqlText(ID_Old) & "'"
                strSql &= " And TYP='A'"
                result = ExecuteSqlCommand(strSql, connectString, pt)
                If result.ErrorMessage.Length <> 0 Then
                    Return result.ErrorMessage
                End If
            End If
        Next

        ' The Parzelle row is renamed last. katasterNr is written unquoted after passing IsLong,
        ' and grundbuchNr after passing IsGanzzahl.
        strSql = "UPDATE Parzelle"
        strSql &= " SET ID='" & SqlText(ID_New) & "'"
        strSql &= ", PARZNR=" & katasterNr
        strSql &= ", GBKREISNR='" & grundbuchNr & "'"
        strSql &= " WHERE ID='" & SqlText(ID_Old) & "'"
        result = ExecuteSqlCommand(strSql, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            Return result.ErrorMessage
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Deletes a parcel and returns two strings: (0) a message for the user and (1) the database
    ''' error; both are empty on success. Active references in the tables checked by
    ''' HasReferenzItems block the deletion.
    ''' </summary>
    Public Shared Function Delete(ByVal strParzelleID As String, ByVal connectString As String) As String()
        Dim result(1) As String
        result(0) = ""
        result(1) = ""

        If strParzelleID.Length = 0 Then
            result(0) = "ID nicht definiert."
            Return result
        End If

        '>>> keine Löschung bei Daten in einer der Referenztabellen
        If HasReferenzItems(strParzelleID, connectString) Then
            result(0) = "Für " & strParzelleID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Return result
        End If

        Dim strTblName As String
        Dim arWhereColName(0) As String
        arWhereColName(0) = "ID"

        Dim arWhereColValue(0) As String
        arWhereColValue(0) = strParzelleID

        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult
        ' The Parzelle row is removed before the dependent rows. If a later step fails, the parcel
        ' is already gone and only result reports the failure.
        dbResult = DeleteRow(cTableName, arWhereColName, arWhereColValue, connectString, pt)
        If Not dbResult.ErrorMessage.Length = 0 Then
            result(0) = strParzelleID & " konnte in der Datenbank nicht gelöscht werden."
            result(1) = dbResult.ErrorMessage
            Return result
        End If

        ' Removes rows the reference check did not count, such as Anstoss and Besitzer rows with
        ' LC='J', plus ParzMutation rows keyed by this ID. Exit For stops only this loop; the
        ' ParzRechte step below still runs, and an error there overwrites result.
        Dim arTbl(2) As String
        arTbl(0) = "Anstoss"
        arTbl(1) = "Besitzer"
        arTbl(2) = "ParzMutation"
        For i = 0 To arTbl.Length - 1
            If gecko.runtime.DataLayer.DbTableExists(arTbl(i), connectString, pt, "LC") Then
                Dim strSql As String
                strSql = "DELETE FROM " & arTbl(i)
                strSql &= " WHERE ID='" & SqlText(strParzelleID) & "'"
                dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If Not dbResult.ErrorMessage.Length = 0 Then
                    result(0) = strParzelleID & " konnte in der Tabelle " & arTbl(i) & " nicht gelöscht werden."
                    result(1) = dbResult.ErrorMessage
                    Exit For
                End If
            End If
        Next

        ' ParzRechte rows are removed wherever the parcel appears, whether as PARZELLE_ID,
        ' UEBER_ID or UNTER_ID.
        strTblName = "ParzRechte"
        If gecko.runtime.DataLayer.DbTableExists(strTblName, connectString, pt, "LC") Then
            Dim arParzellenIdColName(2) As String
            arParzellenIdColName(0) = "PARZELLE_ID"
            arParzellenIdColName(1) = "UEBER_ID"
            arParzellenIdColName(2) = "UNTER_ID"
            For j = 0 To arParzellenIdColName.Length - 1
                Dim strSql As String = "DELETE FROM " & strTblName
                strSql &= " WHERE " & arParzellenIdColName(j) & "='" & SqlText(strParzelleID) & "'"
                dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If Not dbResult.ErrorMessage.Length = 0 Then
                    result(0) = strParzelleID & " konnte in der Tabelle " & strTblName & " nicht gelöscht werden."
                    result(1) = dbResult.ErrorMessage
                    Exit For
                End If
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' Sets the street and house number of a parcel and returns the error text from
    ''' ExecuteSqlCommand. An empty street leaves the row untouched and returns an empty string. An
    ''' empty house number is stored as "-".
    ''' </summary>
    Public Shared Function UpdateAdresse(ByVal pParzelleID As String, ByVal pStrasse As String, ByVal pHausNr As String, ByVal connectString As String) As String
        If pStrasse.Length = 0 Then
            Return String.Empty
        End If
        If pHausNr.Length = 0 Then
            pHausNr = "-"
        End If
        Dim strSql As String = "UPDATE Parzelle"
        strSql &= " SET BEZ='" & SqlText(pStrasse) & "'"
        strSql &= ", HAUSNR='" & SqlText(pHausNr) & "'"
        strSql &= " WHERE ID='" & SqlText(pParzelleID) & "'"
        Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
        Return result.ErrorMessage
    End Function

    ''' <summary>
    ''' Sets both coordinates of a parcel. Unless both are non-empty, nothing is written and an
    ''' empty string is returned.
    ''' </summary>
    Public Shared Function UpdateKoordinaten(ByVal parzelleID As String, ByVal strKoordX As String, ByVal strKoordY As String, ByVal connectString As String) As String
        If strKoordX.Length = 0 Or strKoordY.Length = 0 Then
            Return String.Empty
        End If
        Dim strSql As String = "UPDATE Parzelle"
        strSql &= " SET KOORD1='" & SqlText(strKoordX) & "'"
        strSql &= ", KOORD2='" & SqlText(strKoordY) & "'"
        strSql &= " WHERE ID='" & SqlText(parzelleID) & "'"
        Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
        Return result.ErrorMessage
    End Function

    ''' <summary>
    ''' Builds a link to map.geo.admin.ch centred on a building of the parcel. It uses the first
    ''' Gebaeude row whose GKODE and GKODN are both non-empty as E and N, appended as stored: E
    ''' "123" and N "456" end the URL with &amp;E=123&amp;N=456. Returns "" when the parcel has no
    ''' such building.
    ''' </summary>
    Public Shared Function UrlGeoAdmin(ByVal parzelleId As String, connectString As String) As String
        Dim strsqlText As String = "SELECT Gebaeude.GKODE"
        strsqlText &= ", Gebaeude.GKODN"
        strsqlText &= " FROM Gebaeude"
        ' Gebaeude.PARZNR holds the parcel ID, as Rename also assumes.
        strsqlText &= " INNER JOIN Parzelle ON Gebaeude.PARZNR=Parzelle.ID"
        strsqlText &= " WHERE Parzelle.ID='" & SqlText(parzelleId) & "'"

        Dim datat As DataTable = gecko.runtime.DataLayer.GetData(strsqlText, Nothing, connectString, pt, "", Nothing)
        If Not datat Is Nothing Then
            For Each row As DataRow In datat.Rows
                Dim e As String = gecko.runtime.Format.ToString(row("GKODE"))
                Dim n As String = gecko.runtime.Format.ToString(row("GKODN"))
                If Not e.Length = 0 And Not n.Length = 0 Then
                    Dim uRL As String = "https://map.geo.admin.ch/?"
                    uRL &= "layers=ch.bfs.gebaeude_wohnungs_register"
                    uRL &= "&bgLayer=ch.swisstopo.pixelkarte-farbe"
                    uRL &= "&zoom=10"
                    uRL &= "&crosshair=marker"
                    uRL &= "&lang=de"
                    uRL &= "&topic=ech"
                    uRL &= "&E=" & e
                    uRL &= "&N=" & n
                    Return uRL
                End If
            Next
        End If
        Return ""
    End Function
#End Region
    ''' <summary>
    ''' Provider type passed to the DataLayer calls of this class and its nested types; IsExisting
    ''' derives its parameter placeholder from it.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Doubles each apostrophe so a value can sit between single quotes in SQL text: "O'Brien"
    ''' becomes "O''Brien". A Nothing input is returned as Nothing.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses and builds composite parcel IDs from cadastral and district numbers, following the
    ''' municipality parameters. Split and Concat write into the shared _teile and return it; Parts
    ''' is a structure, so the caller gets a copy. Fields are not reset between calls, so each
    ''' caller in this class makes a new ConfigID per operation.
    ''' </summary>
    Public Class ConfigID
        Private _teile As ConfigID.Parts
        Public Sub New()
            _teile.HasError = False
            _teile.ErrMessage = ""
            _teile.ParzelleID = ""
            _teile.ParzelleNr = 0
            _teile.ParzelleKreisNr = 0
        End Sub
        ''' <summary>
        ''' Soll aus gegebenem ID die beiden Numerischen Anteiele extrahieren (Katsteraufnummern und Grundbuchkreis-Nr)
        ''' </summary>
        ''' <param name="paramsBako">Gemeindeparameter</param>
        Public Function Split(ByVal strID As String, ByVal paramsBako As Mandant.CurrentParameter) As Parts
            ' The ID itself is kept, and when it is a plain number it is also taken as the
            ' cadastral number. For IDs without a district part, this is the whole result.
            _teile.ParzelleID = strID
            If gecko.runtime.Validation.IsLong(strID) Then
                _teile.ParzelleNr = CType(strID, Int64)
            End If
            ' With district parts, the ID is split at the configured separator, "/" by default.
            ' CType from String to Char takes the first character, so only that character of a
            ' longer separator is used.
            If HasGrundbuchNr(paramsBako) Then
                Dim strSeparator As String = "/"
                If paramsBako.BakoParzelleIdSeparator.Length <> 0 Then
                    strSeparator = paramsBako.BakoParzelleIdSeparator
                End If
                Dim arIDTeile() As String = strID.Split(CType(strSeparator, Char))

                ' With exactly two numeric parts, BakoParzelleIdNachGbNr puts the district first.
                ' For "45/7", the default gives cadastral 45 and district 7, while the flag gives
                ' district 45 and cadastral 7. One non-numeric part sets HasError.
                If arIDTeile.Length = 2 Then
                    If gecko.runtime.Validation.IsLong(arIDTeile(0)) And gecko.runtime.Validation.IsLong(arIDTeile(1)) Then
                        If paramsBako.BakoParzelleIdNachGbNr Then
                            _teile.ParzelleKreisNr = CType(arIDTeile(0), Int32)
                            _teile.ParzelleNr = CType(arIDTeile(1), Int64)
                        Else
                            _teile.ParzelleNr = CType(arIDTeile(0), Int64)
                            _teile.ParzelleKreisNr = CType(arIDTeile(1), Int32)
                        End If
                    Else
                        _teile.HasError = True
                        _teile.ErrMessage = "Parzelle " & strID & ": Kataster- und/oder Grundbuch-Nr. nicht numerisch."
                    End If
                ElseIf paramsBako.BakoBfsNr = "1032" And arIDTeile.Length = 1 Then
                    If strID.ToUpper.EndsWith("L") Then
                        Dim test As String = strID.Substring(0, strID.Length - 1)
                        If gecko.runtime.Validation.IsLong(test) Then
                            _teile.ParzelleKreisNr = CType("314", Int32)
                            _teile.ParzelleNr = CType(test, Int64)
                        End If
                    End If

                Else
                    ' Any other count of parts, e.g. "45" outside that municipality or "1/2/3", is
                    ' an error. ParzelleNr may still hold the value set above.
                    _teile.HasError = True
                    _teile.ErrMessage = "Parzelle " & strID & ": Identifikation nicht gültig."
                End If
            End If
            Return _teile
        End Function

        ''' <summary>
        ''' Returns the district number (boolExtraktGrundbuchNr True) or the cadastral number of an
        ''' ID as text; with the default order, "45/7" gives "7" or "45". A Split error gives an
        ''' empty string, and a part that was not found comes back as "0".
        ''' </summary>
        Public Shared Function Extrakt(ByVal strParzelleID As String, ByVal boolExtraktGrundbuchNr As Boolean, ByVal paramsBako As Mandant.CurrentParameter) As String
            Dim strResult As String = String.Empty
            Dim cid As New ConfigID
            Dim teile As ConfigID.Parts = cid.Split(strParzelleID, paramsBako)
            If teile.HasError Then
            Else
                If boolExtraktGrundbuchNr Then
                    strResult = teile.ParzelleKreisNr.ToString
                Else
                    strResult = teile.ParzelleNr.ToString
                End If
            End If

            Return strResult
        End Function

        ''' <summary>
        ''' Soll aus Kataster-Nr und Grundbuchkreis eine Kombination max.20 Zeichen erzeugen
        ''' </summary>
        ''' <param name="paramsBako">Gemeindeparameter</param>
        Public Function Concat(ByVal parzelleNr As String, ByVal GrundbuchKeisNr As String, ByVal paramsBako As Mandant.CurrentParameter) As Parts
            '>>> führend blanks und nullen aufheben (z.B. : " 001")
            If gecko.runtime.Validation.IsLong(parzelleNr) Then
                _teile.ParzelleNr = CType(parzelleNr, Int64)
            End If
            If gecko.runtime.Validation.IsGanzzahl(GrundbuchKeisNr) Then
                _teile.ParzelleKreisNr = CType(GrundbuchKeisNr, Int32)
            End If
            ' ParzelleID starts as the cadastral number text and stays that way when no district
            ' part applies.
            _teile.ParzelleID = parzelleNr
            ' A district part is used when HasGrundbuchNr holds, or when a separator is configured
            ' and the district number is non-zero.
            Dim boolGrundbuchNrBeachten As Boolean = False
            If HasGrundbuchNr(paramsBako) Then
                boolGrundbuchNrBeachten = True
            Else
                If Not paramsBako.BakoParzelleIdSeparator.Length = 0 And Not _teile.ParzelleKreisNr = 0 Then
                    boolGrundbuchNrBeachten = True
                End If
            End If
            If boolGrundbuchNrBeachten Then
                ' A composite ID needs a non-zero cadastral number. A zero district is an error
                ' only with BakoParzelleIdExtend.
                If _teile.ParzelleNr = 0 Then
                    _teile.HasError = True
                    _teile.ErrMessage = "Kataster-Nr. ist 0 oder nicht nummerisch."
                    Return _teile
                End If
                If _teile.ParzelleKreisNr = 0 And paramsBako.BakoParzelleIdExtend Then
                    _teile.HasError = True
                    _teile.ErrMessage = "Parzelle " & parzelleNr & ": Grundbuch-Nr. ist 0."
                    Return _teile
                End If
                ' For BakoBfsNr "1032" with district text "314", the ID is the cadastral number
                ' with "L" appended, the form Split reads back: "45" gives "45L". Otherwise, a
                ' separator and a non-zero district produce the joined text from the shared
                ' Concat, e.g. "45" and "7" with "/" give "45/7".
                If paramsBako.BakoBfsNr = "1032" And GrundbuchKeisNr = "314" Then
                    _teile.ParzelleID = parzelleNr & "L"
                Else
                    If Not paramsBako.BakoParzelleIdSeparator.Length = 0 And Not _teile.ParzelleKreisNr = 0 Then
                        _teile.ParzelleID = Concat(parzelleNr, GrundbuchKeisNr, paramsBako.BakoParzelleIdSeparator, paramsBako.BakoParzelleIdNachGbNr)
                        Return _teile
                    End If
                End If

            End If
            Return _teile
        End Function

        ''' <summary>
        ''' Joins the two numbers with the separator: district first when pSetKatasterNrNachKreisNr
        ''' is True ("7/45"), cadastral first otherwise ("45/7"). Returns "" when either value fails
        ''' its numeric check or the separator is empty. The input texts are used as given, not the
        ''' parsed numbers.
        ''' </summary>
        Public Shared Function Concat(ByVal pParzelleNr As String, ByVal pGrundbuchKeisNr As String, ByVal pSeparator As String, ByVal pSetKatasterNrNachKreisNr As Boolean) As String
            Dim result As String = ""
            If gecko.runtime.Validation.IsLong(pParzelleNr) And gecko.runtime.Validation.IsGanzzahl(pGrundbuchKeisNr) Then
                If Not pSeparator.Length = 0 Then
                    If pSetKatasterNrNachKreisNr Then
                        result = pGrundbuchKeisNr & pSeparator & pParzelleNr
                    Else
                        result = pParzelleNr & pSeparator & pGrundbuchKeisNr
                    End If
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Result of Split and Concat: HasError with ErrMessage, the full ParzelleID, and the two
        ''' numeric parts, each 0 when not found.
        ''' </summary>
        Public Structure Parts
            Public HasError As Boolean
            Public ErrMessage As String
            Public ParzelleID As String
            ''' <summary>
            ''' Kataster-Nr.
            ''' </summary>
            Public ParzelleNr As Int64
            ''' <summary>
            ''' Grundbuch-Nr.
            ''' </summary>
            Public ParzelleKreisNr As Int32
        End Structure
    End Class

    ''' <summary>
    ''' Filter for SqlSelectCommand; empty strings and a KatasterNr of 0 mean the field is not used.
    ''' </summary>
    Public Class SelectFilter
        Public ID As String = ""
        Public KatasterNr As Int64 = 0
        Public GrundbuchNr As String = ""
        Public Strasse As String = ""
        Public HausNr As String = ""
        ''' <summary>
        ''' SqlSelectCommand reads Status as "true" or "false", not as a status code.
        ''' </summary>
        Public Status As String = ""
        Public Ortsteil As String = ""
        Public BisherigeParzellenNr As String = ""
        Public MutiertAm As String = ""
        Public MutiertDurch As String = ""
    End Class
    ''' <summary>
    ''' One Parzelle row in memory: filled from a DataRow by CollectData, edited through the
    ''' properties and written back by Save.
    ''' </summary>
    Public Class Item
        Private _id As String = String.Empty
        Private _katasterNr As Int64 = 0
        ''' <summary>
        ''' The district defaults to "0", the same value Save uses for none.
        ''' </summary>
        Private _grundbuchNr As String = "0"
        Private _egrid As String = ""
        Private _status As String = String.Empty

        Private _strasse As String = String.Empty
        Private _hausnr As String = String.Empty
        Private _ortsteil As String = String.Empty
        Private _ort As String = String.Empty
        Private _m2 As Single = 0
        Private _koordinateX As String = String.Empty
        Private _koordinateY As String = String.Empty
        Private _koordinateE As Double = 0
        Private _koordinateN As Double = 0
        Private _zone As String = String.Empty
        Private _objektArt As String = ""
        Private _grundwasserzone As String = String.Empty
        Private _altlast As String = String.Empty
        Private _nebesitzer As String = String.Empty
        Private _katasterwert As Single = 0
        Private _gestaltungsPlan As String = String.Empty
        Private _notizen As String = String.Empty
        Private _baurechte As String = ""
        Private _info1 As String = String.Empty
        Private _info2 As String = String.Empty
        Private _info3 As String = String.Empty
        Private _zuordnung As String = String.Empty
        Private _standort As String = String.Empty
        Private _objektArtName As String = String.Empty
        Private _zoneName As String = String.Empty
        Private _standortName As String = String.Empty
        Private _grundbuchName As String = String.Empty
        Private _mutiertAm As String = ""
        Private _mutiertDurch As String = ""

        Public Property GrundbuchNr() As String
            Get
                Return _grundbuchNr
            End Get
            Set(ByVal Value As String)
                _grundbuchNr = Value
            End Set
        End Property
        Public Property KatasterNr() As Int64
            Get
                Return _katasterNr
            End Get
            Set(ByVal Value As Int64)
                _katasterNr = Value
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
        Public Property EGRID() As String
            Get
                Return _egrid
            End Get
            Set(ByVal Value As String)
                _egrid = Value
            End Set
        End Property
        Public Property Strasse() As String
            Get
                Return _strasse
            End Get
            Set(ByVal Value As String)
                _strasse = Value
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
        Public Property HausNr() As String
            Get
                Return _hausnr
            End Get
            Set(ByVal Value As String)
                _hausnr = Value
            End Set
        End Property
        Public Property Ort() As String
            Get
                Return _ort
            End Get
            Set(ByVal Value As String)
                _ort = Value
            End Set
        End Property
        Public Property Ortsteil() As String
            Get
                Return _ortsteil
            End Get
            Set(ByVal Value As String)
                _ortsteil = Value
            End Set
        End Property
        Public Property Objektart() As String
            Get
                Return _objektArt
            End Get
            Set(ByVal Value As String)
                _objektArt = Value
            End Set
        End Property
        Public Property Zone() As String
            Get
                Return _zone
            End Get
            Set(ByVal Value As String)
                _zone = Value
            End Set
        End Property
        Public Property KoordinateX() As String
            Get
                Return _koordinateX
            End Get
            Set(ByVal Value As String)
                _koordinateX = Value
            End Set
        End Property
        Public Property KoordinateY() As String
            Get
                Return _koordinateY
            End Get
            Set(ByVal Value As String)
                _koordinateY = Value
            End Set
        End Property
        Public Property KoordinateE() As Double
            Get
                Return _koordinateE
            End Get
            Set(ByVal Value As Double)
                _koordinateE = Value
            End Set
        End Property
        Public Property KoordinateN() As Double
            Get
                Return _koordinateN
            End Get
            Set(ByVal Value As Double)
                _koordinateN = Value
            End Set
        End Property
        Public Property Grundwasserzone() As String
            Get
                Return _grundwasserzone
            End Get
            Set(ByVal Value As String)
                _grundwasserzone = Value
            End Set
        End Property
        ''' <summary>
        ''' The area is held as a Single. A value failing IsSingle is stored as 0, and the getter
        ''' returns it through Single.ToString.
        ''' </summary>
        Public Property Fläche() As String
            Get
                Return _m2.ToString
            End Get
            Set(ByVal Value As String)
                _m2 = 0
                If gecko.runtime.Validation.IsSingle(Value) Then
                    _m2 = CType(Value, Single)
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter formats with "#,##0", rounding to whole units and grouping with the current
        ''' culture's separator; 1234567.4 shows as "1,234,567" in an English culture. Setting a
        ''' non-numeric value stores 0.
        ''' </summary>
        Public Property Katasterwert() As String
            Get
                Return _katasterwert.ToString("#,##0")
            End Get
            Set(ByVal Value As String)
                _katasterwert = 0
                If gecko.runtime.Validation.IsSingle(Value) Then
                    _katasterwert = CType(Value, Single)
                End If
            End Set
        End Property
        Public Property GestaltungsPlanNr() As String
            Get
                Return _gestaltungsPlan
            End Get
            Set(ByVal Value As String)
                _gestaltungsPlan = Value
            End Set
        End Property
        Public Property Zuordnung() As String
            Get
                Return _zuordnung
            End Get
            Set(ByVal Value As String)
                _zuordnung = Value
            End Set
        End Property
        Public Property Baurechte() As String
            Get
                Return _baurechte
            End Get
            Set(ByVal Value As String)
                _baurechte = Value
            End Set
        End Property
        Public Property Standort() As String
            Get
                Return _standort
            End Get
            Set(ByVal Value As String)
                _standort = Value
            End Set
        End Property
        Public Property Altlast() As String
            Get
                Return _altlast
            End Get
            Set(ByVal Value As String)
                _altlast = Value
            End Set
        End Property
        Public Property Notizen() As String
            Get
                Return _notizen
            End Get
            Set(ByVal Value As String)
                _notizen = Value
            End Set
        End Property
        Public Property Info1() As String
            Get
                Return _info1
            End Get
            Set(ByVal Value As String)
                _info1 = Value
            End Set
        End Property
        Public Property Info2() As String
            Get
                Return _info2
            End Get
            Set(ByVal Value As String)
                _info2 = Value
            End Set
        End Property
        Public Property Info3() As String
            Get
                Return _info3
            End Get
            Set(ByVal Value As String)
                _info3 = Value
            End Set
        End Property
        Public Property NEBESITZER() As String
            Get
                Return _nebesitzer
            End Get
            Set(ByVal Value As String)
                _nebesitzer = Value
            End Set
        End Property
        ''' <summary>
        ''' Default indexed property giving "street house, place". The place is left out when it
        ''' equals strFirmenOrt ignoring case: Strasse "Dorfweg", HausNr "5", Ort "Oberdorf" with
        ''' strFirmenOrt "oberdorf" gives "Dorfweg 5". An empty street gives an empty result.
        ''' </summary>
        Default Public ReadOnly Property ObjektAdresse(ByVal strFirmenOrt As String) As String
            Get
                Dim value As String = _strasse
                If value.Length <> 0 Then
                    Dim strHausnr As String = _hausnr
                    If strHausnr.Length <> 0 Then
                        value &= " " & strHausnr
                    End If
                    strHausnr = _ort
                    If strHausnr.Length <> 0 Then
                        If Not strHausnr.ToLower = strFirmenOrt.ToLower Then
                            value &= ", " & strHausnr
                        End If
                    End If
                End If
                Return value
            End Get
        End Property
        ''' <summary>
        ''' The four name properties are filled only when the row was read with forWeb, from the
        ''' MyInternCode joins in Items.Read; otherwise they stay empty.
        ''' </summary>
        Public ReadOnly Property StandortName() As String
            Get
                Return _standortName
            End Get
        End Property
        Public ReadOnly Property ZoneName() As String
            Get
                Return _zoneName
            End Get
        End Property
        Public ReadOnly Property ObjektArtName() As String
            Get
                Return _objektArtName
            End Get
        End Property
        Public ReadOnly Property GrundbuchName() As String
            Get
                Return _grundbuchName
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
        ''' Used by Items.Read to turn each result row into an Item.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow, ByVal forWeb As Boolean)
            CollectData(dr, forWeb)
        End Sub

        ''' <summary>
        ''' The parameters play no part; the property only stores and returns _save1.
        ''' </summary>
        Public Property Save1(ByVal p1 As Object, ByVal mstrBenutzerID As String, ByVal mstrConnect As String) As String
            Get
                Return _save1
            End Get
            Set(ByVal Value As String)
                _save1 = Value
            End Set
        End Property

        Private _save1 As String

        ''' <summary>
        ''' Copies the columns of a Parzelle row into the fields, so the row must contain each
        ''' column named here. With forWeb it also needs the joined name columns that only the
        ''' forWeb query of Items.Read supplies.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow, ByVal forWeb As Boolean)
            _id = gecko.runtime.Format.ToString(dr("ID"))
            _egrid = gecko.runtime.Format.ToString(dr("EGRID"))
            _strasse = gecko.runtime.Format.ToString(dr("BEZ"))
            _status = gecko.runtime.Format.ToString(dr("STATUS"))

            _hausnr = gecko.runtime.Format.ToString(dr("HAUSNR"))
            _ortsteil = gecko.runtime.Format.ToString(dr("ORTSTEIL"))
            _ort = gecko.runtime.Format.ToString(dr("ORT"))
            _zone = gecko.runtime.Format.ToString(dr("ZONE1"))
            _objektArt = gecko.runtime.Format.ToString(dr("ART"))
            _grundwasserzone = gecko.runtime.Format.ToString(dr("GRUWAZO"))
            _koordinateX = gecko.runtime.Format.ToString(dr("KOORD1"))
            _koordinateY = gecko.runtime.Format.ToString(dr("KOORD2"))
            _altlast = gecko.runtime.Format.ToString(dr("ALTLAST"))
            _nebesitzer = gecko.runtime.Format.ToString(dr("NEBESITZER"))
            _gestaltungsPlan = gecko.runtime.Format.ToString(dr("GESTPLAN"))
            _notizen = gecko.runtime.Format.ToString(dr("NOTIZ"))
            _info1 = gecko.runtime.Format.ToString(dr("INFO1"))
            _info2 = gecko.runtime.Format.ToString(dr("INFO2"))
            _info3 = gecko.runtime.Format.ToString(dr("INFO3"))
            If forWeb Then
                _zuordnung = gecko.runtime.Format.ToString(dr("ZUORDNUNG"))
                _baurechte = gecko.runtime.Format.ToString(dr("BAURECHTE"))
                _standort = gecko.runtime.Format.ToString(dr("STANDORT"))
                _koordinateE = gecko.runtime.Validation.ToDouble(dr("KOORDE"))
                _koordinateN = gecko.runtime.Validation.ToDouble(dr("KOORDN"))
                _objektArtName = gecko.runtime.Format.ToString(dr("PARZELLENART_NAME"))
                _zoneName = gecko.runtime.Format.ToString(dr("ZONE_NAME"))
                _standortName = gecko.runtime.Format.ToString(dr("STANDORT_NAME"))
                _grundbuchName = gecko.runtime.Format.ToString(dr("GRUNDBUCH_NAME"))
            End If
            ' Numeric columns are converted with the Validation helpers; GBKREISNR is kept as
            ' text.
            _m2 = gecko.runtime.Validation.ToSingle(dr("M2"))
            _katasterwert = gecko.runtime.Validation.ToSingle(dr("KATASTERWERT"))
            _katasterNr = gecko.runtime.Validation.ToLong(dr("PARZNR"))
            _grundbuchNr = gecko.runtime.Format.ToString(dr("GBKREISNR"))

            _mutiertAm = gecko.runtime.Format.ToString(dr("MDATUM"))
            _mutiertDurch = gecko.runtime.Format.ToString(dr("BENUTZER"))
        End Sub
        ''' <summary>
        ''' Selects which columns Save writes, according to the system the data comes from.
        ''' </summary>
        Public Enum FremdsystemID
            Web = 0
            None1 = 1
            Nest = 2
            Ruf = 3
            Gemowin = 4
            Gravis = 5
            VRSG = 6
            GWR = 7
        End Enum

        ''' <summary>
        ''' Validates and normalises the fields, then writes them through UpdateRow to the Parzelle
        ''' row with the same ID, recording benutzerID. Returns an empty string on success or an
        ''' error text. Save changes the item itself: defaults and truncations remain in the fields
        ''' afterwards.
        ''' </summary>
        Public Function Save(ByVal idFremdsystem As FremdsystemID, ByVal benutzerID As String, ByVal connectString As String) As String
            If _id.Length = 0 Then
                Return "ID nicht definiert"
            End If
            ' A numeric ID supplies the cadastral number when none is set, as in Rename: ID "45"
            ' gives KatasterNr 45.
            If _katasterNr = 0 AndAlso gecko.runtime.Validation.IsLong(_id) Then
                _katasterNr = CType(_id, Int64)
            End If
            If _grundbuchNr.Length = 0 Then
                _grundbuchNr = "0"
            End If
            If Not gecko.runtime.Validation.IsGanzzahl(_grundbuchNr) Then
                Return _id & ": Grundbuch-Nr. nicht numerisch."
            End If
            If _katasterNr = 0 Then
                Return _id & ": Kataster-Nr. darf nicht 0 sein."
            End If
            If _status.Length = 0 Then
                _status = "1"
            End If

            ' Texts are cut to 20, 50, 10 and 255 characters. ALTLAST and NEBESITZER are reduced
            ' to "J" or "N", with anything but "J" in any case becoming "N".
            If _objektArt.Length > 20 Then _objektArt = _objektArt.Substring(0, 20)
            If _strasse.Length > 50 Then _strasse = _strasse.Substring(0, 50)
            If _hausnr.Length > 10 Then _hausnr = _hausnr.Substring(0, 10)
            If Not _altlast.ToUpper = "J" Then _altlast = "N"
            If Not _nebesitzer.ToUpper = "J" Then _nebesitzer = "N"
            If _baurechte.Length > 255 Then _baurechte = _baurechte.Substring(0, 255)

            Dim arWhereColName(0) As String
            arWhereColName(0) = "ID"
            Dim arWhereColValue(0) As String
            arWhereColValue(0) = _id
            ' Six base columns (indexes 0 to 5) are written for all systems. ReDim enlarges the
            ' arrays per system: Web to 27, None1 to 22, Nest to 8, and GWR, Gravis, Ruf and VRSG
            ' to 7. Gemowin keeps the six base columns. Names and values must be filled at the
            ' same indexes.
            Dim arColName(5) As String
            Dim arColValue(5) As String
            If idFremdsystem = FremdsystemID.Web Then
                ReDim arColName(26)
                ReDim arColValue(26)
            ElseIf idFremdsystem = FremdsystemID.None1 Then
                ReDim arColName(21)
                ReDim arColValue(21)
            ElseIf idFremdsystem = FremdsystemID.GWR Or idFremdsystem = FremdsystemID.Gravis Or idFremdsystem = FremdsystemID.Ruf Or idFremdsystem = FremdsystemID.VRSG Then
                ReDim arColName(6)
                ReDim arColValue(6)
            ElseIf idFremdsystem = FremdsystemID.Nest Then
                ReDim arColName(7)
                ReDim arColValue(7)
            End If
            arColName(0) = "BEZ"
            arColName(1) = "HAUSNR"
            arColName(2) = "STATUS"
            arColName(3) = "GBKREISNR"
            arColName(4) = "PARZNR"
            arColName(5) = "ORT"
            ' Web writes all None1 columns plus ZUORDNUNG, BAURECHTE, STANDORT, KOORDE and KOORDN.
            If idFremdsystem = FremdsystemID.None1 Or idFremdsystem = FremdsystemID.Web Then
                arColName(6) = "EGRID"
                arColName(7) = "M2"
                arColName(8) = "ORTSTEIL"
                arColName(9) = "KATASTERWERT"
                arColName(10) = "KOORD1"
                arColName(11) = "KOORD2"
                arColName(12) = "ART"
                arColName(13) = "ZONE1"
                arColName(14) = "GRUWAZO"
                arColName(15) = "GESTPLAN"
                arColName(16) = "ALTLAST"
                arColName(17) = "NEBESITZER"
                arColName(18) = "NOTIZ"
                arColName(19) = "INFO1"
                arColName(20) = "INFO2"
                arColName(21) = "INFO3"
                If idFremdsystem = FremdsystemID.Web Then
                    arColName(22) = "ZUORDNUNG"
                    arColName(23) = "BAURECHTE"
                    arColName(24) = "STANDORT"
                    arColName(25) = "KOORDE"
                    arColName(26) = "KOORDN"
                End If
            ElseIf idFremdsystem = FremdsystemID.GWR Or idFremdsystem = FremdsystemID.Gravis Then
                arColName(6) = "EGRID"
            ElseIf idFremdsystem = FremdsystemID.Ruf Then
                arColName(6) = "KATASTERWERT"
            ElseIf idFremdsystem = FremdsystemID.VRSG Then
                arColName(6) = "ART"
            ElseIf idFremdsystem = FremdsystemID.Nest Then
                arColName(6) = "M2"
                arColName(7) = "ORTSTEIL"
            End If
            arColValue(0) = _strasse
            arColValue(1) = _hausnr
            arColValue(2) = _status
            arColValue(3) = _grundbuchNr
            arColValue(4) = _katasterNr.ToString
            arColValue(5) = _ort
            If idFremdsystem = FremdsystemID.None1 Or idFremdsystem = FremdsystemID.Web Then
                arColValue(6) = _egrid
                arColValue(7) = _m2.ToString
                arColValue(8) = _ortsteil
                arColValue(9) = _katasterwert.ToString
                arColValue(10) = _koordinateX
                arColValue(11) = _koordinateY
                arColValue(12) = _objektArt
                arColValue(13) = _zone
                ' The groundwater zone and the J/N flags are stored in upper case.
                arColValue(14) = _grundwasserzone.ToUpper
                arColValue(15) = _gestaltungsPlan
                arColValue(16) = _altlast.ToUpper
                arColValue(17) = _nebesitzer.ToUpper
                arColValue(18) = _notizen
                arColValue(19) = _info1
                arColValue(20) = _info2
                arColValue(21) = _info3
                If idFremdsystem = FremdsystemID.Web Then
                    arColValue(22) = _zuordnung
                    arColValue(23) = _baurechte
                    arColValue(24) = _standort
                    arColValue(25) = _koordinateE.ToString
                    arColValue(26) = _koordinateN.ToString
                End If
            ElseIf idFremdsystem = FremdsystemID.GWR Or idFremdsystem = FremdsystemID.Gravis Then
                arColValue(6) = _egrid
            ElseIf idFremdsystem = FremdsystemID.Ruf Then
                arColValue(6) = _katasterwert.ToString
            ElseIf idFremdsystem = FremdsystemID.VRSG Then
                arColValue(6) = _objektArt
            ElseIf idFremdsystem = FremdsystemID.Nest Then
                arColValue(6) = _m2.ToString
                arColValue(7) = _ortsteil
            End If
            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow(cTableName, arWhereColName, arWhereColValue, arColName, arColValue, benutzerID, connectString, pt, False, False)
            Return dbResult.ErrorMessage
        End Function
    End Class
    ''' <summary>
    ''' Loads Parzelle rows into an ItemsCollection via Read.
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
        Private _Items As ItemsCollection
        Public Sub New()
            _Items = New ItemsCollection
        End Sub

        ''' <summary>
        ''' Runs a SELECT on Parzelle, optionally with the forWeb lookup names, and appends one Item
        ''' per row to List. filterExpression and sortExpression are inserted verbatim, so they must
        ''' be complete SQL with their own quoting. The list is not cleared first, so a second Read
        ''' adds to the first result.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal forWeb As Boolean, ByVal sortExpression As String, ByVal connectString As String)
            Dim strSelect As String
            If forWeb Then
                strSelect = "SELECT Parzelle.*"
                strSelect &= ", ic_1.BEZ AS PARZELLENART_NAME"
                strSelect &= ", ic_2.BEZ AS ZONE_NAME"
                strSelect &= ", ic_3.BEZ AS STANDORT_NAME"
                strSelect &= ", ic_4.BEZ AS GRUNDBUCH_NAME"
                strSelect &= " FROM Parzelle"
                ' Each LEFT JOIN takes the name (BEZ) of a code from MyInternCode within one
                ' GRUPPE. Parcels without a matching code still appear, with an empty name.
                strSelect &= " LEFT JOIN MyInternCode ic_1 ON (Parzelle.ART=ic_1.ID"
                strSelect &= " AND ic_1.GRUPPE='PARZART')"
                strSelect &= " LEFT JOIN MyInternCode ic_2 ON (Parzelle.ZONE1=ic_2.ID"
                strSelect &= " AND ic_2.GRUPPE='GRUZONE')"
                strSelect &= " LEFT JOIN MyInternCode ic_3 ON (Parzelle.STANDORT=ic_3.ID"
                strSelect &= " AND ic_3.GRUPPE='PARZSTANDORT')"
                strSelect &= " LEFT JOIN MyInternCode ic_4 ON (Parzelle.GBKREISNR=ic_4.ID"
                strSelect &= " AND ic_4.GRUPPE='GRDBUCHNR')"
            Else
                strSelect = "SELECT * FROM Parzelle"
            End If
            If filterExpression.Length <> 0 Then
                strSelect &= " WHERE " & filterExpression
            End If
            If sortExpression.Length <> 0 Then
                strSelect &= " ORDER BY " & sortExpression
            End If

            Dim datat As System.Data.DataTable = gecko.runtime.DataLayer.GetData(strSelect, Nothing, connectString, pt, "", Nothing)
            If Not datat Is Nothing Then
                For Each drow As System.Data.DataRow In datat.Rows
                    Dim itm As New Item(drow, forWeb)
                    List.Add(itm)
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Typed list of Item over CollectionBase. Add is Friend, so only this assembly can add.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Int32) As Item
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
    ''' <summary>
    ''' Reads and maintains records in ParzMutation, each linking a parcel in ID to a parcel in
    ''' PARZNEU.
    ''' </summary>
    Public Class History

        Private Const cTableName As String = "ParzMutation"

        ''' <summary>
        ''' Lists active mutation records whose PARZNEU is the given parcel, joined to Parzelle on
        ''' ParzMutation.ID for street and house number and sorted by QUELLE then DATSORT, both
        ''' descending. Each display line has fixed columns: ID padded to 15, QUELLE to 3, MDATUM to
        ''' 13. PadRight does not cut longer values, which then push later columns to the right.
        ''' </summary>
        Public Shared Function GetItems(ByVal pParzelleID As String, ByVal connectString As String) As ArrayList
            Dim navListe1 As New ArrayList
            Dim strSql As String = "SELECT ParzMutation.ID"
            strSql &= ", ParzMutation.QUELLE"
            strSql &= ", ParzMutation.MDATUM"
            strSql &= ", Parzelle.BEZ"
            strSql &= ", Parzelle.HAUSNR"
            strSql &= " FROM ParzMutation"
            strSql &= " INNER JOIN Parzelle ON (ParzMutation.ID=Parzelle.ID)"
            strSql &= " WHERE ParzMutation.PARZNEU='" & SqlText(pParzelleID) & "'"
            strSql &= " AND ParzMutation.LC<>'J'"
            strSql &= " Order By ParzMutation.QUELLE Desc, ParzMutation.DATSORT Desc"

            Dim tblData As System.Data.DataTable = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If Not tblData Is Nothing Then
                For Each drow As DataRow In tblData.Rows
                    Dim value As String = gecko.runtime.Format.ToString(drow("ID"))
                    Dim strItem As String = value.PadRight(15, " "c)
                    strItem &= gecko.runtime.Format.ToString(drow("QUELLE")).PadRight(3, " "c)
                    strItem &= gecko.runtime.Format.ToString(drow("MDATUM")).PadRight(13, " "c)
                    strItem &= gecko.runtime.Format.ToString(drow("BEZ")) & " " & gecko.runtime.Format.ToString(drow("HAUSNR"))
                    navListe1.Add(New gecko.runtime.myItems(value, strItem))
                Next
            End If
            Return navListe1
        End Function

        ''' <summary>
        ''' Writes the record keyed by (ID, PARZNEU) through UpdateRow, with QUELLE "A" (or "M" when
        ''' pSetBisherigeParzelle is set) and today's date as DATSORT. The "yyyy.MM.dd" form makes
        ''' DATSORT sort as text in date order, which GetItems relies on.
        ''' </summary>
        Public Shared Function AddMutation(ByVal strParzelleID_Alt As String, ByVal strParzelleID_Neu As String, ByVal benutzerID As String, ByVal connectString As String, Optional pSetBisherigeParzelle As Boolean = False) As String

            If strParzelleID_Alt.Length = 0 Then
                Return "ID ALT nicht definiert"
            End If
            If strParzelleID_Neu.Length = 0 Then
                Return "ID NEU nicht definiert"
            End If

            Dim strQuelle As String = "A"
            If pSetBisherigeParzelle Then strQuelle = "M"
            Dim strToday1 As String = Date.Today.ToString("yyyy.MM.dd")
            Dim arWhereColName() As String = {"ID", "PARZNEU"}
            Dim arWhereColValue() As String = {strParzelleID_Alt, strParzelleID_Neu}
            Dim arColName() As String = {"QUELLE", "DATSORT"}
            Dim arColValue() As String = {strQuelle, strToday1}

            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow(cTableName, arWhereColName, arWhereColValue, arColName, arColValue, benutzerID, connectString, pt, False, False)
            Return dbResult.ErrorMessage
        End Function
        ''' <summary>
        ''' Marks the mutation record as deleted (LC='J') instead of removing it, and stamps MDATUM
        ''' as "dd.MM.yyyy" and BENUTZER; GetItems then no longer lists it.
        ''' </summary>
        Public Shared Function Delete(ByVal strParzellID As String, ByVal strParzelleNeu As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
            If strParzellID.Length = 0 Then
                Return "ID Parzelle nicht definiert"
            End If
            If strParzelleNeu.Length = 0 Then
                Return "PARZNEU nicht definiert"
            End If

            Dim strSql As String
            strSql = "UPDATE ParzMutation"
            strSql &= " SET LC='J'"
            strSql &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
            strSql &= ", BENUTZER='" & SqlText(benutzerLogin) & "'"
            strSql &= " Where ID='" & SqlText(strParzellID) & "'"
            strSql &= " And PARZNEU='" & SqlText(strParzelleNeu) & "'"

            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
            Return dbResult.ErrorMessage
        End Function

    End Class
    ''' <summary>
    ''' Reads neighbouring-parcel entries from Anstoss.
    ''' </summary>
    Public Class Anstösser
        Private Const cTableName As String = "Anstoss"

        ''' <summary>
        ''' Lists the parcels stored in ID2 for the given parcel, from Anstoss rows of plan
        ''' 'Basisplan' not marked LC='J', joined to Parzelle for the address. Each entry shows ID2
        ''' padded to 10, then street and house number, then ", place" when a place exists.
        ''' </summary>
        Public Shared Function GetItems(ByVal pParzelleID As String, ByVal connectString As String) As ArrayList
            Dim navListe1 As New ArrayList
            Dim strSql As String = "SELECT Anstoss.ID2"
            strSql &= ", Parzelle.BEZ"
            strSql &= ", Parzelle.HAUSNR"
            strSql &= ", Parzelle.ORT"
            strSql &= " FROM Anstoss"
            strSql &= " INNER JOIN Parzelle ON (Anstoss.ID2=Parzelle.ID)"
            strSql &= " WHERE Anstoss.ID='" & SqlText(pParzelleID) & "'"
            strSql &= " And Anstoss.ANSTOSSPLAN='Basisplan'"
            strSql &= " And Anstoss.LC<>'J'"
            strSql &= " Order By Anstoss.ID2"

            Dim tblData As System.Data.DataTable = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If Not tblData Is Nothing Then
                For Each drow As DataRow In tblData.Rows
                    Dim value As String = gecko.runtime.Format.ToString(drow("ID2"))
                    Dim strItem As String = value.PadRight(10, " "c)
                    strItem &= gecko.runtime.Format.ToString(drow("BEZ")) & " " & gecko.runtime.Format.ToString(drow("HAUSNR"))
                    If Not gecko.runtime.Format.ToString(drow("ORT")).Length = 0 Then
                        strItem &= ", " & gecko.runtime.Format.ToString(drow("ORT"))
                    End If
                    navListe1.Add(New gecko.runtime.myItems(value, strItem))
                Next
            End If
            Return navListe1
        End Function

    End Class
    ''' <summary>
    ''' Column names of Parzelle under property-like names, e.g. Strasse for BEZ and KOORDX for
    ''' KOORD1. The private dummy field satisfies the structure rule.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const Strasse As String = "BEZ"
        Public Const HAUSNR As String = "HAUSNR"
        Public Const ORTSTEIL As String = "ORTSTEIL"
        Public Const KOORDX As String = "KOORD1"
        Public Const KOORDY As String = "KOORD2"
        Public Const KOORDN As String = "KOORDN"
        Public Const KOORDE As String = "KOORDE"
        Public Const ZONE As String = "ZONE1"
        Public Const OBJEKTART As String = "ART"
        Public Const Grundwasserzone As String = "GRUWAZO"
        Public Const STATUS As String = "STATUS"
        Public Const Fläche As String = "M2"
        Public Const ORT As String = "ORT"
        Public Const ALTLAST As String = "ALTLAST"
        Public Const NEBESITZER As String = "NEBESITZER"
        Public Const KATASTERWERT As String = "KATASTERWERT"
        Public Const GESTPLAN As String = "GESTPLAN"
        Public Const PARZNR As String = "PARZNR"
        Public Const GBKREISNR As String = "GBKREISNR"
        Public Const EGRID As String = "EGRID"
        Public Const NOTIZ As String = "NOTIZ"
        Public Const INFO1 As String = "INFO1"
        Public Const INFO2 As String = "INFO2"
        Public Const INFO3 As String = "INFO3"
        Public Const ZUORDNUNG As String = "ZUORDNUNG"
        Public Const BAURECHTE As String = "BAURECHTE"
        Public Const STANDORT As String = "STANDORT"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure
End Class
End Namespace
