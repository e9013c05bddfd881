Imports gecko.lib.Runtime
Imports gecko.lib.Data
Namespace Karteien
''' <summary>
''' Holds the SQL for the Anstoss table. Each row in that table links a parcel (ID) to an adjacent
''' parcel (ID2) within one plan (ANSTOSSPLAN). The read queries skip rows whose LC is 'J'. The
''' existence check and the plan delete do not apply that filter.
''' </summary>
Public Class AnstösserParzellen
    ''' <summary>
    ''' LoadToArray offers this value as both ID and text when MyInternCode has no ANSTOSSPLAN rows,
    ''' so callers always get at least one plan.
    ''' </summary>
    Public Const mDefaultPLAN As String = "Basisplan"

    ''' <summary>
    ''' Column names that Item.Save uses for its key and value arrays. A VB Structure must have at
    ''' least one instance member, which is why the private Dummy field is there. The constants have
    ''' no As clause, so they take their type from the string literals.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ANSTOSSPLAN = "ANSTOSSPLAN"
        Public Const ID = "ID"
        Public Const ID2 = "ID2"
        Public Const MDATUM = "MDATUM"
        Public Const BENUTZER = "BENUTZER"
    End Structure

    ''' <summary>
    ''' Table name passed to Db.RecDel in Delete and to Db.RecIsAdded, RecEdit and RecAdd in
    ''' Item.Save. The hand-written queries spell the table name out instead of using this constant.
    ''' </summary>
    Private Const cTableName As String = "Anstoss"

    ''' <summary>
    ''' Search criteria for SqlSelectCommand. All fields start as "" so that their Length can be
    ''' read. Assigning Nothing to any of them makes SqlSelectCommand throw, because it reads Length
    ''' on every field.
    ''' </summary>
    Public Class SelectFilter
        Public Anstösserplan As String = ""
        Public HauptparzelleID As String = ""
        Public Strasse As String = ""
        Public HausNr As String = ""
    End Class

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a '...' SQL literal. For example,
    ''' O'Neil becomes O''Neil. Nothing becomes "", which then matches only empty column values.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Only builds and returns the SELECT text; nothing is executed here. Each non-empty filter
    ''' field adds one AND clause.
    ''' </summary>
    Public Shared Function SqlSelectCommand(ByVal f As SelectFilter) As String
        '---------------------------------------------------------------
        Dim SelectTop As Integer = 0

        ' Uses And, not AndAlso, so all four fields are evaluated. The 1000-row cap applies only
        ' when no filter at all is set, so an unfiltered search cannot return the whole table.
        If f.Anstösserplan.Length = 0 And
            f.HauptparzelleID.Length = 0 And
            f.Strasse.Length = 0 And
            f.HausNr.Length = 0 Then
            SelectTop = 1000
        End If

        '---Sql-Befehl-aufbauen-----------------------------------
        Dim SqlCmd As String = "SELECT "
        ' SelectTop is 0 whenever any filter is set, so a filtered query has no row limit.
        If SelectTop <> 0 Then
            SqlCmd &= "TOP (" & SelectTop.ToString & ") "
        End If

        SqlCmd &= "Anstoss.ID"
        SqlCmd &= ", Anstoss.ANSTOSSPLAN"
        SqlCmd &= ", Anstoss.ID2"
        SqlCmd &= ", Anstoss.MDATUM"
        SqlCmd &= ", Anstoss.BENUTZER"
        SqlCmd &= ", Parzelle.BEZ"
        SqlCmd &= ", Parzelle.HAUSNR"

        SqlCmd &= " FROM Anstoss"

        ' Inner join, so Anstoss rows whose ID2 has no matching Parzelle row never appear.
        SqlCmd &= " INNER JOIN Parzelle ON (Anstoss.ID2=Parzelle.ID)"

        '---Filter-----------------------------------
        SqlCmd &= " WHERE Anstoss.LC<>'J'"

        If f.Anstösserplan.Length <> 0 Then
            SqlCmd &= " AND Anstoss.ANSTOSSPLAN='" & SqlText(f.Anstösserplan) & "'"
        End If

        If f.HauptparzelleID.Length <> 0 Then
            SqlCmd &= " AND Anstoss.ID='" & SqlText(f.HauptparzelleID) & "'"
        End If

        If f.Strasse.Length <> 0 Then
            ' Prefix match on the street name: "Bahn" becomes LIKE 'Bahn%'. Only quotes are
            ' escaped, so a % or _ in the input still acts as a wildcard.
            SqlCmd &= " AND Parzelle.BEZ LIKE '" & SqlText(f.Strasse) & "%'"
        End If

        If f.HausNr.Length <> 0 Then
            SqlCmd &= " AND Parzelle.HAUSNR='" & SqlText(f.HausNr) & "'"
        End If

        '---Sort------------------------------------
        SqlCmd &= " ORDER BY Anstoss.ID"
        ' The sort keys follow the table's key columns, so rows for one parcel and plan come out
        ' together.
        SqlCmd &= ", Anstoss.ANSTOSSPLAN"
        SqlCmd &= ", Anstoss.ID2"

        Return SqlCmd
    End Function

    ''' <summary>
    ''' Returns the ID2 values of non-deleted Anstoss rows through Db.LoadDataArray. An empty parcel
    ''' or plan argument drops that condition. With both empty, every adjacent-parcel ID in every
    ''' plan is returned.
    ''' </summary>
    Public Shared Function GetAngrenzendeParzellen(ByVal pParzelleID_Ueber As String,
                                                    ByVal pAnstossPlanID As String,
                                                    ByVal connectString As String) As ArrayList
        '---------------------------------------------------------------
        Dim SqlCmd As String

        SqlCmd = "SELECT ID2"
        SqlCmd &= " FROM Anstoss"
        SqlCmd &= " WHERE LC<>'J'"

        If pParzelleID_Ueber.Length <> 0 Then
            SqlCmd &= " AND ID='" & SqlText(pParzelleID_Ueber) & "'"
        End If

        If pAnstossPlanID.Length <> 0 Then
            SqlCmd &= " AND ANSTOSSPLAN='" & SqlText(pAnstossPlanID) & "'"
        End If

        Return Db.LoadDataArray(SqlCmd, connectString)
    End Function

    ''' <summary>
    ''' Same filters as GetAngrenzendeParzellen, but it also returns the parcel BEZ and HAUSNR. The
    ''' columns are renamed ID_Ueber and ID_Unter for the caller.
    ''' </summary>
    Public Shared Function GetItems(ByVal pParzelleID_Ueber As String,
                                                    ByVal pAnstossPlanID As String,
                                                    ByVal connectString As String) As DataTable
        '---------------------------------------------------------------
        Dim SqlCmd As String

        '---Sql-Befehl-aufbauen--------------------
        SqlCmd = "SELECT Anstoss.ID As ID_Ueber, Anstoss.ID2 As ID_Unter, "
        SqlCmd &= "Parzelle.BEZ, Parzelle.HAUSNR"

        ' The join is written in WHERE rather than as INNER JOIN. It acts the same way: Anstoss
        ' rows without a Parzelle are dropped.
        SqlCmd &= " FROM Anstoss, Parzelle"

        SqlCmd &= " WHERE (Anstoss.ID2=Parzelle.ID)"
        SqlCmd &= " And Anstoss.LC<>'J'"

        '---Filter---------------------------------
        If pParzelleID_Ueber.Length <> 0 Then
            SqlCmd &= " And Anstoss.ID='" & SqlText(pParzelleID_Ueber) & "'"
        End If

        If pAnstossPlanID.Length <> 0 Then
            SqlCmd &= " And Anstoss.ANSTOSSPLAN='" & SqlText(pAnstossPlanID) & "'"
        End If

        '---Sort-----------------------------------
        SqlCmd &= " ORDER BY Anstoss.ID, Anstoss.ANSTOSSPLAN, Anstoss.ID2"

        Return Db.GetDataTable(SqlCmd, connectString, Db.ConnectionType.Missing)
    End Function

    ''' <summary>
    ''' Builds a table of owners and rights holders of the parcels adjacent to the given parcels in
    ''' one plan. Rows from the ownership query come first, then rows from the rights query, and
    ''' each part is sorted only within itself. inRangeParzelleID is inserted into SQL unchanged.
    ''' The caller must therefore pass a complete, already-quoted list such as ('A1','B7').
    ''' </summary>
    Public Shared Function GetAnstösser(ByVal inRangeParzelleID As String,
                                                    ByVal pAnstossPlanID As String,
                                                    ByVal connectString As String) As DataTable
        '---Dim-Tabel-aufbauen--------------------------------------------------
        Dim retTbl As New DataTable
        ' Fixed result shape with string columns only. Both fill loops copy by these column names,
        ' so every name except GrundstueckRechte must be present in each query's result.
        With retTbl
            .Columns.Add("ID_BauParz", System.Type.GetType("System.String"))
            .Columns.Add("ID_ParzAnstoss", System.Type.GetType("System.String"))
            .Columns.Add("ID_Besitzer", System.Type.GetType("System.String"))
            .Columns.Add("GrundstueckRechte", System.Type.GetType("System.String"))
            .Columns.Add("ANTEILNENNER", System.Type.GetType("System.String"))
            .Columns.Add("ANTEILZAEHLER", System.Type.GetType("System.String"))
            .Columns.Add("BesitzerName", System.Type.GetType("System.String"))
            .Columns.Add("BesitzerNameZusatz", System.Type.GetType("System.String"))
            .Columns.Add("STRASSE", System.Type.GetType("System.String"))
            .Columns.Add("PLZ", System.Type.GetType("System.String"))
            .Columns.Add("ORT", System.Type.GetType("System.String"))
            .Columns.Add("VERSAND", System.Type.GetType("System.String"))
        End With


        '---Sql-Befehl-aufbauen--------------------
        Dim SqlCmd As String

        '---Besitzer-Parzelle-----------------------------------
        SqlCmd = " SELECT Anstoss.ID As ID_BauParz, Besitzer.ID As ID_ParzAnstoss, "
        SqlCmd &= "Besitzer.ID2 As ID_Besitzer, Besitzer.ANTEILNENNER, Besitzer.ANTEILZAEHLER, "
        SqlCmd &= "Adresse.BEZ1 As BesitzerName, Adresse.BEZ2 As BesitzerNameZusatz,"
        SqlCmd &= "Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, Adresse.VERSAND"

        SqlCmd &= " FROM Anstoss"
        SqlCmd &= " INNER JOIN (Besitzer INNER JOIN Adresse"
        SqlCmd &= " ON Besitzer.ID2=Adresse.ID) ON Anstoss.ID2=Besitzer.ID"

        SqlCmd &= " WHERE Anstoss.ID In " & inRangeParzelleID
        SqlCmd &= " And Anstoss.ANSTOSSPLAN='" & SqlText(pAnstossPlanID) & "'"
        ' Only Besitzer rows whose GULTIGBIS is '-' or '--' are taken.
        SqlCmd &= " And Besitzer.GULTIGBIS IN ('-','--')"

        SqlCmd &= " ORDER BY Besitzer.ID, Adresse.NACHNAME, Adresse.BEZ"

        '---Daten-laden--------------------------
        Dim Tbl1 As DataTable = Db.GetDataTable(SqlCmd, connectString, Db.ConnectionType.Missing)
        ' A Nothing result from Db.GetDataTable skips this part and leaves the table empty so far.
        If Tbl1 IsNot Nothing Then
            For Each src As DataRow In Tbl1.Rows
                Dim Dst As DataRow = retTbl.NewRow
                For Each Fld As DataColumn In retTbl.Columns
                    ' Neither query returns a GrundstueckRechte column. For direct ownership it is
                    ' filled with the owned parcel ID (ID_ParzAnstoss).
                    If Fld.ColumnName = "GrundstueckRechte" Then
                        Dst(Fld.ColumnName) = Check.IsVar(src("ID_ParzAnstoss"))
                    Else
                        ' Each copied value passes through Check.IsVar. A column missing from the
                        ' query result would throw here.
                        Dst(Fld.ColumnName) = Check.IsVar(src(Fld.ColumnName))
                    End If
                Next
                retTbl.Rows.Add(Dst)
            Next
        End If


        '---Rechte-Parzelle-----------------------------------
        SqlCmd = "SELECT Anstoss.ID As ID_BauParz, ParzRechte.PARZELLE_ID, ParzRechte.UEBER_ID, "
        SqlCmd &= "Besitzer.ID As ID_ParzAnstoss, Besitzer.ID2 As ID_Besitzer, "
        SqlCmd &= "Besitzer.ANTEILNENNER, Besitzer.ANTEILZAEHLER, "
        SqlCmd &= "Adresse.BEZ1 As BesitzerName, Adresse.BEZ2 As BesitzerNameZusatz,"
        SqlCmd &= "Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, Adresse.VERSAND"

        SqlCmd &= " FROM Anstoss, ParzRechte, Besitzer, Adresse"

        SqlCmd &= " WHERE (Anstoss.ID2=ParzRechte.PARZELLE_ID)"
        ' A ParzRechte row must match a Besitzer row on both UNTER_ID and ADRESSE_ID. Adresse is
        ' then joined on the same ADRESSE_ID.
        SqlCmd &= " And (ParzRechte.UNTER_ID=Besitzer.ID) And (ParzRechte.ADRESSE_ID=Besitzer.ID2)"
        SqlCmd &= " And (ParzRechte.ADRESSE_ID=Adresse.ID)"

        SqlCmd &= " And Anstoss.ID IN " & inRangeParzelleID
        SqlCmd &= " And Anstoss.ANSTOSSPLAN='" & SqlText(pAnstossPlanID) & "'"
        SqlCmd &= " And Besitzer.GULTIGBIS IN ('-','--')"
        ' Unlike the first query, this one also excludes ParzRechte rows whose LC is 'J'. The
        ' Anstoss LC flag is not checked in either query.
        SqlCmd &= " And ParzRechte.LC<>'J'"

        SqlCmd &= " ORDER BY Besitzer.ID, Adresse.NACHNAME, Adresse.BEZ"

        '---Daten-laden--------------------------
        Dim Tbl2 As DataTable = Db.GetDataTable(SqlCmd, connectString, Db.ConnectionType.Missing)
        If Tbl2 IsNot Nothing Then
            For Each src As DataRow In Tbl2.Rows
                ' Holds the ID_Besitzer value. Rows where it equals the literal compared below are
                ' dropped completely.
                Dim uebergeordneteParzID As String = Check.IsVar(src("ID_Besitzer"))
                If uebergeordneteParzID = "Eigentumsverhaeltnis.RechtGrundstueck" Then
                    'ignorieren
                Else
                    Dim Dst As DataRow = retTbl.NewRow
                    For Each Fld As DataColumn In retTbl.Columns
                        If Fld.ColumnName = "GrundstueckRechte" Then
                            Dim ParzID As String = ""
                            Dim st1 As String = Check.IsVar(src("PARZELLE_ID"))
                            Dim st2 As String = Check.IsVar(src("UEBER_ID"))
                            ' Builds the rights chain text. With PARZELLE_ID "P1", UEBER_ID "P2"
                            ' and ID_ParzAnstoss "P3", the result is "P1->P2->P3". When
                            ' PARZELLE_ID and UEBER_ID are both "P2", the result is "P2->P3".
                            If st1 = st2 Then
                                ParzID = st2
                            Else
                                ParzID = st1 & "->" & st2
                            End If
                            ParzID &= "->" & Check.IsVar(src("ID_ParzAnstoss"))
                            Dst(Fld.ColumnName) = ParzID
                        Else
                            Dst(Fld.ColumnName) = Check.IsVar(src(Fld.ColumnName))
                        End If
                    Next
                    retTbl.Rows.Add(Dst)
                End If
            Next
        End If

        ' Marks the added rows as Unchanged, so the returned table reports no pending changes.
        retTbl.AcceptChanges()
        Return retTbl
    End Function

    ''' <summary>
    ''' True as soon as Db.LoadDataArray returns at least one row for the full key. LC is selected
    ''' but not filtered, so a row marked 'J' also counts as existing.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal pParzelleID As String,
                                                    ByVal pAnstossPlanID As String,
                                                    ByVal pAngrenzendeParzelleID As String,
                                                    ByVal connectString As String) As Boolean
        Get
            '---------------------------------------------------------------
            Dim SqlCmd As String

            SqlCmd = "Select LC From Anstoss"
            SqlCmd &= " Where ID='" & SqlText(pParzelleID) & "'"
            SqlCmd &= " And ANSTOSSPLAN='" & SqlText(pAnstossPlanID) & "'"
            SqlCmd &= " And ID2='" & SqlText(pAngrenzendeParzelleID) & "'"

            Dim arr As ArrayList = Db.LoadDataArray(SqlCmd, connectString)
            If arr IsNot Nothing AndAlso arr.Count <> 0 Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns a two-element array. Element 0 holds the user message and element 1 the database
    ''' error, and both are "" on success. The arguments are checked in the order ID, ID2,
    ''' ANSTOSSPLAN, and only the first missing one is reported. A Nothing argument throws when its
    ''' Length is read.
    ''' </summary>
    Public Shared Function Delete(ByVal pParzelleID As String,
                                  ByVal pAnstossplanID As String,
                                  ByVal pAngrenzendeParzelleID As String,
                                  ByVal connectString As String) As String()
        '---------------------------------------------------------------
        Dim retMsg(1) As String
        retMsg(0) = ""
        retMsg(1) = ""

        If pParzelleID.Length = 0 Then
            retMsg(0) = "Anstoss: ID nicht definiert."
            Return retMsg
        End If

        If pAngrenzendeParzelleID.Length = 0 Then
            retMsg(0) = "Anstoss: ID2 nicht definiert."
            Return retMsg
        End If

        If pAnstossplanID.Length = 0 Then
            retMsg(0) = "Anstoss: ANSTOSSPLAN nicht definiert."
            Return retMsg
        End If

        '---Record-löschen-------------------
        Dim myFields(2) As String
        Dim myValues(2) As String
        myFields(0) = "ID"
        myFields(1) = "ANSTOSSPLAN"
        myFields(2) = "ID2"
        myValues(0) = pParzelleID
        myValues(1) = pAnstossplanID
        myValues(2) = pAngrenzendeParzelleID
        Dim ErrMsg As String = Db.RecDel(cTableName, myFields, myValues, connectString)

        ' The message names the adjacent parcel and the main parcel. The raw database error is
        ' kept separately in element 1.
        If ErrMsg.Length <> 0 Then
            retMsg(0) = pAngrenzendeParzelleID & " auf Grundstück '" & pParzelleID & "' konnte in der Datenbank nicht gelöscht werden."
            retMsg(1) = ErrMsg
            Return retMsg
        End If

        Return retMsg
    End Function

    ''' <summary>
    ''' Reads the list of plans, and deletes or copies every Anstoss row of one parcel within one
    ''' plan.
    ''' </summary>
    Public Class AnstösserPläne

        Public Shared Function LoadToArray(ByVal connectString As String) As ArrayList
            '---------------------------------------------------------------
            Dim retArray As New ArrayList

            '---VBs-laden-------------
            Dim SqlCmd As String
            ' Plan names come from the MyInternCode rows in group ANSTOSSPLAN. Each becomes a
            ' myItems entry built from ID, BEZ and "".
            SqlCmd = "Select ID, BEZ From MyInternCode"
            SqlCmd &= " Where GRUPPE='ANSTOSSPLAN'"
            SqlCmd &= " Order By ID"

            Dim Tbl As DataTable = Db.GetDataTable(SqlCmd, connectString, Db.ConnectionType.Missing)
            If Tbl IsNot Nothing Then
                For Each dr As DataRow In Tbl.Rows
                    retArray.Add(New myItems(Check.IsVar(dr("ID")), Check.IsVar(dr("BEZ")), ""))
                Next
            End If

            ' Checked after loading, so the default also applies when Db.GetDataTable returns
            ' Nothing.
            If retArray.Count = 0 Then
                retArray.Add(New myItems(mDefaultPLAN, mDefaultPLAN, ""))
            End If

            Return retArray
        End Function

        ''' <summary>
        ''' Removes every Anstoss row of the parcel in the plan with a plain DELETE, whatever their
        ''' LC value. It returns the message from Db.DbsExecuteNoneQuery unchanged.
        ''' </summary>
        Public Shared Function Delete(ByVal pParzelleID As String,
                                       ByVal pAnstossplanID As String,
                                       ByVal connectString As String) As String
            '-------------------------------------------------------------
            Dim SqlCmd As String = "DELETE FROM Anstoss"
            SqlCmd &= " WHERE ID='" & SqlText(pParzelleID) & "'"
            SqlCmd &= " And ANSTOSSPLAN='" & SqlText(pAnstossplanID) & "'"

            Dim ErrMsg As String = Db.DbsExecuteNoneQuery(SqlCmd, connectString)

            Return ErrMsg
        End Function

        ''' <summary>
        ''' Copies the adjacent-parcel rows of one parcel from the source plan to the target plan,
        ''' saving each one through Item.Save. The target plan is not cleared first. Rows that
        ''' already exist there go through Save's edit branch. The result uses the same two-element
        ''' message layout as Delete.
        ''' </summary>
        Public Shared Function Copy(ByVal pParzelleID As String,
                                    ByVal pPlanIdQuelle As String,
                                    ByVal pPlanIdZiel As String,
                                    ByVal benutzerID As String,
                                    ByVal connectString As String) As String()
            '-------------------------------------------------------------
            Dim retMsg As String() = {"", ""}

            '---Quell-Daten-laden---------------------------------------------
            Dim SqlCmd As String = "Select * From Anstoss"
            SqlCmd = SqlCmd & " Where ID='" & SqlText(pParzelleID) & "'"
            SqlCmd = SqlCmd & " And ANSTOSSPLAN='" & SqlText(pPlanIdQuelle) & "'"

            SqlCmd &= " Order By ID2"

            Dim Tbl As DataTable = Db.GetDataTable(SqlCmd, connectString, Db.ConnectionType.Missing)
            If Tbl IsNot Nothing Then
                '---Daten-kopieren----------------------------
                For Each row As DataRow In Tbl.Rows
                    Dim angrenzParzID = Check.IsVar(row("ID2"))
                    ' Rows without an adjacent parcel ID are skipped rather than reported, since
                    ' Save would reject them.
                    If angrenzParzID.Length <> 0 Then
                        Dim _item As New AnstösserParzellen.Item
                        _item.ParzelleID = pParzelleID
                        _item.AnstösserPlanID = pPlanIdZiel
                        _item.AngrenzendeParzelleID = angrenzParzID

                        ' Stops at the first failed save. Rows saved before it remain in the
                        ' target plan, so a failure can leave a partial copy.
                        Dim errMsg As String = _item.Save(benutzerID, connectString)
                        If errMsg.Length <> 0 Then
                            retMsg(0) = pPlanIdQuelle & " konnte nicht vollständig kopiert werden."
                            retMsg(1) = errMsg
                            Exit For
                        End If

                    End If
                Next
            End If

            Return retMsg
        End Function

    End Class

    ''' <summary>
    ''' One Anstoss row identified by parcel, plan and adjacent parcel. These three fields are the
    ''' only data that Save writes besides the user.
    ''' </summary>
    Public Class Item
        Public ParzelleID As String = ""
        Public AnstösserPlanID As String = ""
        Public AngrenzendeParzelleID As String = ""

        ''' <summary>
        ''' Returns "" on success or an error text. It checks ID, ID2 and ANSTOSSPLAN in that order
        ''' and returns the first missing one before any database access. It then chooses between
        ''' editing and adding by asking Db.RecIsAdded whether the key already exists.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String,
                             ByVal connectString As String) As String
            '---------------------------------------------------------------
            If ParzelleID.Length = 0 Then Return "Anstoss: ID nicht definiert"
            If AngrenzendeParzelleID.Length = 0 Then Return "Anstoss: ID2 nicht definiert"
            If AnstösserPlanID.Length = 0 Then Return "Anstoss: ANSTOSSPLAN nicht definiert"

            '---Fields- und Values--------------------
            Dim keyFields(2) As String
            Dim keyValues(2) As String

            keyFields(0) = DefTbl.ID
            keyFields(1) = DefTbl.ANSTOSSPLAN
            keyFields(2) = DefTbl.ID2

            keyValues(0) = ParzelleID
            keyValues(1) = AnstösserPlanID
            keyValues(2) = AngrenzendeParzelleID


            ' The value arrays repeat the key columns with the same values, so editing an existing
            ' row writes back its own key.
            Dim myFields(2) As String
            Dim myValues(2) As String

            myFields(0) = DefTbl.ID
            myFields(1) = DefTbl.ANSTOSSPLAN
            myFields(2) = DefTbl.ID2

            myValues(0) = ParzelleID
            myValues(1) = AnstösserPlanID
            myValues(2) = AngrenzendeParzelleID

            '---Daten-speichern-----------------------
            Dim ErrMsg As String = ""
            ' Existence is decided by the full three-column key. The same parcel pair under
            ' another plan is therefore a separate record.
            If Db.RecIsAdded(cTableName, keyFields, keyValues, connectString, Nothing) Then
                ErrMsg = Db.RecEdit(cTableName, myFields, myValues, keyFields, keyValues, benutzerID, connectString, False)
            Else
                ErrMsg = Db.RecAdd(cTableName, myFields, myValues, benutzerID, connectString, False)
            End If

            Return ErrMsg
        End Function
    End Class
End Class
End Namespace
