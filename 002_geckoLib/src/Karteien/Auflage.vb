' Manages records of TYP O in the shared Stamm table. An Item instance writes BEZ, validity dates
' and VIEWORDER, while the shared members check existence, read BEZ or INFO, write INFO, delete
' and rename by ID. Reads go through Basis with group O and no area or BEREICH filter, so lookups
' match on ID and TYP alone. Delete and Rename first look in PenAufl, when the database has that
' table, for rows carrying the same ID. Errors come back as text, and empty text means success.
Imports System

Namespace Karteien
  Public Class Auflage
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Holds the editable fields of one O record. Empty fields are stored as they are, except
    ''' Bezeichnung, which Save fills from ID.
    ''' </summary>
    Public Class Item
      Public ID As String = String.Empty
      Public Bezeichnung As String = String.Empty
      Public GültigVon As String = String.Empty
      Public GültigBis As String = String.Empty
      Public ViewOrder As String = ""

      ''' <summary>
      ''' Writes the fields to the Stamm row keyed by ID and TYP O and returns UpdateRow's error
      ''' text, which is empty on success. An empty ID, - or -- is rejected before any database
      ''' call. An empty Bezeichnung is overwritten on this instance, so after saving ID A1 with no
      ''' name the field itself reads A1.
      ''' </summary>
      Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
        If ID.Length = 0 Or ID = "-" Or ID = "--" Then
          Return "ID nicht definiert"
        End If
        If Bezeichnung.Length = 0 Then
          Bezeichnung = ID
        End If

        Dim key() As String = {"ID", "TYP"}
        Dim keyValue() As String = {ID, "O"}

        Dim field() As String = {"BEZ", "GULTIGVON", "GULTIGBIS", "VIEWORDER"}
        Dim value() As String = {Bezeichnung, GültigVon, GültigBis, ViewOrder}

        Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow("Stamm", key, keyValue, field, value, benutzerID, connectString, pt, False, False)
        Return result.ErrorMessage
      End Function

    End Class

#Region "Read"
    ''' <summary>
    ''' True when Basis finds a Stamm row with this ID, TYP O and LC other than J. Rename relies on
    ''' this check to keep the new ID unique.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
      Get
        'bei BINDESTRICH ungültig
        Dim strAreaID As String = "" 'Area
        Dim bExisting As Boolean = Karteien.Basis.IsExisting(Karteien.Basis.typeOfKartei.Stamm, strID, strAreaID, connectString, "O", "")
        Return bExisting
      End Get
    End Property

    Public Shared ReadOnly Property Bezeichnung(ByVal strID As String, ByVal connectString As String) As String
      Get
        Dim strValue As String = GetValue("BEZ", strID, connectString)
        Return strValue
      End Get
    End Property

    ''' <summary>
    ''' Reads the INFO column, which AddSpezifikation writes.
    ''' </summary>
    Public Shared ReadOnly Property Spezifikation(ByVal strID As String, ByVal connectString As String) As String
      Get
        Dim strValue As String = GetValue("INFO", strID, connectString)
        Return strValue
      End Get
    End Property

    ''' <summary>
    ''' The column name is inserted into the SQL unchanged, so callers pass only real Stamm column
    ''' names.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal connectString As String) As String
      Dim strAreaID As String = "" 'Area
      Dim strValue As String = Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Stamm, strColumnBEZ, strID, strAreaID, connectString, "O", "")
      Return strValue
    End Function

#End Region
#Region "Delete"

    ''' <summary>
    ''' Returns two slots: index 0 holds a message for the user and index 1 the database error when
    ''' DeleteRow failed; both empty means the row was removed. The reference check runs first, so a
    ''' row still used in PenAufl is not deleted.
    ''' </summary>
    Public Shared Function Delete(ByVal auflageID As String, ByVal connectString As String) As String()
      Dim arrMessages() As String = {"", ""}
      If auflageID.Length = 0 Then
        arrMessages(0) = "ID Auflage nicht definiert."
        Return arrMessages
      End If

      'Bedingungen prüfen
      If HasReferenzItems(auflageID, connectString) Then
        arrMessages(0) = "Bei Auflage " & auflageID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
        Return arrMessages
      End If

      Dim key() As String = {"ID", "TYP"}
      Dim value() As String = {auflageID, "O"}
      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.DeleteRow("Stamm", key, value, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        arrMessages(0) = auflageID & " konnte in der Datenbank nicht gelöscht werden."
        arrMessages(1) = result.ErrorMessage
        Return arrMessages
      End If

      Return arrMessages
    End Function

#End Region
#Region "Update"

    ''' <summary>
    ''' Stores value in INFO of the O row without touching BEZ or the dates. Only an empty ID is
    ''' rejected here, while Item.Save also rejects - and --.
    ''' </summary>
    Public Shared Function AddSpezifikation(ByVal auflageID As String, ByVal value As String, ByVal benutzerID As String, ByVal connectString As String) As String
      If auflageID.Length = 0 Then
        Return "ID Auflage nicht definiert."
      End If

      'Bedingungen prüfen

      Dim key() As String = {"ID", "TYP"}
      Dim keyValue() As String = {auflageID, "O"}

      Dim field() As String = {"INFO"}
      Dim fieldValue() As String = {value}

      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow("Stamm", key, keyValue, field, fieldValue, benutzerID, connectString, pt, False, False)
      Return result.ErrorMessage
    End Function

    ''' <summary>
    ''' Reports in the same two-slot array as Delete. The new ID must not exist yet. Reference
    ''' tables are updated first, and an error there returns before Stamm is touched.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal connectString As String) As String()
      'Voraussetzung: ID_NEU nicht vorhanden
      Dim arrMessages() As String = {"", ""}
      If strID_Old.Length = 0 Then
        arrMessages(0) = "ID Auflage ALT nicht definiert."
        Return arrMessages
      End If
      If strID_New.Length = 0 Then
        arrMessages(0) = "ID Auflage NEU nicht definiert."
        Return arrMessages
      End If
      If IsExisting(strID_New, connectString) Then
        arrMessages(0) = "Auflage " & strID_New & " besteht bereits."
        Return arrMessages
      End If

      'Bedingungen geprüft
      Dim result As gecko.runtime.DataLayer.DbOperationResult
      Dim strCmd As String
      ' Each table is updated only when DbTableExists reports it, so a database without PenAufl
      ' renames just the Stamm row.
      Dim arrRefTabNamen() As String = {"PenAufl"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Update " & arrRefTabNamen(i)
          strCmd &= " Set ID='" & Basis.SqlText(strID_New) & "'"
          strCmd &= " Where ID='" & Basis.SqlText(strID_Old) & "'"
          result = gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
          If result.ErrorMessage.Length <> 0 Then
            arrMessages(0) = "Rename: ID konnte in der Tabelle " & arrRefTabNamen(i) & " nicht aktualisiert werden."
            arrMessages(1) = result.ErrorMessage
            Return arrMessages
          End If
        End If
      Next
      strCmd = "Update Stamm"
      strCmd &= " Set ID='" & Basis.SqlText(strID_New) & "'"
      strCmd &= " Where ID='" & Basis.SqlText(strID_Old) & "'" 'ohne LC
      strCmd &= " And TYP='O'"
      result = gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        arrMessages(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
        arrMessages(1) = result.ErrorMessage
        Return arrMessages
      End If
      Return arrMessages
    End Function

#End Region

#Region "Helpers"
    ''' <summary>
    ''' Returns True as soon as a table has a row with this ID whose LC is not J; the non-empty LC
    ''' string stands for a found row. Tables that are absent count as having no references.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal auflageID As String, ByVal connectString As String) As Boolean
      'Referenzen: keine Erfassungsfelder
      Dim strCmd As String
      Dim arrRefTabNamen() As String = {"PenAufl"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Select LC From " & arrRefTabNamen(i)
          strCmd &= " Where ID='" & Basis.SqlText(auflageID) & "'"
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

  End Class

End Namespace
