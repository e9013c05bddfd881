Imports System.Data.OleDb

Imports gecko.runtime
Imports gecko.runtime.Translation
Imports gecko.runtime.DataLayer

Namespace Registerkontrolle
Partial Public Class Notizen

#Region "Const |Class level property not Overridable"
    ''' <summary>
    ''' cTableName and pt are shared with the nested classes as well. Every DataLayer call in this
    ''' class passes pt, which fixes the provider to SQL Server.
    ''' </summary>
    Private Const cTableName As String = "Notiz"
    Private Shared pt As ProviderType = ProviderType.SqlServer
#End Region

#Region " Properties Module Level "

    ''' <summary>
    ''' Maps a GruppeCd to the stored GRUPPE text. Fälle, and any value not listed, falls through to
    ''' Gruppe.Fälle ("Pendenz").
    ''' </summary>
    Private Shared ReadOnly Property GruppenID(gruppenCd As GruppeCd) As String
        Get
            Dim strID As String = Gruppe.Fälle
            If gruppenCd = GruppeCd.Baugesuch Then
                strID = Gruppe.Baugesuche
            ElseIf gruppenCd = GruppeCd.Geschäft Then
                strID = Gruppe.Geschäfte
            ElseIf gruppenCd = GruppeCd.Anlage Then
                strID = Gruppe.Anlagen
            ElseIf gruppenCd = GruppeCd.Veranstaltung Then
                strID = Gruppe.Veranstaltung
            End If
            Return strID
        End Get
    End Property

    ''' <summary>
    ''' Checks by ItemID alone, using the literal "ItemID", which equals DefTbl.ItemID.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal itemID As String, ByVal connectString As String) As Boolean
        Get
            Dim strFields As String() = New String() {"ItemID"}
            Dim strValues As String() = New String() {itemID}

            Dim blnResult As Boolean = RowIsAdded(cTableName,
                                            strFields, strValues,
                                            connectString, pt, False)
            Return blnResult
        End Get
    End Property

    ''' <summary>
    ''' Builds aligned field/value arrays for RowIsAdded. LC must always equal "N", so entries
    ''' carrying any other LC value count as absent.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strModulID As String, ByVal strGruppe As String, ByVal strID As String, ByVal strID2 As String,
                                                ByVal strDatum As String, ByVal areaID As String, ByVal connectString As String) As Boolean
        Get
            Dim strFields As String() = New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.DATUM, DefTbl.LC}
            Dim strValues As String() = New String() {strModulID, strGruppe, strID, strDatum, "N"}

            If strID2.Length <> 0 Then
                ' ReDim Preserve with the old Length as the new upper bound grows each array by
                ' exactly one slot, keeping fields and values aligned. For example, 5 fields
                ' become 6 with ID2, then 7 when ANBU adds AREAID.
                ReDim Preserve strFields(strFields.Length)
                ReDim Preserve strValues(strValues.Length)
                strFields(strFields.Length - 1) = DefTbl.ID2
                strValues(strValues.Length - 1) = strID2
            End If
            If strModulID = "ANBU" Then
                ReDim Preserve strFields(strFields.Length)
                ReDim Preserve strValues(strValues.Length)
                strFields(strFields.Length - 1) = DefTbl.AREAID
                strValues(strValues.Length - 1) = areaID
            End If

            Dim blnResult As Boolean = RowIsAdded(cTableName,
                                            strFields, strValues,
                                            connectString, pt, False)
            Return blnResult
        End Get
    End Property

#End Region

#Region " Class Level Methods Permanent "

    ''' <summary>
    ''' BAKO maps to Dossier, ANBU to Anlage, and every other module code, EVENT included, to
    ''' Pendenz. Both the count query and the list query use this, so their group filters agree.
    ''' </summary>
    Public Shared Function GetGruppenIdForWindowsModul(modulID As String) As String
        Dim strGruppenID As String = GruppenID(Notizen.GruppeCd.Fälle)
        If modulID = "BAKO" Then
            strGruppenID = GruppenID(GruppeCd.Baugesuch)
        ElseIf modulID = "ANBU" Then
            strGruppenID = GruppenID(GruppeCd.Anlage)
        End If
        Return strGruppenID
    End Function

    ''' <summary>
    ''' A read-only property that runs a new query on every access. Rows flagged LC='J' are always
    ''' excluded.
    ''' </summary>
    Public Shared ReadOnly Property GetItems_ForWindows(modulID As String, id As String, id2 As String,
                            areaID As String, connectString As String,
                            Optional sortDescending As Boolean = False, Optional onlyCurrent As Boolean = False) As DataTable
        Get

            Dim strGruppenId As String = GetGruppenIdForWindowsModul(modulID)

            Dim strSql As String = "SELECT * FROM " & cTableName
            strSql += " WHERE " & DefTbl.MODUL & "='" & Replace(modulID, "'", "''") & "'"
            strSql += " AND " & DefTbl.GRUPPE & "='" & strGruppenId & "'"
            If id.Length <> 0 Then
                strSql += " AND " & DefTbl.ID & "='" & Replace(id, "'", "''") & "'"
            End If
            If id2.Length <> 0 Then
                strSql += " AND " & DefTbl.ID2 & "='" & Replace(id2, "'", "''") & "'"
            End If
            If modulID = "ANBU" Then
                strSql += " AND " & DefTbl.AREAID & "='" & Replace(areaID, "'", "''") & "'"
            End If

            strSql += " AND " & DefTbl.LC & "<>'J'"

            If onlyCurrent Then
                ' yyyy.MM.dd strings sort in the same order as the dates they encode, so the >=
                ' string comparison on DATSORT keeps notes dated from three days before today
                ' onward.
                Dim strDateFrom As String = DateTime.Today.AddDays(-3).ToString("yyyy.MM.dd")
                strSql += " AND " & DefTbl.DATSORT & ">='" & strDateFrom & "'"
            End If

            strSql += " ORDER BY " & DefTbl.ID & "," & DefTbl.ID2 & "," & DefTbl.DATSORT
            ' DESC applies only to DATSORT; ID and ID2 stay ascending.
            If sortDescending Then strSql += " DESC"

            Dim adtItem As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            Return adtItem
        End Get
    End Property

    ''' <summary>
    ''' The delete filter omits GRUPPE and DATUM, so it targets entries by module and key rather
    ''' than one dated note. Validation messages return through the same string as database errors.
    ''' </summary>
    Public Shared Function Delete(pModulID As String, pID As String, pID2 As String,
                            pAreaID As String, connectString As String) As String

        If pModulID.Length = 0 Then Return "MODUL nicht definiert"
        If pID.Length = 0 Then Return "ID nicht definiert"

        ' For EVENT, ID2 is always "00", replacing whatever the caller passed.
        If pModulID = "EVENT" Then
            pID2 = "00"
        Else
            If pID2.Length = 0 Then Return "ID2 nicht definiert"
        End If


        ' AREAID is required, and used in the filter, only for ANBU.
        If pModulID = "ANBU" And pAreaID.Length = 0 Then Return "AREAID nicht definiert"


        Dim aResult As DbOperationResult

        If pModulID = "ANBU" Then
            aResult = DataLayer.DeleteRow(cTableName,
                                        New String() {DefTbl.MODUL, DefTbl.ID, DefTbl.ID2, DefTbl.AREAID},
                                        New String() {pModulID, pID, pID2, pAreaID},
                                        connectString, pt)
        Else
            aResult = DataLayer.DeleteRow(cTableName,
                                        New String() {DefTbl.MODUL, DefTbl.ID, DefTbl.ID2}, New String() {pModulID, pID, pID2},
                                        connectString, pt)
        End If


        Return aResult.ErrorMessage
    End Function
    ''' <summary>
    ''' Löscht den Eintrag mit den angegebenen Schlüsselwerten
    ''' </summary>
    ''' <param name="strModulID">Pflicht</param>
    ''' <param name="strGruppe">Pflicht</param>
    ''' <param name="strID">Pflicht</param>
    ''' <param name="strID2">Pflicht</param>
    ''' <param name="strDatum">Pflicht</param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Delete(ByVal strModulID As String, ByVal strGruppe As String, ByVal strID As String, ByVal strID2 As String, ByVal strDatum As String, ByVal areaID As String, ByVal connectString As String) As String

        ' Unlike the overload above, every key column is mandatory here; the first empty one
        ' determines the message returned.
        If strModulID.Length = 0 Then Return "MODUL nicht definiert"
        If strGruppe.Length = 0 Then Return "GRUPPE nicht definiert"
        If strID.Length = 0 Then Return "ID nicht definiert"
        If strID2.Length = 0 Then Return "ID2 nicht definiert"
        If strDatum.Length = 0 Then Return "DATUM nicht definiert"

        If strModulID = "ANBU" And areaID.Length = 0 Then Return "AREAID nicht definiert"


        Dim aResult As DbOperationResult

        If strModulID = "ANBU" Then
            aResult = DataLayer.DeleteRow(cTableName,
                                        New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.ID2, DefTbl.DATUM, DefTbl.AREAID},
                                        New String() {strModulID, strGruppe, strID, strID2, strDatum, areaID},
                                        connectString, pt)
        Else
            aResult = DataLayer.DeleteRow(cTableName,
                                        New String() {DefTbl.MODUL, DefTbl.GRUPPE, DefTbl.ID, DefTbl.ID2, DefTbl.DATUM}, New String() {strModulID, strGruppe, strID, strID2, strDatum},
                                        connectString, pt)
        End If


        Return aResult.ErrorMessage
    End Function

    ''' <summary>
    ''' Löscht den Eintrag mit den angegebenen Schlüsselwerten
    ''' </summary>
    ''' <param name="pItemID">Pflicht</param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Delete(ByVal pItemID As String, ByVal connectString As String) As String

        ' Deletes by ItemID only, regardless of module or group.
        If pItemID.Length = 0 Then Return "ItemID nicht definiert"

        Dim aResult As DbOperationResult
        aResult = DataLayer.DeleteRow(cTableName,
                                        New String() {DefTbl.ItemID}, New String() {pItemID},
                                        connectString, pt)

        Return aResult.ErrorMessage
    End Function

#End Region


End Class

End Namespace
