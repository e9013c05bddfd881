Imports gecko.runtime
Imports gecko.runtime.Format

Namespace Schlüssel

    ''' <summary>
    ''' DB holds shared read helpers for plans (KeyPlan), keys (KeyNr) and key holders (KeyInhaber),
    ''' and each returns a DataTable. LoadSchliessplan and LoadSchlüssel turn those tables into
    ''' ArrayLists of myItems pairs, built from the ID column and one display column.
    ''' </summary>
    Public Class DB

        ''' <summary>
        ''' Every DataLayer call in this class passes this provider type, so all queries here run
        ''' through the SqlServer provider.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Returns ID, BEZ and PLANNR of every plan, sorted by name. Unlike the other queries in
        ''' this class it has no LC filter, so plans marked 'J' are listed too.
        ''' </summary>
        Shared Function GetSchliessplan(ByVal connectString As String,
                                   Optional ByVal pIncludeEmptySelection As Boolean = False) As DataTable

            Dim strSQL As String = "Select ID, BEZ, PLANNR"
            strSQL += " FROM KeyPlan"
            strSQL += " Order By BEZ"
            Dim dt As DataTable = DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
            ' The "..." row gets ID "" and is placed first. AcceptChanges keeps it from being
            ' treated as an added row if the table is written back later.
            If dt IsNot Nothing And pIncludeEmptySelection Then
                ' The query selects exactly ID, BEZ and PLANNR, so the placeholder row sets every
                ' column of the table.
                Dim row As DataRow = dt.NewRow()
                row("ID") = ""
                row("BEZ") = "..."
                row("PLANNR") = ""
                dt.Rows.InsertAt(row, 0)
                dt.AcceptChanges()
            End If
            Return dt


        End Function

        ''' <summary>
        ''' Returns the keys not marked 'J', limited to one plan, one key, both or neither, and
        ''' sorted by plan and then key number. Example: pPlanID "A1" and pSchlüsselID "" give
        ''' "SELECT ID, KEYNR, BEZ, PLANID, MENGE, FACHNR FROM KeyNr WHERE LC&lt;&gt;'J' And
        ''' PLANID='A1' Order By PLANID,KEYNR" when pShortListe is False.
        ''' </summary>
        Public Shared Function GetSchlüssel(ByVal pPlanID As String,
                                            ByVal pSchlüsselID As String,
                                            ByVal pShortListe As Boolean,
                                            ByVal connectString As String) As DataTable

            Dim vSQL As String = "SELECT ID, KEYNR"
            ' The short list has only ID and KEYNR, which is all LoadSchlüssel reads.
            If Not pShortListe Then
                vSQL += ", BEZ, PLANID, MENGE, FACHNR"
            End If
            vSQL += " FROM KeyNr"
            ' Rows with LC = 'J' are never returned.
            vSQL += " WHERE LC<>'J'"
            ' A non-zero length converts to True, so an empty string means no filter. A Nothing
            ' argument throws. Doubled single quotes keep the value inside the SQL literal.
            If pPlanID.Length Then
                vSQL += " And PLANID='" & pPlanID.Replace("'", "''") & "'"
            End If
            ' The same empty-string rule as for PLANID applies. When both filters are set, the key
            ' must also belong to that plan, or no row comes back.
            If pSchlüsselID.Length Then
                vSQL += " And ID='" & pSchlüsselID.Replace("'", "''") & "'"
            End If
            ' Sorting by PLANID first keeps the keys of one plan together, and LoadSchlüssel keeps
            ' this order in its list.
            vSQL += " Order By PLANID,KEYNR"
            Dim dt As DataTable = DataLayer.GetData(vSQL, Nothing, connectString, pt, "", Nothing)
            Return dt

        End Function

        ''' <summary>
        ''' Returns holder rows joined to their key number. Each of plan, person, key and name is an
        ''' optional filter, and an empty string skips it. Example: personID "P7" with all other
        ''' arguments "" gives every active holding of P7 across all plans. A Nothing argument
        ''' throws at its Length check.
        ''' </summary>
        Public Shared Function GetInhaber(ByVal schliessplanID As String,
                                          ByVal personID As String,
                                          ByVal schlüsselID As String,
                                          ByVal personName As String,
                                          ByVal connectString As String) As DataTable

            ' KEYNR comes from the joined KeyNr row; every other column comes from KeyInhaber.
            Dim vSQL As String = "Select KeyInhaber.PERSON, KeyInhaber.KEYID, KeyInhaber.AUSGABE,"
            vSQL += " KeyInhaber.RETOUR, KeyInhaber.FRIST, KeyInhaber.MENGE, KeyInhaber.DEPOT,"
            vSQL += " KeyInhaber.BEZ, KeyNr.KEYNR"
            vSQL += " FROM KeyInhaber"
            ' The inner join drops holder rows whose KEYID has no KeyNr row.
            vSQL += " INNER JOIN KeyNr ON (KeyInhaber.KEYID = KeyNr.ID)"
            ' Only the holder row's LC is tested. The joined KeyNr row is not, so holdings of a
            ' key marked 'J' still appear.
            vSQL += " WHERE KeyInhaber.LC<>'J'"
            If schliessplanID.Length Then
                ' The plan filter goes through the joined KeyNr.PLANID, because KeyInhaber reaches
                ' a plan only through its key.
                vSQL += " And KeyNr.PLANID='" & schliessplanID.Replace("'", "''") & "'"
            End If
            If personID.Length Then
                vSQL += " And KeyInhaber.PERSON='" & personID.Replace("'", "''") & "'"
            End If
            If schlüsselID.Length Then
                vSQL += " And KeyInhaber.KEYID='" & schlüsselID.Replace("'", "''") & "'"
            End If
            If personName.Length Then
                ' Only quotes are escaped, so % and _ in personName act as LIKE wildcards. The
                ' match is a contains search.
                vSQL += " And KeyInhaber.BEZ Like '%" & personName.Replace("'", "''") & "%'"
            End If
            ' Rows are sorted by the key's plan and key number, not by person, so one person's
            ' holdings can be spread through the result.
            vSQL += " Order By KeyNr.PLANID, KeyNr.KEYNR"
            Dim dt As DataTable = DataLayer.GetData(vSQL, Nothing, connectString, pt, "", Nothing)
            Return dt

        End Function

        ''' <summary>
        ''' Builds myItems pairs of ID and BEZ for a plan dropdown, with "..." first by default.
        ''' Example: with two plans in the table this gives three items when pShowEmptySelection is
        ''' True and two when it is False.
        ''' </summary>
        Public Shared Function LoadSchliessplan(ByVal connectString As String,
                                                Optional ByVal pShowEmptySelection As Boolean = True) As ArrayList
            Dim vData As New ArrayList
            If pShowEmptySelection Then
                ' The placeholder's ID is "", which GetSchlüssel and GetInhaber treat as no plan
                ' filter when it is passed back to them.
                vData.Add(New gecko.runtime.myItems("", "..."))
            End If
            ' GetSchliessplan is called without its empty selection, because this list adds its
            ' own "..." item. Otherwise two such items would appear.
            Dim dt As DataTable = GetSchliessplan(connectString)
            ' When GetSchliessplan returns Nothing, the list holds only the optional placeholder.
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    ' Each item is built in the same order as the placeholder: the ID first, then
                    ' the display column.
                    vData.Add(New gecko.runtime.myItems(gecko.runtime.Format.ToString(dr("ID")), gecko.runtime.Format.ToString(dr("BEZ"))))
                Next
            End If
            Return vData

        End Function

        ''' <summary>
        ''' Builds myItems pairs of ID and KEYNR for a key dropdown from the short list of
        ''' GetSchlüssel. An empty pPlanID lists the keys of all plans. A non-empty schlüsselID
        ''' yields at most that one key and no placeholder. Example: plan "A1" with three active
        ''' keys and schlüsselID "" gives four items, "..." first.
        ''' </summary>
        Public Shared Function LoadSchlüssel(ByVal pPlanID As String,
                                             ByVal schlüsselID As String,
                                             ByVal connectString As String) As ArrayList
            Dim vData As New ArrayList
            ' The "..." item is only added when the list is not narrowed to one key.
            If schlüsselID.Length = 0 Then
                vData.Add(New gecko.runtime.myItems("", "..."))
            End If
            Dim dt As DataTable = GetSchlüssel(pPlanID, schlüsselID, True, connectString)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    vData.Add(New gecko.runtime.myItems(gecko.runtime.Format.ToString(dr("ID")), gecko.runtime.Format.ToString(dr("KEYNR"))))
                Next
            End If
            Return vData

        End Function

    End Class

    ''' <summary>
    ''' Schliessplan reads single fields of a KeyPlan row by ID or by plan number and finds the PDF
    ''' of a plan. It also deletes a plan together with its building relations. It loads one plan
    ''' into an Item through GetItem, and Item.Save writes it back.
    ''' </summary>
    Public Class Schliessplan

        ' SCHLIESSPLAN: alle Schlüsselinhaber haben die Möglichkeit, das gleiche
        '   Gebäude der gleichen Organisationseinheit zu öffnen.

        Private Const cTableName As String = "KeyPlan"

        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Looks up a plan's ID by its PLANNR, without an LC filter. The query has no ORDER BY, so
        ''' if several rows share a PLANNR the code does not fix which ID is returned.
        ''' </summary>
        Public Shared ReadOnly Property ID(ByVal pSchliessplanNr As String,
                                  ByVal connectString As String) As String
            Get
                Dim vSQL As String = "SELECT ID FROM " & cTableName
                vSQL += " WHERE PLANNR='" & pSchliessplanNr.Replace("'", "''") & "'"
                Dim vDummy As String = DataLayer.GetSingleStringValue(vSQL,
                                                                         Nothing,
                                                                         connectString,
                                                                         pt,
                                                                         "",
                                                                         Nothing)
                Return vDummy
            End Get
        End Property

        ''' <summary>
        ''' The reverse of ID: returns the PLANNR of a plan ID. Like Name, it ignores LC, while
        ''' GetItem skips rows marked 'J'.
        ''' </summary>
        Public Shared ReadOnly Property PlanNr(ByVal pSchliessplanID As String,
                                      ByVal connectString As String) As String
            Get
                Dim vSQL As String = "SELECT PLANNR FROM " & cTableName
                vSQL += " WHERE ID='" & pSchliessplanID.Replace("'", "''") & "'"
                Dim vDummy As String = DataLayer.GetSingleStringValue(vSQL,
                                                                         Nothing,
                                                                         connectString,
                                                                         pt,
                                                                         "",
                                                                         Nothing)
                Return vDummy
            End Get
        End Property

        ''' <summary>
        ''' Returns BEZ, the same value that GetItem puts into Item.Bezeichnung.
        ''' </summary>
        Public Shared ReadOnly Property Name(ByVal pSchliessplanID As String,
                                    ByVal connectString As String) As String
            Get
                Dim vSQL As String = "SELECT BEZ FROM " & cTableName
                vSQL += " WHERE ID='" & pSchliessplanID.Replace("'", "''") & "'"
                Dim vDummy As String = DataLayer.GetSingleStringValue(vSQL,
                                                                         Nothing,
                                                                         connectString,
                                                                         pt,
                                                                         "",
                                                                         Nothing)
                Return vDummy
            End Get
        End Property

        ''' <summary>
        ''' A VB Structure needs at least one instance member, hence dummy. Only the constants are
        ''' used as column names. NOTIZ1 maps to "NOTIZ".
        ''' </summary>
        Public Structure DefTbl
            Dim dummy As String
            ''' <summary>
            ''' Item.Save and GetItem use literal column names, not these constants, so a column
            ''' rename has to be made in both places.
            ''' </summary>
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const PLANNR As String = "PLANNR"
            Public Const NOTIZ1 As String = "NOTIZ"
            Public Const VERANTW As String = "VERANTW"
            Public Const URL As String = "URL"
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"
        End Structure

        ''' <summary>
        ''' Finds the PDF of a plan number in the configured plan directory. The checks run in order
        ''' (plan number, directory, file), and the first failure returns its message. Example: a
        ''' directory P that ends in a separator and the number "S12" give the path P &amp;
        ''' "S12.pdf".
        ''' </summary>
        Public Shared ReadOnly Property Dokument(ByVal pSchliessplanNr As String,
                                         ByVal pParams As gecko.lib.Karteien.Mandant.CurrentParameter,
                                         ByVal connectString As String) As String()
            Get
                ' Element 0 holds the message and element 1 the PDF path. Exactly one of them is
                ' filled.
                Dim vResult() As String = {"", ""}
                ' The plan number is checked before the directory, so a missing number is reported
                ' even when no directory is set.
                If pSchliessplanNr.Length = 0 Then
                    vResult(0) = "Bitte Plan-Nr. hinterlegen."
                    Return vResult
                End If
                If pParams.PathSchliesspläne.Length = 0 Then
                    vResult(0) = "Hinterlege einen Pfad (Extras->Programmoptionen->Verzeichnisse)."
                    Return vResult
                End If
                ' The path is joined directly, so PathSchliesspläne must end with a directory
                ' separator. File.Exists is also False when the file cannot be read, so the
                ' message covers both cases.
                Dim vDocument As String = pParams.PathSchliesspläne & pSchliessplanNr & ".pdf"
                If System.IO.File.Exists(vDocument) Then
                    vResult(1) = vDocument
                Else
                    vResult(0) = "Datei '" & vDocument & "' besteht nicht oder darf nicht gelesen werden."
                End If
                Return vResult
            End Get
        End Property

        ''' <summary>
        ''' Deletes a plan in three steps: refuse when its keys exist, remove its building
        ''' relations, then remove the plan row. The relations go first, so no KeyPlanGebRel row is
        ''' left pointing to a removed plan. The steps are separate commands, so if the final DELETE
        ''' fails, the relations removed before it stay removed.
        ''' </summary>
        Public Shared Function Delete(ByVal strSchliessplanID As String,
                                      ByVal connectString As String) As String()

            ' Element 0 holds a message for the user and element 1 the technical detail. Both
            ' empty means success.
            Dim vResult() As String = {"", ""}
            Dim vSQL As String = "SELECT LC From KeyNr"
            vSQL = vSQL & " WHERE PLANID='" & strSchliessplanID.Replace("'", "''") & "'"
            Dim vLock As String = DataLayer.GetSingleStringValue(vSQL, Nothing, connectString, pt, "", Nothing)
            ' Deletion is refused as soon as a key row of this plan yields a non-empty LC. Key
            ' rows marked 'J' count as well, because there is no LC filter here.
            If vLock.Length Then
                vResult(0) = "Abhängigkeiten vorhanden. Satz kann nicht gelöscht werden."
                Return vResult
            End If

            ' Delete SchliessplanGebäudeZuweisung
            vResult = SchliessplanGebäudeZuweisung.Delete(strSchliessplanID, "", connectString)
            If vResult(0).Length Then Return vResult

            ' Delete Schliessplan
            vSQL = "DELETE FROM " & cTableName
            vSQL = vSQL & " WHERE ID='" & strSchliessplanID.Replace("'", "''") & "'"
            ' Only ErrorMessage is checked, not how many rows were removed. An unknown ID
            ' therefore ends with two empty strings, just like a successful delete.
            Dim deleteRowResult As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(vSQL,
                                                                                                 connectString,
                                                                                                 pt)
            If deleteRowResult.ErrorMessage.Length Then
                vResult(0) = "Schliessplan konnte in der Datenbank nicht gelöscht werden."
                vResult(1) = deleteRowResult.ErrorMessage
                Return vResult
            End If

            Return vResult

        End Function

        ''' <summary>
        ''' Item is an in-memory copy of one KeyPlan row. GetItem fills it and Save writes it back.
        ''' Every field starts empty, so a new Item has ID "" until Save assigns a GUID.
        ''' </summary>
        Public Class Item

            Private _id As String = String.Empty
            Public Property ID() As String
                Get
                    Return _id
                End Get
                Set
                    _id = Value
                End Set
            End Property

            Private _planNr As String = String.Empty
            Public Property PlanNr() As String
                Get
                    Return _planNr
                End Get
                Set
                    _planNr = Value
                End Set
            End Property

            Private _bez As String = String.Empty
            Public Property Bezeichnung() As String
                Get
                    Return _bez
                End Get
                Set
                    _bez = Value
                End Set
            End Property

            Private _notiz As String = String.Empty
            Public Property Notiz() As String
                Get
                    Return _notiz
                End Get
                Set
                    _notiz = Value
                End Set
            End Property

            Private _verantwortlich As String = ""
            Public Property Verantwortlich() As String
                Get
                    Return _verantwortlich
                End Get
                Set
                    _verantwortlich = Value
                End Set
            End Property

            ''' <summary>
            ''' Filled from MDATUM as text by GetItem. Save never writes this value back.
            ''' </summary>
            Private _mutiertAm As String = String.Empty
            Public Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
                Set
                    _mutiertAm = Value
                End Set
            End Property

            ''' <summary>
            ''' Filled from BENUTZER by GetItem. Save passes its benutzerID argument to UpdateRow
            ''' instead of this value.
            ''' </summary>
            Private _mutiertDurch As String = String.Empty
            Public Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
                Set
                    _mutiertDurch = Value
                End Set
            End Property

            ''' <summary>
            ''' Writes this item to KeyPlan and returns the error text, which is "" on success. The
            ''' ID is set before the write, so after Save a new item keeps its generated GUID in ID
            ''' whether or not the write succeeded.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                ' return: ErrorMsg
                If _id.Length = 0 Then
                    ' Because the GUID is stored in _id, a second Save of the same object matches
                    ' the same row instead of creating another one.
                    _id = gecko.runtime.FormatValue.NewGUID
                End If
                ' Values are cut to 100, 50, 20 and 255 characters before writing. The truncation
                ' also stays in this object.
                If _planNr.Length > 100 Then
                    ' Example: a PlanNr of 120 characters keeps its first 100 characters. The
                    ' other fields follow the same rule with their own limits.
                    _planNr = _planNr.Substring(0, 100)
                End If
                If _bez.Length > 50 Then
                    _bez = _bez.Substring(0, 50)
                End If
                If _verantwortlich.Length > 20 Then
                    _verantwortlich = _verantwortlich.Substring(0, 20)
                End If
                If _notiz.Length > 255 Then
                    _notiz = _notiz.Substring(0, 255)
                End If

                ' The row is matched by ID alone.
                Dim strWhereFieldnames() As String = New String() {"ID"}
                Dim strWhereValues() As String = New String() {_id}
                ' MDATUM and BENUTZER are not in this list. Only benutzerID is handed to
                ' UpdateRow.
                Dim fldNames() As String = New String() {"BEZ", "PLANNR", "NOTIZ", "VERANTW"}
                Dim fldValues() As String = New String() {_bez, _planNr, _notiz, _verantwortlich}
                Dim saveResult As DataLayer.DbOperationResult
                ' Field names and values are paired by position, so fldNames and fldValues must
                ' stay in the same order and length. The same holds for the two where arrays.
                saveResult = DataLayer.UpdateRow(cTableName, strWhereFieldnames, strWhereValues, fldNames, fldValues, benutzerID, connectString, pt, False, False)
                Return saveResult.ErrorMessage

            End Function

        End Class

        ''' <summary>
        ''' Loads one plan by ID into a new Item, or returns Nothing when the row is missing or
        ''' marked 'J'. Every column read below must exist in KeyPlan, because the DataRow indexer
        ''' throws for an unknown column name.
        ''' </summary>
        Public Shared Function GetItem(ByVal pSchliessplanID As String,
                                       ByVal connectString As String) As Item
            Dim vSQL As String = "SELECT * FROM " & cTableName
            vSQL += " WHERE ID='" & pSchliessplanID.Replace("'", "''") & "'"
            ' Rows with LC = 'J' return Nothing, as if the plan did not exist.
            vSQL += " AND LC<>'J'"
            Dim vRow As DataRow = DataLayer.GetDataRow(vSQL,
                                                          Nothing,
                                                          connectString,
                                                          pt,
                                                          True,
                                                          "",
                                                          Nothing)
            If vRow IsNot Nothing Then
                Dim result As New Item
                ' ID is read back from the row rather than copied from pSchliessplanID.
                result.ID = gecko.runtime.Format.ToString(vRow("ID"))
                result.Bezeichnung = gecko.runtime.Format.ToString(vRow("BEZ"))
                result.PlanNr = gecko.runtime.Format.ToString(vRow("PLANNR"))
                result.Verantwortlich = gecko.runtime.Format.ToString(vRow("VERANTW"))
                result.Notiz = gecko.runtime.Format.ToString(vRow("NOTIZ"))
                result.MutiertAm = gecko.runtime.Format.ToString(vRow("MDATUM"))
                result.MutiertDurch = gecko.runtime.Format.ToString(vRow("BENUTZER"))
                Return result
            Else
                Return Nothing
            End If

        End Function

    End Class

    ''' <summary>
    ''' SchliessplanGebäudeZuweisung maintains KeyPlanGebRel, which links plans to buildings through
    ''' PLANID and GEBID. It lists plan and building numbers and adds one link when that pair is not
    ''' yet stored. It deletes links by plan or by building and creates the table when it is absent.
    ''' </summary>
    Public Class SchliessplanGebäudeZuweisung

        Private Const cTableName As String = "KeyPlanGebRel"

        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

        ''' <summary>
        ''' Column names of KeyPlanGebRel. SetSchliessplan builds its where and field arrays from
        ''' these constants.
        ''' </summary>
        Public Structure DefTbl
            Dim dummy As String
            Public Const ID As String = "ID"
            Public Const PLANID As String = "PLANID"
            Public Const GEBID As String = "GEBID"
        End Structure

        ''' <summary>
        ''' Returns PLANNR with GEBNR for each relation, sorted by building number. A building
        ''' linked to two plans gives two rows.
        ''' </summary>
        Public Shared Function GetGebäudeNr(ByVal connectString As String) As DataTable
            Dim vSQL As String = "SELECT KeyPlan.PLANNR"
            vSQL += ", Gebaeude.GEBNR"
            vSQL += " FROM KeyPlanGebRel"
            ' The inner joins leave out relations whose building or plan row is missing.
            vSQL += " INNER JOIN Gebaeude ON (KeyPlanGebRel.GEBID=Gebaeude.ID)"
            vSQL += " INNER JOIN KeyPlan ON (KeyPlanGebRel.PLANID=KeyPlan.ID)"
            vSQL += " Order By Gebaeude.GEBNR"
            Dim dt As DataTable = DataLayer.GetData(vSQL, Nothing, connectString, pt, "", Nothing)
            Return dt
        End Function

        ''' <summary>
        ''' Links a building to a plan and returns "" on success or when the pair is already stored,
        ''' otherwise an error text. The building ID is checked first. Example: an empty building ID
        ''' and an empty plan ID return "GEBID nicht definiert".
        ''' </summary>
        Public Shared Function SetSchliessplan(ByVal pGebäudeID As String,
                                               ByVal pSchliessplanID As String,
                                               ByVal userLogin As String,
                                               ByVal connectString As String) As String
            If pGebäudeID.Length = 0 Then
                Return "GEBID nicht definiert"
            End If
            If pSchliessplanID.Length = 0 Then
                Return "PLANID nicht definiert"
            End If

            Dim whereFld() As String = New String() {DefTbl.PLANID, DefTbl.GEBID}
            Dim whereVal() As String = New String() {pSchliessplanID, pGebäudeID}
            ' When RowIsAdded is true for this PLANID/GEBID pair, nothing is written and ""
            ' (success) is returned.
            If DataLayer.RowIsAdded(cTableName, whereFld, whereVal, connectString, pt, False) Then
                Return ""
            End If

            Dim fldName() As String = New String() {DefTbl.ID, DefTbl.PLANID, DefTbl.GEBID}
            ' Every new relation row gets a fresh GUID as ID.
            Dim fldVal() As String = New String() {gecko.runtime.FormatValue.NewGUID(), pSchliessplanID, pGebäudeID}

            Dim addRowResult As DataLayer.DbOperationResult = DataLayer.AddRow(cTableName,
                                                                                     fldName,
                                                                                     fldVal,
                                                                                     userLogin,
                                                                                     connectString,
                                                                                     pt,
                                                                                     False)
            Return addRowResult.ErrorMessage

        End Function

        Public Shared Function Delete(ByVal pSchliessplanID As String,
                                      ByVal pGebäudeID As String,
                                      ByVal connectString As String) As String()

            Dim vResult() As String = {"", ""}
            Dim vSQL As String = "DELETE FROM " & cTableName
            ' The PLANID branch runs only when the building ID is empty and the plan ID is set.
            ' When both are given, the GEBID branch runs and the plan ID plays no part. Example:
            ' ("P1", "G1") deletes every row with GEBID 'G1', whatever its plan.
            If pGebäudeID.Length = 0 And Not pSchliessplanID.Length = 0 Then
                vSQL = vSQL & " WHERE PLANID='" & pSchliessplanID.Replace("'", "''") & "'"
            ElseIf pGebäudeID.Length Then
                vSQL = vSQL & " WHERE GEBID='" & pGebäudeID.Replace("'", "''") & "'"
            Else
                ' With both IDs empty nothing is deleted, and success is returned.
                Return vResult
            End If
            Dim deleteRowResult As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(vSQL,
                                                                                                 connectString,
                                                                                                 pt)
            If deleteRowResult.ErrorMessage.Length Then
                vResult(0) = "Relation konnte in der Datenbank nicht gelöscht werden."
                vResult(1) = deleteRowResult.ErrorMessage
                Return vResult
            End If
            Return vResult

        End Function

        ''' <summary>
        ''' Returns True when KeyPlanGebRel already exists or was just created, and False when
        ''' creation reports an error.
        ''' </summary>
        Public Shared Function CheckTableExisting(ByVal connectString As String) As Boolean
            ' Prüfe, ob die Tabelle bereits existiert. Falls nicht, wird die Tabelle erzeugt.
            If DataLayer.DbTableExists(cTableName, connectString, pt, "LC") = False Then
                Dim errorString As String = gecko.lib.Data.Db.DbTableCreate(cTableName,
                                                                            connectString,
                                                                            Nothing)
                ' DbTableCreate reports success with an empty string. Any text makes this method
                ' return False, and the message itself is not passed on.
                If errorString.Length Then
                    Return False
                End If
            End If
            Return True
        End Function

    End Class

End Namespace
