' Manages records in Stamm with TYP C, which, unlike the O and B records, are keyed by BEREICH as
' well as ID. Instance fields go through Save. The shared members check existence, map between ID
' and the GRUPPE1 code in both directions, read names, delete and rename. Every write passes the
' BEREICH. References are looked up in PenKopf by PRODUKT and BEREICH, when that table exists.
' Errors come back as text or as a two-slot array, and empty means success.
Imports System

Namespace Karteien
  Public Class Produkt
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer
    Public ID As String = String.Empty
    Public Bezeichnung As String = String.Empty
    Public Bereich As String = String.Empty
    Public GültigVon As String = String.Empty
    Public GültigBis As String = String.Empty
    ''' <summary>
    ''' Stored in column GRUPPE1, the same column that GetID searches and ArtDerArbeit reads.
    ''' </summary>
    Public codeBfsArbeit As String = String.Empty

#Region "Read"
    ''' <summary>
    ''' Basis adds the BEREICH condition for group C only when bereichID is non-empty, so an empty
    ''' area reports the ID as existing if any area has it.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
      Get
        'bei BINDESTRICH ungültig
        Dim strAreaID As String = "" 'Area
        Dim bExisting As Boolean = Karteien.Basis.IsExisting(Karteien.Basis.typeOfKartei.Stamm, strID, strAreaID, connectString, "C", bereichID)
        Return bExisting
      End Get
    End Property

    ''' <summary>
    ''' Reverse lookup: finds the ID whose GRUPPE1 equals the given code within one area and TYP C.
    ''' When several rows match, only a single value comes back.
    ''' </summary>
    Public Shared ReadOnly Property GetID(ByVal strArtDerArbeit As String, ByVal strBereichID As String, ByVal connectString As String) As String
      Get
        Dim strCmd As String = "Select ID From Stamm"
        strCmd &= " Where GRUPPE1='" & Basis.SqlText(strArtDerArbeit) & "'"
        strCmd &= " And BEREICH='" & Basis.SqlText(strBereichID) & "'"
        strCmd &= " And TYP='C'"
        strCmd &= " And LC<>'J'"
        Dim strID As String = gecko.runtime.DataLayer.GetSingleStringValue(strCmd, Nothing, connectString, pt, "", Nothing)
        Return strID
      End Get
    End Property
    Public Shared ReadOnly Property Name(ByVal id As String, ByVal bereichId As String, ByVal connectString As String) As String
      Get
        Dim strValue As String = GetValue("BEZ", id, bereichId, connectString)
        Return strValue
      End Get
    End Property
    Public Shared ReadOnly Property ArtDerArbeit(ByVal id As String, ByVal bereichID As String, ByVal connectString As String) As String
      Get
        Dim strValue As String = GetValue("GRUPPE1", id, bereichID, connectString)
        Return strValue
      End Get
    End Property


    ''' <summary>
    ''' An empty strBereichID drops the BEREICH filter in Basis.GetValue, so a row from any area may
    ''' supply the value.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal strBereichID As String, ByVal connectString As String) As String
      Dim strAreaID As String = "" 'Area
      Dim strValue As String = Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Stamm, strColumnBEZ, strID, strAreaID, connectString, "C", strBereichID)
      Return strValue
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Unlike the reads, this requires an area, so a delete always targets one ID and BEREICH pair.
    ''' The PenKopf check runs first and blocks the delete while active rows point at the record.
    ''' </summary>
    Public Shared Function Delete(ByVal produktID As String, ByVal bereichID As String, ByVal connectString As String) As String()
      Dim arrMessages() As String = {"", ""}
      If produktID.Length = 0 Then
        arrMessages(0) = "ID Produkt nicht definiert."
        Return arrMessages
      End If
      If bereichID.Length = 0 Then
        arrMessages(0) = "BEREICH Produkt nicht definiert."
        Return arrMessages
      End If

      'Bedingungen prüfen
      If HasReferenzItems(produktID, bereichID, connectString) Then
        arrMessages(0) = "Bei Produkt " & produktID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
        Return arrMessages
      End If

      ' BEREICH is part of the key, so the same ID in another area stays untouched.
      Dim key() As String = {"ID", "BEREICH", "TYP"}
      Dim value() As String = {produktID, bereichID, "C"}
      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.DeleteRow("Stamm", key, value, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        arrMessages(0) = produktID & " konnte in der Datenbank nicht gelöscht werden."
        arrMessages(1) = result.ErrorMessage
        Return arrMessages
      End If

      Return arrMessages
    End Function

#End Region
#Region "Update"


    ''' <summary>
    ''' Uses the same two-slot reporting as Delete. Checks that the new ID is free in this area
    ''' only, then updates PenKopf.PRODUKT and the Stamm ID, both limited to this BEREICH. A failure
    ''' in PenKopf returns before Stamm changes.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal bereichID As String, ByVal connectString As String) As String()
      'Voraussetzung: ID_NEU nicht vorhanden
      Dim arrMessages() As String = {"", ""}
      If strID_Old.Length = 0 Then
        arrMessages(0) = "ID Produkt ALT nicht definiert."
        Return arrMessages
      End If
      If strID_New.Length = 0 Then
        arrMessages(0) = "ID Produkt NEU nicht definiert."
        Return arrMessages
      End If
      If bereichID.Length = 0 Then
        arrMessages(0) = "BEREICH Produkt nicht definiert."
        Return arrMessages
      End If
      If IsExisting(strID_New, bereichID, connectString) Then
        arrMessages(0) = "Produkt " & strID_New & " besteht bereits."
        Return arrMessages
      End If

      'Bedingungen geprüft
      Dim result As gecko.runtime.DataLayer.DbOperationResult
      Dim strCmd As String
      Dim arrRefTabNamen() As String = {"PenKopf"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Update " & arrRefTabNamen(i)
          strCmd &= " Set PRODUKT='" & Basis.SqlText(strID_New) & "'"
          strCmd &= " Where PRODUKT='" & Basis.SqlText(strID_Old) & "'"
          strCmd &= " And BEREICH='" & Basis.SqlText(bereichID) & "'"
          result = gecko.runtime.DataLayer.ExecuteSqlCommand(strCmd, connectString, pt)
          If result.ErrorMessage.Length <> 0 Then
            arrMessages(0) = "Rename: PRODUKT konnte in der Tabelle " & arrRefTabNamen(i) & " nicht aktualisiert werden."
            arrMessages(1) = result.ErrorMessage
            Return arrMessages
          End If
        End If
      Next
      strCmd = "Update Stamm"
      strCmd &= " Set ID='" & Basis.SqlText(strID_New) & "'"
      strCmd &= " Where ID='" & Basis.SqlText(strID_Old) & "'" 'ohne LC
      strCmd &= " And TYP='C'"
      strCmd &= " And BEREICH='" & Basis.SqlText(bereichID) & "'"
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
    ''' Returns True once PenKopf has a row with this PRODUKT and BEREICH whose LC is not J. A
    ''' missing table means no references.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal produktID As String, ByVal bereichID As String, ByVal connectString As String) As Boolean
      'Referenzen: keine Erfassungsfelder
      Dim strCmd As String
      Dim arrRefTabNamen() As String = {"PenKopf"}
      For i As Integer = 0 To arrRefTabNamen.Length - 1
        If gecko.runtime.DataLayer.DbTableExists(arrRefTabNamen(i), connectString, pt, "LC") Then
          strCmd = "Select LC From " & arrRefTabNamen(i)
          strCmd &= " Where PRODUKT='" & Basis.SqlText(produktID) & "'"
          strCmd &= " And BEREICH='" & Basis.SqlText(bereichID) & "'"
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
    ''' Rejects an empty, - or -- ID or Bereich before any database call, then writes BEZ, the dates
    ''' and GRUPPE1 to the row keyed by ID, BEREICH and TYP C. An empty Bezeichnung becomes the ID,
    ''' and empty dates and codeBfsArbeit become -. These defaults stay in the instance, so ID P1
    ''' saved with only an area reads back Bezeichnung P1 and codeBfsArbeit -.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
      If ID.Length = 0 Or ID = "-" Or ID = "--" Then
        Return "ID nicht definiert"
      End If
      If Me.Bereich.Length = 0 Or Me.Bereich = "-" Or Me.Bereich = "--" Then
        Return "BEREICH nicht definiert"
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
      If codeBfsArbeit.Length = 0 Then
        codeBfsArbeit = "-"
      End If
      Dim key() As String = {"ID", "BEREICH", "TYP"}
      Dim keyValue() As String = {ID, Me.Bereich, "C"}

      Dim field() As String = {"BEZ", "GULTIGVON", "GULTIGBIS", "GRUPPE1"}
      Dim value() As String = {Bezeichnung, GültigVon, GültigBis, codeBfsArbeit}

      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow("Stamm", key, keyValue, field, value, benutzerID, connectString, pt, False, False)
      Return result.ErrorMessage
    End Function

  End Class

End Namespace
