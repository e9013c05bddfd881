' Manages records stored in Stamm with TYP B. Instance fields are written by Save, while the
' shared members read the whole row, check existence, delete and rename by ID. References live in
' the GENR column of QmsPendenz, when the database has that table. Delete refuses while an active
' reference exists, and Rename moves the references along with the Stamm ID. Multi-step results
' use a two-slot array: index 0 holds the user message and index 1 the database error, both empty
' on success.
Imports System

Namespace Karteien
  Public Class Geschäft
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer
    Public ID As String = String.Empty
    Public Bezeichnung As String = String.Empty
    Public GültigVon As String = String.Empty
    Public GültigBis As String = String.Empty

    ''' <summary>
    ''' Dummy exists because a structure needs at least one instance member beside its constants.
    ''' </summary>
    Public Structure DefTbl
      Private Dummy As String
      Public Const ID As String = "ID"
      Public Const BEZ As String = "BEZ"
      Public Const GULTIGVON As String = "GULTIGVON"
      Public Const GULTIGBIS As String = "GULTIGBIS"
      Public Const BENUTZER As String = "BENUTZER"
      Public Const MDATUM As String = "MDATUM"
    End Structure

#Region "Read"
    ''' <summary>
    ''' Returns all columns of the B row with this ID, leaving out rows whose LC is J.
    ''' </summary>
    Public Shared ReadOnly Property GetGeschäft1(ByVal geschäftID As String, ByVal connectString As String) As DataRow
      Get
        Dim strSqlCmd As String = "Select * From Stamm"
        strSqlCmd &= " Where TYP='B'"
        strSqlCmd &= " And ID='" & Basis.SqlText(geschäftID) & "'"
        strSqlCmd &= " And LC<>'J'"
        Dim dr As DataRow = gecko.runtime.DataLayer.GetDataRow(strSqlCmd, Nothing, connectString, pt, True, "", Nothing)
        Return dr
      End Get
    End Property

    ''' <summary>
    ''' Checks Stamm for the ID with TYP B and LC not J, with no area or BEREICH filter. Rename uses
    ''' it to refuse a target ID that is already taken.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
      Get
        'bei BINDESTRICH ungültig
        Dim strAreaID As String = "" 'Area
        Dim bExisting As Boolean = Karteien.Basis.IsExisting(Karteien.Basis.typeOfKartei.Stamm, strID, strAreaID, connectString, "B", "")
        Return bExisting
      End Get
    End Property

    Private Shared WithEvents ws As Object 'HERMES_VB_DLL.dlPlausi
    ''' <summary>
    ''' Reads one named Stamm column of the B row; the column name goes into the SQL unchanged.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal connectString As String) As String
      Dim strAreaID As String = "" 'Area
      Dim strValue As String = Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Stamm, strColumnBEZ, strID, strAreaID, connectString, "B", "")
      Return strValue
    End Function

#End Region
#Region "Delete"
    ''' <summary>
    ''' The reference check runs before DeleteRow, so a record still named in QmsPendenz.GENR is not
    ''' removed. DeleteRow is keyed on ID and TYP B.
    ''' </summary>
    Public Shared Function Delete(ByVal geschäftID As String, ByVal connectString As String) As String()
      Dim arrMessages() As String = {"", ""}
      If geschäftID.Length = 0 Then
        arrMessages(0) = "ID Geschäft nicht definiert."
        Return arrMessages
      End If

      'Bedingungen prüfen
      If HasReferenzItems(geschäftID, connectString) Then
        arrMessages(0) = "Bei Geschäft " & geschäftID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
        Return arrMessages
      End If

      Dim key() As String = {DefTbl.ID, "TYP"}
      Dim value() As String = {geschäftID, "B"}
      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.DeleteRow("Stamm", key, value, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        arrMessages(0) = geschäftID & " konnte in der Datenbank nicht gelöscht werden."
        arrMessages(1) = result.ErrorMessage
        Return arrMessages
      End If

      Return arrMessages
    End Function

#End Region
#Region "Update"


    ''' <summary>
    ''' Reports failures in the same way as Delete. The target ID must be free in Stamm. References
    ''' move first, then the Stamm row, which is matched whatever its LC.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal connectString As String) As String()
      'Voraussetzung: ID_NEU nicht vorhanden
      Dim arrMessages() As String = {"", ""}
      If strID_Old.Length = 0 Then
        arrMessages(0) = "ID Geschäft ALT nicht definiert."
        Return arrMessages
      End If
      If strID_New.Length = 0 Then
        arrMessages(0) = "ID Geschäft NEU nicht definiert."
        Return arrMessages
      End If
      If IsExisting(strID_New, connectString) Then
        arrMessages(0) = "Geschäft " & strID_New & " besteht bereits."
        Return arrMessages
      End If

      'Bedingungen geprüft
      Dim result As gecko.runtime.DataLayer.DbOperationResult
      Dim strCmd As String
      ' References are updated before the Stamm row. If the Stamm update then fails, QmsPendenz
      ' is set back to the old ID.
      Dim arrRefTabNamen() As String = {"QmsPendenz"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Update " & arrRefTabNamen(i)
          strCmd &= " Set GENR='" & Basis.SqlText(strID_New) & "'"
          strCmd &= " Where GENR='" & Basis.SqlText(strID_Old) & "'"
          result = gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
          If result.ErrorMessage.Length <> 0 Then
            arrMessages(0) = "Rename: GENR konnte in der Tabelle " & arrRefTabNamen(i) & " nicht aktualisiert werden."
            arrMessages(1) = result.ErrorMessage
            Return arrMessages
          End If
        End If
      Next
      strCmd = "Update Stamm"
      strCmd &= " Set ID='" & Basis.SqlText(strID_New) & "'"
      strCmd &= " Where ID='" & Basis.SqlText(strID_Old) & "'" 'ohne LC
      strCmd &= " And TYP='B'"
      result = gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        arrMessages(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
        arrMessages(1) = result.ErrorMessage
        ' Runs the reverse GENR update for each existing reference table. Its outcome does not
        ' change the returned messages, which keep the Stamm error.
        For i As Integer = 0 To arrRefTabNamen.Length - 1
          If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
            strCmd = "Update " & arrRefTabNamen(i)
            strCmd &= " Set GENR='" & Basis.SqlText(strID_Old) & "'"
            strCmd &= " Where GENR='" & Basis.SqlText(strID_New) & "'"
            gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
          End If
        Next
        Return arrMessages
      End If
      Return arrMessages
    End Function

#End Region

#Region "Helpers"
    ''' <summary>
    ''' Returns True once a table has a row with this GENR and LC not J; a non-empty GENR value
    ''' signals that row. Tables absent from the database are skipped.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal geschäftsID As String, ByVal connectString As String) As Boolean
      'Referenzen: keine Erfassungsfelder
      Dim strCmd As String
      Dim arrRefTabNamen() As String = {"QmsPendenz"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Select GENR From " & arrRefTabNamen(i)
          strCmd &= " Where GENR='" & Basis.SqlText(geschäftsID) & "'"
          strCmd &= " And LC<>'J'"
          Dim strValue As String = gecko.runtime.DataLayer.GetSingleStringValue(strCmd, Nothing, connectString, pt, "", Nothing)
          If strValue.Length <> 0 Then
            Return True
          End If
        End If
      Next
      Return False
    End Function
#End Region
    ''' <summary>
    ''' Writes BEZ and both validity dates to the row keyed by ID and TYP B and returns UpdateRow's
    ''' error text. Empty dates become - and an empty Bezeichnung takes the ID. These defaults stay
    ''' in this instance, so ID 7 saved without dates afterwards holds 7, - and -.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
      If ID.Length = 0 Or ID = "-" Or ID = "--" Then
        Return "ID nicht definiert"
      End If
      If Bezeichnung.Length = 0 Then
        Bezeichnung = ID
      End If
      If GültigVon.Length = 0 Then
        GültigVon = "-"
      End If
      If GültigBis.Length = 0 Then
        GültigBis = "-"
      End If

      Dim key() As String = {"ID", "TYP"}
      Dim keyValue() As String = {ID, "B"}

      Dim field() As String = {"BEZ", "GULTIGVON", "GULTIGBIS"}
      Dim value() As String = {Bezeichnung, GültigVon, GültigBis}

      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow("Stamm", key, keyValue, field, value, benutzerID, connectString, pt, False, False)
      Return result.ErrorMessage
    End Function

  End Class

End Namespace
