Imports gecko.runtime

Namespace Registerkontrolle
Partial Public Class Notizen

    ''' <summary>
    ''' Holds per-key note counts loaded once by SetItems_ForWindows. The Total indexer only reads
    ''' that cached table, so it returns 0 for every key until the load has run.
    ''' </summary>
    Public Class AbfrageItemsCount
        Private mDtSourceTable As DataTable

        Public Sub SetItems_ForWindows(ByVal modulID As String, ByVal bereichID As String, ByVal areaID As String, ByVal connectString As String)

            ' The group is derived from the module code alone (BAKO, ANBU or any other), so
            ' callers cannot choose a group here.
            Dim strGruppeID As String = GetGruppenIdForWindowsModul(modulID)
            Dim strSql As String = ""

            strSql = "SELECT ID"
            strSql += ", " & DefTbl.ID2
            ' COUNT(LC) counts rows whose LC is not null. Combined with the LC<>'J' filter below,
            ' each result row carries how many notes one ID/ID2 pair has.
            strSql += ", COUNT(LC) AS TOTAL"
            strSql += " FROM " & cTableName

            strSql += " WHERE " & DefTbl.MODUL & "='" & Replace(modulID, "'", "''") & "'"
            strSql += " AND " & DefTbl.GRUPPE & "='" & strGruppeID & "'"

            If bereichID.Length <> 0 Then
                strSql += " AND " & DefTbl.ID2 & "='" & Replace(bereichID, "'", "''") & "'"
            End If

            ' Only ANBU rows are narrowed by AREAID; for every other module the areaID argument is
            ' ignored.
            If modulID = "ANBU" Then
                strSql += " AND " & DefTbl.AREAID & "='" & Replace(areaID, "'", "''") & "'"
            End If

            strSql += " AND " & DefTbl.LC & "<>'J'"

            'Gruppieren
            strSql += " GROUP BY " & DefTbl.ID & ", " & DefTbl.ID2

            mDtSourceTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
        End Sub
        ''' <summary>
        ''' Gibt die Anzahl Items der jeweiligen ID, ID2 zurück
        ''' </summary>
        ''' <param name="strID"></param>
        ''' <value>
        ''' </value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Total(strID As String, strID2 As String) As Integer
            Get
                Dim intCount As Integer = 0
                If Not mDtSourceTable Is Nothing Then

                    Dim strExpr As String = DefTbl.ID & "='" & Replace(strID, "'", "''") & "'"
                    If Not strID2.Length = 0 Then
                        strExpr &= " AND " & DefTbl.ID2 & "='" & Replace(strID2, "'", "''") & "'"
                    End If

                    ' With an empty strID2 the filter matches every ID2 of that ID, yet only the
                    ' first returned row's TOTAL is used. The result is one group's count, not a
                    ' sum: groups (A,01)=3 and (A,02)=5 yield 3 or 5, depending on which row
                    ' Select returns first.
                    Dim adrs() As DataRow = mDtSourceTable.Select(strExpr)
                    If adrs.Length Then
                        intCount = Validation.ToInteger(adrs(0)("TOTAL"))
                    End If
                End If
                Return intCount
            End Get
        End Property
    End Class
End Class
End Namespace
