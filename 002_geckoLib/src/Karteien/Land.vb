' Reads and maintains country rows in the v_land table through DataLayer, building each SQL
' statement as text from the column-name constants in DefTbl and the shared provider field pt. The
' single-value lookups go through one private GetValue query, which selects one column by alpha
' code or by numeric ID. The read queries skip rows whose LC column is 'J'. RenameAlphaCode writes
' a new code into v_land and then into the country columns of Adresse, AdrKontakt and v_plz, and
' Delete refuses while Adresse still holds the code. The nested Item class saves one row by ID,
' Import holds helpers for import runs, and Upgrade converts stored two-letter codes to
' three-letter codes through two parallel fixed arrays.
Imports gecko.runtime

Namespace Karteien
''' <summary>
''' All members at this level are Shared, so Land is used without an instance and every database
''' method takes the connection string as a parameter.
''' </summary>
Public Class Land
    Structure DefTbl
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance field or event, and
        ''' constants do not count, so this field lets DefTbl compile as a holder for the column
        ''' names.
        ''' </summary>
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const ALPHA_CODE As String = "ALPHA_CODE"
        Public Const UMSYSTEM_CODE As String = "UMSYSTEM_CODE"
        Public Const GULTIGVON As String = "GULTIGVON"
        Public Const GULTIGBIS As String = "GULTIGBIS"
        ''' <summary>
        ''' The constant is named CODE_ISO but holds the column name CODE, which is the column
        ''' Upgrade creates and which GetLandIdForIsoCode, Import.ToQueryTable and Import.Update1
        ''' query.
        ''' </summary>
        Public Const CODE_ISO As String = "CODE"
    End Structure

#Region " CODE "

    ''' <summary>
    ''' Private, but the nested Import and Upgrade classes use it directly, because nested types can
    ''' reach the private members of the type that contains them.
    ''' </summary>
    Private Const cTableName As String = "v_land"
    ''' <summary>
    ''' Passed as the provider argument to every DataLayer call in this file, including those in the
    ''' nested classes.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, for example O'X
    ''' becomes O''X. Nothing is returned unchanged, and the &amp; operator then treats it as an
    ''' empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns a query containing: field1=ISO-Code, field2=Bezeichnung
    ''' </summary>
    Public Shared Function ToQueryTableUmsysteme(ByVal connectString As String) As System.Data.DataTable
        Dim sqlQuery As String
        Dim qTable As System.Data.DataTable

        ' The alpha code is aliased to ID and UMSYSTEM_CODE to OPTION1, so the returned table has
        ' the columns ID, BEZ and OPTION1. There is no ORDER BY, so the row order is whatever the
        ' database returns.
        sqlQuery = "SELECT " & DefTbl.ALPHA_CODE & " AS ID"
        sqlQuery &= ", " & DefTbl.BEZ
        sqlQuery &= ", " & DefTbl.UMSYSTEM_CODE & " AS OPTION1"
        sqlQuery &= " FROM " & cTableName
        ' In SQL, a row whose LC is NULL also fails LC<>'J', because the comparison with NULL is
        ' unknown. Such rows are left out along with the 'J' rows.
        sqlQuery &= " WHERE LC<>'J'"

        ' Rows whose code is a placeholder dash or is NULL are excluded, so every returned ID is a
        ' real code, although it may still be an empty string.
        sqlQuery &= " AND " & DefTbl.Alpha_Code & " NOT IN ('-', '--')"
        sqlQuery &= " AND " & DefTbl.Alpha_Code & " IS NOT NULL"
        qTable = DataLayer.GetData(sqlQuery, Nothing, connectString, Land.pt, "", Nothing)

        Return qTable
    End Function

    ''' <summary>
    ''' Builds a list of pairs with the alpha code as the key and BEZ as the value, in BEZ order. If
    ''' GetData gives Nothing, the result is an empty list, never Nothing.
    ''' </summary>
    Public Shared Function ToList(ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
        Dim sqlQuery As String
        Dim pdTable As DataTable
        Dim dataRows As DataRowCollection
        Dim dataRow As DataRow
        Dim mList As New List(Of KeyValuePair(Of String, String))
        Dim isoCode As String

        sqlQuery = "SELECT " & DefTbl.ALPHA_CODE
        sqlQuery &= ", " & DefTbl.BEZ
        sqlQuery &= " FROM " & cTableName
        sqlQuery &= " WHERE LC<>'J'"
        sqlQuery &= " AND " & DefTbl.Alpha_Code & " NOT IN ('-', '--')"
        sqlQuery &= " AND " & DefTbl.Alpha_Code & " IS NOT NULL"
        sqlQuery &= " ORDER BY " & DefTbl.BEZ

        pdTable = DataLayer.GetData(sqlQuery, Nothing, connectString, Land.pt, "", Nothing)

        If Not pdTable Is Nothing Then
            dataRows = pdTable.Rows()
            For Each dataRow In dataRows
                isoCode = CType(Format.ToString(dataRow(DefTbl.ALPHA_CODE)), String)
                ' The SQL filters let an empty-string code through, because '' is neither NULL nor
                ' a dash, so this check drops such rows. A List of pairs does not enforce unique
                ' keys, so two rows with the same code would both appear.
                If isoCode.Length = 0 Then Continue For
                mList.Add(New KeyValuePair(Of String, String)(isoCode, Format.ToString(dataRow(DefTbl.BEZ))))
            Next
        End If
        Return mList
    End Function

    ''' <summary>
    ''' Ist pLandID ein ISO Kürzel für einen Kanton z.B BL
    ''' </summary>
    Public Shared Function IsKantonskürzel(ByVal pLandID As String) As Boolean
        ' The 26 two-letter canton abbreviations, all uppercase. Several of them are also
        ' two-letter country codes in Upgrade.Landcode_ISO, namely AR, BE, FR, GE, GR, LU and SG.
        Dim mKantonskürzel() As String = {"AG", "AR", "AI", "BL", "BS", "BE", "FR", "GE", "GL", "GR", "JU", "LU", "NE",
                                        "NW", "OW", "SH",
                                        "SZ", "SO", "SG", "TI", "TG", "UR", "VD", "VS", "ZG", "ZH"}

        For i As Integer = 0 To mKantonskürzel.Length - 1
            ' Only the argument is uppercased, so bl matches BL. A Nothing argument makes ToUpper
            ' throw a NullReferenceException.
            If pLandID.ToUpper = mKantonskürzel(i) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Diese Funktion ist veraltet und kann entfern werden. Siehe Dokumentation in TFS. Id-00196
    ''' </summary>
    ''' <remarks>Das Land ist ein Stammdatum das immer in der SELF bearbeitet und geändert wird.
    ''' Die Software greift immer lesned auf diese Daten zu</remarks>
    <Obsolete("Nicht mehr verwenden. Muss entfernt werden.")> _
    Public Shared Function BezeichnungByIsoCode_ToRemove(ByVal isoCode As String, ByVal connectString As String) As String
        ' Runs the same GetValueByCode query for BEZ as BezeichnungByAlphaCode1.
        Return Land.GetValueByCode(isoCode, DefTbl.BEZ, connectString)
    End Function

    ''' <summary>
    ''' Returns the ID
    ''' </summary>
    Public Shared Function GetLandIdByAlphaCode(ByVal alphaCode As String, ByVal connectString As String) As Long
        Dim sqlSelect As String
        Dim row As String

        ' Comparing an Integer with Nothing compares it with 0, so an empty code returns -1
        ' without a database call. A Nothing argument throws when Length is read.
        If alphaCode.Length = Nothing Then Return -1

        sqlSelect = "SELECT " & DefTbl.ID & " FROM " & cTableName
        ' The code is escaped and quoted, and the match is exact on ALPHA_CODE. Flagged rows are
        ' excluded by the next clause.
        sqlSelect &= " WHERE " & DefTbl.ALPHA_CODE & "='" & EscapeSql(alphaCode) & "'"
        sqlSelect &= " And LC<>'J'"

        row = DataLayer.GetSingleStringValue(sqlSelect, Nothing, connectString, Land.pt, "", Nothing)


        ' -1 means no match or a non-numeric result. Only text that Validation.IsLong accepts is
        ' converted, so 42 returns 42, while an empty result returns -1.
        If row.Length <> Nothing Then
            If Validation.IsLong(row) Then
                Return CLng(row)
            End If
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Holt die Bezeichnung aus der Tabelle v_land anhand des Alpha Codes.
    ''' </summary>
    ''' <remarks>
    ''' pLandID ist ein Alpha Code und kein Iso Code</remarks>
    Public Shared Function BezeichnungByAlphaCode1(ByVal alphaCode As String, ByVal connectString As String) As String
        ' Returns BEZ for the alpha code through GetValueByCode, so rows with LC='J' are never
        ' found here.
        Return Land.GetValueByCode(alphaCode, DefTbl.BEZ, connectString)
    End Function

    Public Shared Function AlphaCode(ByVal landID As Long, ByVal connectString As String) As String
        ' Looks up the alpha code by numeric ID. Delete relies on this: an empty result makes
        ' Delete stop before touching the database.
        Return Land.GetValueById(landID, DefTbl.ALPHA_CODE, connectString)
    End Function

    ''' <summary>
    ''' Returns one value from: v_land
    ''' </summary>
    Private Shared Function GetValueById(ByVal pLandID As Long, ByVal colName As String, ByVal connectString As String) As String
        ' The Long is turned into text and later placed in the SQL without quotes, so it compares
        ' numerically against the ID column.
        Return Land.GetValue(pLandID.ToString, False, colName, connectString)
    End Function

    ''' <summary>
    ''' Returns one value from: v_land
    ''' </summary>
    Private Shared Function GetValueByCode(ByVal alphaCode As String, ByVal colName As String, ByVal connectString As String) As String
        ' The True flag tells GetValue to compare the key as an escaped, quoted string against
        ' ALPHA_CODE.
        Return Land.GetValue(alphaCode, True, colName, connectString)
    End Function

    ''' <summary>
    ''' colName is placed into the SELECT as given, so callers pass DefTbl constants. For example,
    ''' GetValue("DEU", True, "BEZ", cs) sends SELECT BEZ FROM v_land WHERE ALPHA_CODE='DEU' And
    ''' LC&lt;&gt;'J'.
    ''' </summary>
    Private Shared Function GetValue(ByVal key As String, ByVal keyIsAlphaCode As Boolean, ByVal colName As String, _
                    ByVal connectString As String) As String
        Dim sqlSelect As String
        Dim returnValue As String

        sqlSelect = "SELECT " & colName & " FROM " & cTableName
        If keyIsAlphaCode = True Then
            sqlSelect &= " WHERE " & DefTbl.Alpha_Code & "='" & EscapeSql(CStr(key)) & "'"
        Else
            ' This branch is reached only from GetValueById, whose key is the text of a Long, so
            ' the key is compared as a number without quotes.
            sqlSelect &= " WHERE " & Land.DefTbl.ID & "=" & key
        End If
        sqlSelect &= " And LC<>'J'"

        returnValue = DataLayer.GetSingleStringValue(sqlSelect, Nothing, connectString, Land.pt, "", Nothing)

        Return returnValue
    End Function

    ''' <summary>
    ''' Selects LC for any unflagged row with the given code. The content of LC is not used; only
    ''' whether any text comes back decides the result. Rows flagged LC='J' do not count, so a
    ''' flagged row holding the code still yields True.
    ''' </summary>
    Public Shared Function AlphaCodeIsUnique(ByVal alphaCode As String, ByVal connectString As String) As Boolean
        Dim sqlSelect As String
        Dim icUnique As String

        sqlSelect = "SELECT LC From " & cTableName
        sqlSelect &= " WHERE " & DefTbl.Alpha_Code & "='" & EscapeSql(alphaCode) & "'"
        sqlSelect &= " AND LC<>'J'"

        icUnique = DataLayer.GetSingleStringValue(sqlSelect, Nothing, connectString, Land.pt, "", Nothing)

        ' An empty result means no unflagged row was found, so the code counts as free.
        If icUnique.Length = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The ID arrives as text. Text that does not parse as a Long, for example abc, is reported as
    ''' unique without any query.
    ''' </summary>
    Public Shared Function LandIdIsUnique(ByVal landId As String, ByVal connectString As String) As Boolean
        Dim sqlSelect As String
        Dim icUnique As String
        Dim landIdValue As Long

        If Long.TryParse(landId, landIdValue) = False Then Return True

        sqlSelect = "SELECT LC From " & cTableName
        ' The parsed Long, not the raw text, is placed in the SQL, so only its digits and an
        ' optional minus sign reach the statement. The literal ID here is the same column as
        ' DefTbl.ID.
        sqlSelect &= " WHERE ID=" & landIdValue.ToString
        sqlSelect &= " And LC<>'J'"

        icUnique = DataLayer.GetSingleStringValue(sqlSelect, Nothing, connectString, Land.pt, "", Nothing)

        If icUnique.Length = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns two strings: index 0 is a user message and index 1 is the database error detail.
    ''' Both stay empty on success. The steps run in a fixed order (checks, then v_land, Adresse,
    ''' AdrKontakt, v_plz), and the method returns at the first failure without undoing the steps
    ''' already run.
    ''' </summary>
    Public Shared Function RenameAlphaCode(ByVal alphaCode_New As String, ByVal alphaCode_Old As String, _
                                                    ByVal connectString As String) As String()
        Dim sqlUpdate As String
        Dim sqlResult As DataLayer.DbOperationResult
        ' Dim result(1) gives an upper bound of 1, so the array has two elements, indexes 0 and 1.
        Dim result(1) As String
        ' Tabelle
        Dim tblName As String
        Dim cols() As String
        Dim i As Integer
        Dim tblname_ZivilstandsCode As String
        Dim tblName_AdrKontakt As String

        result(0) = ""
        result(1) = ""

        ' Length = Nothing is a test for length 0. A Nothing argument would throw here instead.
        If alphaCode_Old.Length = Nothing Then
            result(0) = "ID ALT nicht definiert"
            Return result
        End If

        If alphaCode_New.Length = Nothing Then
            result(0) = "ID NEU nicht definiert"
            Return result
        End If

        ' The uniqueness test ignores rows flagged LC='J', so such a row holding the new code does
        ' not block the rename.
        If Land.AlphaCodeIsUnique(alphaCode_New, connectString) = False Then
            result(0) = "Land " & alphaCode_New & " ist schon vorhanden."
            Return result
        End If

        ' *** UPDATE v_land
        sqlUpdate = "UPDATE " & cTableName
        sqlUpdate &= " SET " & DefTbl.Alpha_Code & "='" & EscapeSql(alphaCode_New) & "'"
        ' This UPDATE has no LC filter, unlike the read queries, so flagged rows with the old code
        ' are renamed as well.
        sqlUpdate &= " WHERE " & DefTbl.Alpha_Code & "='" & EscapeSql(alphaCode_Old) & "'"

        sqlResult = DataLayer.ExecuteSqlCommand(sqlUpdate, connectString, Land.pt)
        If sqlResult.ErrorMessage.Length <> 0 Then
            result(0) = "Rename: ISO CODE konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
            result(1) = sqlResult.ErrorMessage
            Return result
        End If

        ' *** Adresse
        If DataLayer.DbTableExists("Adresse", connectString, Land.pt, "LC") Then
            tblName = "Adresse"

            ' The same four Adresse columns are checked by HasReferenzItems and rewritten by
            ' Upgrade.ChangeIsoColumnToAlphaCode1.
            cols = {"LAND", "NATION", "ZUZUG_GEM_GEMEINDE_LAND", "ZUZUG_KANT_KANTON"}

            For i = 0 To cols.Length - 1
                sqlUpdate = "UPDATE " & tblName
                sqlUpdate &= " SET " & cols(i) & "='" & EscapeSql(alphaCode_New) & "'"
                ' One UPDATE per column, each touching only rows whose value in that column equals
                ' the old code. For example, renaming XS to SCG turns LAND='XS' into LAND='SCG'
                ' and leaves other columns of the same row alone unless they also hold XS.
                sqlUpdate &= " WHERE " & cols(i) & "='" & EscapeSql(alphaCode_Old) & "'"

                sqlResult = DataLayer.ExecuteSqlCommand(sqlUpdate, connectString, Land.pt)

                If sqlResult.ErrorMessage.Length <> 0 Then
                    result(0) = "Rename: " & cols(i) & " konnte in der Tabelle " & tblName & " nicht aktualisiert werden."
                    result(1) = sqlResult.ErrorMessage
                    Return result
                End If
            Next
        End If

        ' *** AdrKontakt
        If DataLayer.DbTableExists("AdrKontakt", connectString, Land.pt, "LC") Then
            tblName_AdrKontakt = "AdrKontakt"
            sqlUpdate = "UPDATE " & tblName_AdrKontakt
            ' AdrKontakt has a single country column, LAND, rewritten the same way.
            sqlUpdate &= " SET LAND='" & EscapeSql(alphaCode_New) & "'"
            sqlUpdate &= " WHERE LAND='" & EscapeSql(alphaCode_Old) & "'"

            sqlResult = DataLayer.ExecuteSqlCommand(sqlUpdate, connectString, Land.pt)
            If sqlResult.ErrorMessage.Length <> 0 Then
                result(0) = "Rename: LAND konnte in der Tabelle " & tblName_AdrKontakt & " nicht aktualisiert werden."
                result(1) = sqlResult.ErrorMessage
                Return result
            End If
        End If

        ' *** v_plz
        If DataLayer.DbTableExists("v_plz", connectString, Land.pt, "LC") Then
            tblname_ZivilstandsCode = "v_plz"
            sqlUpdate = "UPDATE " & tblname_ZivilstandsCode
            ' v_plz is rewritten in the same way, matching only rows whose LAND equals the old
            ' code.
            sqlUpdate &= " SET LAND='" & EscapeSql(alphaCode_New) & "'"
            sqlUpdate &= " WHERE LAND='" & EscapeSql(alphaCode_Old) & "'"

            sqlResult = DataLayer.ExecuteSqlCommand(sqlUpdate, connectString, Land.pt)
            If sqlResult.ErrorMessage.Length <> 0 Then
                result(0) = "Rename: LAND konnte in der Tabelle " & tblname_ZivilstandsCode & " nicht aktualisiert werden."
                result(1) = sqlResult.ErrorMessage
                Return result
            End If
        End If

        ' Reaching this line means every step reported no error, so both elements are still empty.
        Return result
    End Function

    ' Löscht einen Eintrag in der Tabelle LAND anhand der ID
    Public Shared Function Delete(ByVal landId As Long, ByVal connectString As String) As String()
        ' Works in three steps: find the alpha code for the ID, refuse while references exist,
        ' then delete. It returns the same two-element message array as RenameAlphaCode.
        Dim landAlphaCode As String
        Dim result(1) As String
        Dim sql As String
        Dim sqlResult As DataLayer.DbOperationResult

        result(0) = ""
        result(1) = ""

        landAlphaCode = Land.AlphaCode(landId, connectString)

        ' AlphaCode only finds rows without LC='J', so an unknown ID and a flagged row both end
        ' here.
        If landAlphaCode.Length = 0 Then
            result(0) = "Alpha Code für Land " & landId.ToString & " nicht gefunden. Vorgang abgebrochen."
            Return result
        End If

        ' References are looked up only in the four Adresse columns, using the alpha code rather
        ' than the numeric ID. AdrKontakt and v_plz are not consulted before deleting.
        If Land.HasReferenzItems(landAlphaCode, connectString) = True Then
            result(0) = "Bei Eintrag " & landId.ToString & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Return result
        End If

        sql = "DELETE FROM " & Land.cTableName
        ' The DELETE matches on ID alone, with no LC filter.
        sql &= " WHERE " & Land.DefTbl.ID & "=" & landId.ToString
        sqlResult = DataLayer.ExecuteSqlCommand(sql, connectString, Land.pt)

        If sqlResult.ErrorMessage.Length <> 0 Then
            result(0) = landId.ToString & " konnte in der Datenbank nicht gelöscht werden."
            result(1) = sqlResult.ErrorMessage
        End If
        Return result
    End Function
    ''' <summary> Wird in Land.Delete verwendet</summary>
    Private Shared Function HasReferenzItems(ByVal alphaCode As String, ByVal connectString As String) As Boolean
        ' Checks each of the four Adresse columns in turn and returns True at the first one for
        ' which RowIsAdded reports a row holding the alpha code.
        Dim tblName As String
        Dim cols() As String
        Dim checkCols() As String
        ' The value array stays the same for every column. Only checkCols changes per pass, giving
        ' RowIsAdded one column and one value each time.
        Dim comp() As String = New String() {alphaCode}
        Dim i As Integer

        cols = {"LAND", "NATION", "ZUZUG_GEM_GEMEINDE_LAND", "ZUZUG_KANT_KANTON"}
        For i = 0 To cols.Length - 1
            checkCols = {cols(i)}
            tblName = "Adresse"
            If DataLayer.RowIsAdded(tblName, checkCols, comp, connectString, Land.pt, False) Then
                Return True
            End If
        Next
        Return False

    End Function

#End Region

#Region " CLASS ITEM "

    ''' <summary>
    ''' A plain data holder for one v_land row. The defaults are 0 and empty strings, and Land_ID
    ''' must be set to a positive value before Save is called.
    ''' </summary>
    Public Class Item
        Public Land_ID As Long = 0
        Public Land_Name As String = ""
        Public Land_AlphaCode As String = ""
        Public Land_IsoCode As String = ""
        Public Land_UmsystemCode As String = ""
        Public Land_GültigVon As String = ""
        Public Land_GültigBis As String = ""

        ''' <returns>Falls die Aktion nicht fehlerfrei ausgeführt werden konnte
        ''' wird eine entsprechende Meldung angegeben.</returns>
        Public Function Save(ByVal benutzerLogin As String, ByVal connectString As String) As String
            ' Updates the row whose ID equals Land_ID and returns the DataLayer error text.
            ' Callers in this file treat any non-empty text as a failure.
            Dim xColumns() As String
            Dim xData() As String
            Dim colBezeichnung() As String
            Dim colData() As String
            Dim sqlResult As DataLayer.DbOperationResult

            ' Catches the default ID of 0 and any negative ID before any database access.
            If Land_ID < 1 Then
                Return "ID nicht definiert."
            End If

            xColumns = New String() {DefTbl.ID}
            xData = New String() {Land_ID.ToString}

            ' Column names and values are parallel arrays and must stay in the same order.
            ' Land_IsoCode and LC are not written by Save.
            colBezeichnung = New String() {DefTbl.BEZ, _
                                          DefTbl.Alpha_Code, _
                                          DefTbl.UMSYSTEM_CODE, _
                                          DefTbl.GULTIGVON, _
                                          DefTbl.GULTIGBIS}
            colData = New String() {Land_Name, _
                                       Land_AlphaCode.ToUpper, _
                                       Land_UmsystemCode, _
                                       Land_GültigVon, _
                                       Land_GültigBis}

            sqlResult = DataLayer.UpdateRow(cTableName, xColumns, xData, colBezeichnung, colData, benutzerLogin, connectString, Land.pt, False, False)

            Return sqlResult.ErrorMessage
        End Function

    End Class

#End Region

#Region " Class Import "

    ''' <summary>
    ''' Funktionen, die in einem Import verwendet werden
    ''' </summary>
    ''' <remarks>Kann die Datei nicht komprimiert werden, ist die Bezeichnung zu lang.
    '''  IstTabelleLandIsExisting() =  gleich Länge wie den Funktionsnamen.
    ''' </remarks>
    Public Class Import
        ''' <summary>
        ''' Inside Import, the bare name DefTbl refers to this structure and hides the outer one.
        ''' That is why the methods below write Land.DefTbl to reach the v_land column names.
        ''' </summary>
        Structure DefTbl
            Private Dummy As String
            Public Const LAND_ID As String = "LAND_ID"
            Public Const ALPHA_CODE As String = "ALPHA_CODE"
            Public Const B_AKTIV As String = "B_AKTIV"
            Public Const BEZEICHNUNG As String = "BEZEICHNUNG"
        End Structure


        ''' <summary>
        ''' Returns flag indicating whether or not Land is existing
        ''' </summary>
        Public Shared Function TabelleLandIsExisting(ByVal connectString As String) As Boolean
            ' The same existence test that RenameAlphaCode and the Upgrade steps use, applied to
            ' v_land itself.
            Return DataLayer.DbTableExists(cTableName, connectString, Land.pt, "LC")
        End Function

        Public Shared Function TabelleLandIstMigriert(ByVal connectString As String) As Boolean
            ' Reports whether v_land.ID has a type that DbFieldTypeIsZahl accepts.
            ' MoveCodeFromTableInternCodeToLand uses it as a gate, so it does nothing before this
            ' returns True.
            Return DataLayer.DbFieldTypeIsZahl(cTableName, Land.DefTbl.ID, connectString, Land.pt)
        End Function

        ''' <summary>
        ''' Returns a query containing: field1=ID, field2=CODE
        ''' </summary>
        Public Shared Function ToQueryTable(ByVal connectString As String) As System.Data.DataTable
            Dim sqlBuilder As String
            Dim queryTable As System.Data.DataTable

            ' Produces exactly the two columns, ID and CODE, that the filter in Update1 uses on
            ' its currentCountries table. Flagged rows are left out.
            sqlBuilder = "SELECT " & Land.DefTbl.ID
            sqlBuilder &= ", " & Land.DefTbl.CODE_ISO
            sqlBuilder &= " FROM " & cTableName
            sqlBuilder &= " WHERE LC<>'J'"

            queryTable = DataLayer.GetData(sqlBuilder, Nothing, connectString, Land.pt, "", Nothing)

            Return queryTable
        End Function

        ''' <summary>
        ''' Writes the item's name and uppercased alpha code into v_land and returns the DataLayer
        ''' error text. By default the row is found by ID, but it is found by CODE instead when
        ''' currentCountries holds that code with no ID yet.
        ''' </summary>
        Public Shared Function Update1(ByVal item As Land.Item, _
                                      ByVal currentCountries As DataTable, _
                                      ByVal userLogin As String, _
                                      ByVal connectString As String) As String
            Dim xColumns() As String
            Dim xData() As String
            Dim colBezeichnung() As String
            Dim colData() As String
            Dim x As DataLayer.DbOperationResult
            Dim u As String
            Dim rowCode As DataRow()

            xColumns = New String() {Land.DefTbl.ID}
            xData = New String() {item.Land_ID.ToString}

            colBezeichnung = New String() {Land.DefTbl.BEZ, Land.DefTbl.Alpha_Code}
            colData = New String() {item.Land_Name, item.Land_AlphaCode.ToUpper}

            ' Prüfen ob der Landcode schon in der alten Tabelle ist.
            If currentCountries Is Nothing = False And item.Land_IsoCode.Length <> Nothing Then
                ' Es wird geprüft ob die Id des Landes in der alten Codetabelle vorhanden ist aber
                ' noch keine ID eingetragen ist
                u = "CODE='" & EscapeSql(item.Land_IsoCode) & "'"
                ' This is a DataTable.Select filter, run in memory, not SQL sent to the database,
                ' and IS NULL matches DBNull cells. For example, an item with Land_IsoCode DE
                ' matches a row with CODE='DE' and an empty ID.
                u &= " AND ID IS NULL"
                rowCode = currentCountries.Select(u)

                ' Any match, even more than one, switches the key from ID to CODE.
                If rowCode.Length <> Nothing Then
                    'Das selbe Land existiert schon in der SELF. Nun wird geprüft ob das Land auch in der Codetabelle von Word vorhanden ist.
                    ' Der Code ISO wird gesucht und abgeglichen
                    xColumns(0) = Land.DefTbl.CODE_ISO
                    ' ID is not among the updated columns, so in this case the matched row keeps
                    ' its empty ID while its name and alpha code are updated.
                    xData(0) = item.Land_IsoCode

                End If
            End If
            ' Both branches send the same column and value arrays; only the key column and key
            ' value differ.
            x = DataLayer.UpdateRow(cTableName, xColumns, xData, colBezeichnung, colData, userLogin, connectString, Land.pt, False, False)
            Return x.ErrorMessage
        End Function


    End Class

#End Region

#Region " Class Upgrade "

    ''' <summary>
    ''' Holds the one-time conversion steps. ChangeIsoColumnToAlphaCode1 recreates ID as an Int32
    ''' column, which is the kind of change that opens the TabelleLandIstMigriert gate used by
    ''' MoveCodeFromTableInternCodeToLand.
    ''' </summary>
    Public Class Upgrade

        ''' <summary>
        ''' Returns an empty string when the work is done or when v_land does not exist; otherwise
        ''' it returns the first error text.
        ''' </summary>
        Public Shared Function ChangeIsoColumnToAlphaCode1(ByVal connectString As String) As String
            Dim msg As String
            Dim sqlResult As DataLayer.DbOperationResult
            Dim sqlUpdate As String

            If DataLayer.DbTableExists(cTableName, connectString, Land.pt, "LC") = False Then Return ""

            ' Da einige Bezeichnungen von Spalten geändert werden muss von der Migration zuerst eine Sichrung
            ' durchgeführt werden. Anschliessend kann die Migration in einer neuen oder geänderten BDE 
            ' die Tabelle der so wie Sie definiert ist erstellen und befüllen
            If DataLayer.DbFieldExists(cTableName, "CODE", connectString, Land.pt) = False Then
                ' The block runs only while CODE is missing, which marks a table that has not been
                ' converted yet. Once CODE exists, later calls skip straight to the address
                ' conversion below.
                msg = ""
                If DataLayer.DbFieldExists(cTableName, "CODE", connectString, Land.pt) = False Then
                    ' CODE is created as a text column of length 5.
                    msg = DataLayer.DbFieldAdd(cTableName, "CODE", DataLayer.FieldType.Text, 5, connectString, Land.pt)
                    If msg.Length <> Nothing Then Return "Tabelle v_land: Feld CODE konnte nicht erstellt werden."
                End If

                ' Update
                sqlUpdate = "UPDATE " & cTableName
                ' Copies every row's current ID into CODE. This must happen before ID is dropped,
                ' or the old values are lost.
                sqlUpdate &= " SET CODE=ID"
                sqlResult = DataLayer.ExecuteSqlCommand(sqlUpdate, connectString, Land.pt)
                If sqlResult.ErrorMessage.Length <> Nothing Then Return sqlResult.ErrorMessage

                ' Spalte löschen
                msg = DataLayer.DbFieldDelete(cTableName, "ID", connectString, Land.pt)
                ' An error text from DbFieldDelete is passed back unchanged, while a failed
                ' DbFieldAdd is reported with a fixed message.
                If msg.Length <> Nothing Then Return msg

                ' Spalte erstellen
                msg = DataLayer.DbFieldAdd(cTableName, "ID", DataLayer.FieldType.Int32, 0, connectString, Land.pt)
                ' The recreated ID column is Int32 and is not filled by this method, so the old
                ' values now survive only in CODE.
                If msg.Length <> Nothing Then Return "Tabelle v_land: Feld ID konnte nicht erstellt werden."

            End If

            Dim legResult As DataLayer.DbOperationResult
            Dim countryCodeAlpha() As String
            Dim countryCodeIso() As String

            countryCodeIso = Landcode_ISO()
            ' The two arrays are paired by index: Landcode_ISO()(i) is replaced by
            ' Landcode_Alpha()(i). For example, index 0 turns CH into CHE, and the Kosovo entries
            ' turn XS into SCG and XK into RKS.
            countryCodeAlpha = Landcode_Alpha()
            ' *** Adresse.LAND ***
            ' *** Adresse.NATION ***
            ' *** Adresse.ZUZUG_GEM_GEMEINDE_LAND ***
            ' *** Adresse.ZUZUG_KANT_KANTON ***
            Dim i, col As Integer
            Dim tblName As String
            Dim cols() As String
            Dim strSQL As String

            cols = {"LAND", "NATION", "ZUZUG_GEM_GEMEINDE_LAND", "ZUZUG_KANT_KANTON"}
            ' This part is not guarded by the CODE check above, so it runs on every call. It
            ' issues up to 93 × 6 = 558 UPDATE statements. Each statement only matches the old
            ' two-letter value, so a second run changes only rows that hold a two-letter code
            ' again. The values come from the fixed arrays and are not escaped.
            For col = 0 To countryCodeIso.Length - 1
                ' col walks the 93 country pairs and i walks the four Adresse columns, so each
                ' country is converted in every column before the next country starts.
                strSQL = ""
                tblName = ""
                For i = 0 To cols.Length - 1
                    ' For AR, BE, FR, GE, GR, LU and SG, which are also in the canton list,
                    ' ZUZUG_KANT_KANTON is left alone, so a canton value there such as FR keeps
                    ' its two letters.
                    If cols(i) = "ZUZUG_KANT_KANTON" AndAlso Land.IsKantonskürzel(countryCodeIso(col)) Then Continue For
                    strSQL = "UPDATE Adresse"
                    ' For example, index 23 produces UPDATE Adresse SET LAND='DEU' WHERE
                    ' LAND='DE'.
                    strSQL &= " SET " & cols(i) & "='" & countryCodeAlpha(col) & "'"
                    strSQL &= " WHERE " & cols(i) & "='" & countryCodeIso(col) & "'"
                    sqlResult = DataLayer.ExecuteSqlCommand(strSQL, connectString, Land.pt)
                    ' Returns at the first failing statement. Countries already processed stay
                    ' converted, and later countries keep their two-letter codes until the method
                    ' runs again.
                    If sqlResult.ErrorMessage.Length <> Nothing Then Return sqlResult.ErrorMessage
                Next

                ' *** AdrKontakt.Land ***
                strSQL = "UPDATE AdrKontakt"
                ' Unlike RenameAlphaCode, the AdrKontakt and v_plz UPDATEs run without a
                ' DbTableExists check.
                strSQL &= " SET LAND='" & countryCodeAlpha(col) & "'"
                strSQL &= " WHERE LAND='" & countryCodeIso(col) & "'"
                legResult = DataLayer.ExecuteSqlCommand(strSQL, connectString, Land.pt)
                If legResult.ErrorMessage.Length <> Nothing Then Return legResult.ErrorMessage

                ' *** v_plz.Land ***
                strSQL = "UPDATE v_plz"
                strSQL &= " SET LAND='" & countryCodeAlpha(col) & "'"
                strSQL &= " WHERE LAND='" & countryCodeIso(col) & "'"
                legResult = DataLayer.ExecuteSqlCommand(strSQL, connectString, Land.pt)
                If legResult.ErrorMessage.Length <> Nothing Then Return legResult.ErrorMessage
            Next
            ' An empty string signals that all statements reported no error.
            Return ""

        End Function

        ''' <summary>
        ''' What: Verschiebt die GESO Codes aus der Tabelle InternCode nach SELF in die Tabelle v_land
        ''' Where: Karteien/Land Upgrade 
        ''' When: Beim ersten Programmstart 
        ''' Why: Siehe Dokument für Upgrade Tasks
        ''' </summary>
        ''' <remarks> Tabelle InternCode: 
        '''           Tabelle MyInternCode: Tempotär verschieben und Update in MyInternCode prüfen. Spalte Tln_country_code reicht 
        '''           für die Suche. Alle Daten in MyInternCode löschen oder z.B. vor 01.10.2018 erstellt.</remarks>
        Public Shared Function MoveCodeFromTableInternCodeToLand(ByVal connectString As String) As String
            ' Reads the LANDCD group through InternCode.GetCodes and, for each row, puts OPTION1
            ' into UMSYSTEM_CODE of the v_land row whose CODE equals that row's ID. Afterwards it
            ' deletes the LANDCD rows from MyInternCode. It needs the migrated table, so it
            ' returns an empty string at once while either gate fails.
            Dim tb As DataTable
            Dim row As DataRow
            Dim geso_id As String
            Dim legResult As gecko.runtime.DataLayer.DbOperationResult
            Dim selectKeys() As String
            Dim selectData() As String
            Dim updColName() As String
            Dim updColVal() As String
            Dim landId As Long
            Dim msg As String

            If Land.Import.TabelleLandIsExisting(connectString) = False Then Return ""

            If Land.Import.TabelleLandIstMigriert(connectString) = False Then Return ""

            tb = InternCode.GetCodes("LANDCD", connectString)
            ' When GetCodes returns Nothing, nothing is updated, MyInternCode is not cleared, and
            ' an empty string is returned.
            If tb Is Nothing = False Then
                ' An empty group returns early, so the DELETE below runs only when at least one
                ' row was read.
                If tb.Rows.Count = Nothing Then Return ""

                For Each row In tb.Rows()
                    Dim geso_isoCode As String
                    Dim legItem1 As New Land.Item

                    ' *** Access ***
                    '    Id muss als Zahl zurückgegeben werden, weil im Datenfeld SELF.LAND.CODE 
                    '    ein Key für die t_Tln.Tln_country_code ist
                    geso_id = CStr(Format.ToString(row(InternCode.DefTbl.ID)))
                    geso_isoCode = CStr(Format.ToString(row(InternCode.DefTbl.OPTION1)))
                    ' Rows without an OPTION1 value are skipped silently and produce no update.
                    If geso_isoCode.Length = Nothing Then Continue For

                    ' SELF.Land.ID, 
                    ' geso_id wird mit vorherigem setzen von ID mit Update auf ISO auf neue Länder umgesetzt. 
                    landId = GetLandIdForIsoCode(geso_id, connectString)
                    ' -1 covers a code missing from Landcode_ISO and a code with no unflagged
                    ' v_land row. Both are skipped without a message.
                    If landId = -1 Then Continue For

                    selectKeys = {DefTbl.ID}
                    selectData = {landId.ToString}

                    updColName = {DefTbl.UMSYSTEM_CODE}
                    updColVal = {geso_isoCode}
                    ' The literal UPDATE is passed in the position where Item.Save passes the user
                    ' login.
                    legResult = DataLayer.UpdateRow(cTableName, selectKeys, selectData, updColName, updColVal, "UPDATE", connectString, Land.pt, False, False)
                    If legResult.ErrorMessage.Length <> Nothing Then
                        Return legResult.ErrorMessage
                    End If
                Next
                ' Runs only after every row was processed without a DataLayer error. Rows that
                ' were skipped above are deleted as well.
                msg = "DELETE FROM MyInternCode"
                msg &= " WHERE GRUPPE='LANDCD'"
                legResult = DataLayer.ExecuteSqlCommand(msg, connectString, Land.pt)
                If legResult.ErrorMessage.Length <> Nothing Then Return legResult.ErrorMessage

            End If
            Return ""

        End Function

        ''' <summary>
        ''' The two-letter code must first be known to GetAlphaCode, although the three-letter
        ''' result only serves as that check and is not used in the query.
        ''' </summary>
        Private Shared Function GetLandIdForIsoCode(ByVal isoCode As String, ByVal connectString As String) As Long
            Dim sqlSelect As String
            Dim row As String
            Dim alphaCode As String

            ' An empty code returns -1 before any lookup. A Nothing code would throw when Length
            ' is read.
            If isoCode.Length = Nothing Then Return -1

            ' Umwandeln und prüfen ob der Code gültig ist
            alphaCode = GetAlphaCode(isoCode)
            ' A code that is missing from Landcode_ISO is rejected before the database is queried.
            If alphaCode.Length = Nothing Then
                ' Falls er leer ist bedeutet dies, dass die Landesliste erweitert werden muss. Der Iso Code
                ' kann dann an die Liste angehängt werden
                Return -1
            End If

            sqlSelect = "SELECT " & DefTbl.ID & " FROM " & cTableName
            ' The two-letter value is matched against the CODE column, not ALPHA_CODE. Rows with
            ' LC='J' are not found.
            sqlSelect &= " WHERE " & DefTbl.CODE_ISO & "='" & EscapeSql(isoCode) & "'"
            sqlSelect &= " AND LC<>'J'"

            row = DataLayer.GetSingleStringValue(sqlSelect, Nothing, connectString, Land.pt, "", Nothing)
            ' Only non-empty text that Validation.IsLong accepts becomes the ID. Anything else
            ' falls through to -1.
            If row.Length <> Nothing Then
                If Validation.IsLong(row) Then
                    Return CType(row, Long)
                End If
            End If
            ' Falls der Index Null ist, dann wurde kein Element gefunden
            Return -1
        End Function


        ''' <summary>
        ''' Builds a new array on each call. Its order is the only link to Landcode_Alpha, and both
        ''' arrays hold 93 entries, so inserting or removing an entry here needs the same change at
        ''' the same position there.
        ''' </summary>
        Public Shared Function Landcode_ISO() As String()
            Dim item1() As String = New String() {"CH", _
                                                 "AF", _
                                                 "EG", _
                                                 "AL", _
                                                 "DZ", _
                                                 "AO", _
                                                 "AR", _
                                                 "AM", _
                                                 "ET", _
                                                 "AU", _
                                                 "BD", _
                                                 "BE", _
                                                 "BO", _
                                                 "BA", _
                                                 "BW", _
                                                 "BR", _
                                                 "BG", _
                                                 "BF", _
                                                 "BI", _
                                                 "CL", _
                                                 "CN", _
                                                 "CR", _
                                                 "DK", _
                                                 "DE", _
                                                 "DO", _
                                                 "EC", _
                                                 "SV", _
                                                 "ER", _
                                                 "EE", _
                                                 "FI", _
                                                 "FR", _
                                                 "GE", _
                                                 "GR", _
                                                 "GB", _
                                                 "HK", _
                                                 "IN", _
                                                 "IQ", _
                                                 "IE", _
                                                 "IL", _
                                                 "IT", _
                                                 "JP", _
                                                 "CA", _
                                                 "KZ", _
                                                 "CO", _
                                                 "XK", _
                                                 "HR", _
                                                 "CU", _
                                                 "LV", _
                                                 "LI", _
                                                 "LT", _
                                                 "LU", _
                                                 "MY", _
                                                 "MA", _
                                                 "MX", _
                                                 "ME", _
                                                 "NZ", _
                                                 "NL", _
                                                 "NO", _
                                                 "AT", _
                                                 "PY", _
                                                 "PE", _
                                                 "PL", _
                                                 "PT", _
                                                 "RO", _
                                                 "RU", _
                                                 "SA", _
                                                 "SE", _
                                                 "RS", _
                                                 "SG", _
                                                 "SK", _
                                                 "SI", _
                                                 "ES", _
                                                 "ZA", _
                                                 "TJ", _
                                                 "TW", _
                                                 "TH", _
                                                 "CZ", _
                                                 "TN", _
                                                 "TR", _
                                                 "UG", _
                                                 "UA", _
                                                 "HU", _
                                                 "UY", _
                                                 "UZ", _
                                                 "VA", _
                                                 "VE", _
                                                 "AE", _
                                                 "US", _
                                                 "VN", _
                                                 "CF", _
                                                 "CY", _
                                                 "XS", _
                                                 "AD"}

            ' In der ersten Version von SELF 2008 wurde das Kosovo mit XS abgespeichert. Seit einer späteren Version 2.8.4 wurde es geändert und  
            ' bekam den ofiziellen Code XK. Um die Ansicht des Berichts nicht zu zerstören, müssen also beide Codes vorhanden sein.
            Return item1
        End Function

        Public Shared Function Landcode_Alpha() As String()
            ' Each entry belongs to the two-letter code at the same index in Landcode_ISO, for
            ' example the CH at index 0 pairs with CHE, and the XS at index 91 pairs with SCG.
            Dim item1() As String = New String() {"CHE", _
                                                 "AFG", _
                                                 "EGY", _
                                                 "ALB", _
                                                 "DZA", _
                                                 "AGO", _
                                                 "ARG", _
                                                 "ARM", _
                                                 "ETH", _
                                                 "AUS", _
                                                 "BGD", _
                                                 "BEL", _
                                                 "BOL", _
                                                 "BIH", _
                                                 "BWA", _
                                                 "BRA", _
                                                 "BGR", _
                                                 "BFA", _
                                                 "BDI", _
                                                 "CHL", _
                                                 "CHN", _
                                                 "CRI", _
                                                 "DNK", _
                                                 "DEU", _
                                                 "DOM", _
                                                 "ECU", _
                                                 "SLV", _
                                                 "ERI", _
                                                 "EST", _
                                                 "FIN", _
                                                 "FRA", _
                                                 "GEO", _
                                                 "GRC", _
                                                 "GBR", _
                                                 "HKG", _
                                                 "IND", _
                                                 "IRQ", _
                                                 "IRL", _
                                                 "ISR", _
                                                 "ITA", _
                                                 "JPN", _
                                                 "CAN", _
                                                 "KAZ", _
                                                 "COL", _
                                                 "RKS", _
                                                 "HRV", _
                                                 "CUB", _
                                                 "LVA", _
                                                 "LIE", _
                                                 "LTU", _
                                                 "LUX", _
                                                 "MYS", _
                                                 "MAR", _
                                                 "MEX", _
                                                 "MNE", _
                                                 "NZL", _
                                                 "NLD", _
                                                 "NOR", _
                                                 "AUT", _
                                                 "PRY", _
                                                 "PER", _
                                                 "POL", _
                                                 "PRT", _
                                                 "ROM", _
                                                 "RUS", _
                                                 "SAU", _
                                                 "SWE", _
                                                 "SRB", _
                                                 "SGP", _
                                                 "SVK", _
                                                 "SVN", _
                                                 "ESP", _
                                                 "ZAF", _
                                                 "TJK", _
                                                 "TWN", _
                                                 "THA", _
                                                 "CZE", _
                                                 "TUN", _
                                                 "TUR", _
                                                 "UGA", _
                                                 "UKR", _
                                                 "HUN", _
                                                 "URY", _
                                                 "UZB", _
                                                 "VAT", _
                                                 "VEN", _
                                                 "ARE", _
                                                 "USA", _
                                                 "VNM", _
                                                 "CAF", _
                                                 "CYP", _
                                                 "SCG", _
                                                 "AND"}

            'In der ersten Version von SELF 2008 wurde das Kosovo mit XS abgespeichert. Seit einer späteren Version 2.8.4 wurde es geändert und  
            'bekam den ofiziellen Code XK. Um die Ansicht des Berichts nicht zu zerstören, müssen also beide Codes vorhanden sein.
            Return item1
        End Function


        ''' <summary>
        '''  Gibt für eine 2 stellige ISO  Länderabkürzung  die entsprechende 3 stellige zurück. Wird nur im Upgrade von 
        '''  V8 auf V9 verwendet. 
        ''' </summary>
        ''' <param name="isoCode">2 stellige ISO  Länderabkürzung </param>
        ''' <returns>3 stellige ISO Länderabkürzung</returns>
        ''' <remarks>SELF.E.SELF ist unterwegs. Siehe Dokumentation TFS ID-00073. Upgrade Task</remarks>
        Public Shared Function GetAlphaCode(ByVal isoCode As String) As String
            ' Finds the position of the two-letter code in Landcode_ISO and returns the entry at
            ' the same position in Landcode_Alpha, or an empty string when it is not found. For
            ' example, DE is at index 23 and yields DEU.
            Dim iso() As String
            Dim alpha() As String
            Dim listIso As New ArrayList
            Dim index As Integer

            iso = Landcode_ISO()
            alpha = Landcode_Alpha()
            listIso.AddRange(iso)

            ' ArrayList.IndexOf compares with Equals, so the match is exact and case-sensitive: de
            ' is not found. A Nothing argument also gives -1.
            index = listIso.IndexOf(isoCode)
            If (index <> -1) Then
                ' This depends on both arrays having the same length and order. The first match
                ' wins, and no two-letter code appears twice in the list.
                Return alpha(index)
            End If

            ' Dieser Code ist nicht gültig.
            Return String.Empty
        End Function

    End Class

#End Region

End Class
End Namespace
