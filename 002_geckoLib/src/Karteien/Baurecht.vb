' Maintains Baurecht link rows that tie a MODUL and an area ID either to an address (group
' Amtsstelle) or to an internal code of group BAUAUFGABE (group Aufgabe). GetItems runs the query
' that GetSql builds for the chosen group. Save adds and Delete removes one link, identified by
' MODUL, ID, ID2 and GRUPPE. Errors are returned as text, and empty text means success.
Imports System

Namespace Karteien
  Public Class Baurecht
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Selects which kind of link a call handles; BaurechtGruppe holds the text stored for each
    ''' value in Baurecht.GRUPPE.
    ''' </summary>
    Public Enum BaurechtCd
      Amtsstelle
      Aufgabe
    End Enum

    ''' <summary>
    ''' A Visual Basic structure needs at least one instance member, so dummy sits beside the
    ''' constants.
    ''' </summary>
    Public Structure BaurechtGruppe
      Dim dummy As String
      Public Const Amtsstelle As String = "Amtsstelle"
      Public Const Aufgabe As String = "Aufgabe"
    End Structure

    Public Shared Function GetItems(ByVal pModulID As String, ByVal bereichID As String, ByVal gruppe As BaurechtCd, ByVal connectString As String) As DataTable
      Dim strSQL As String = GetSql(pModulID, bereichID, gruppe)
      Dim dt As DataTable = gecko.runtime.DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
      Return dt
    End Function

    ''' <summary>
    ''' Amtsstelle joins Adresse on ID2 and returns address columns sorted by BEZ1. Any other value
    ''' joins MyInternCode and returns only ID and BEZ, unsorted. Both queries alias ID2 as ID, so
    ''' callers read the same column name.
    ''' </summary>
    Private Shared Function GetSql(ByVal pModulID As String, ByVal bereichID As String, ByVal gruppe As BaurechtCd) As String

      Dim strSQL As String
      If gruppe = BaurechtCd.Amtsstelle Then
        strSQL = "SELECT Baurecht.ID2 As ID, Adresse.BEZ1 As BEZ, Adresse.BEZ2, "
        strSQL &= "Adresse.STRASSE, Adresse.PLZ, Adresse.ORT"
        strSQL &= " From Baurecht, Adresse"
        strSQL &= " Where (Baurecht.ID2=Adresse.ID)"
        strSQL &= " And Baurecht.MODUL='" & Basis.SqlText(pModulID) & "'"
        strSQL &= " And Baurecht.ID='" & Basis.SqlText(bereichID) & "'"
        strSQL &= " And Baurecht.GRUPPE='" & BaurechtGruppe.Amtsstelle & "'"
        strSQL &= " And Baurecht.LC<>'J'"
        strSQL &= " Order By Adresse.BEZ1"
      Else
        strSQL = "SELECT Baurecht.ID2 As ID, MyInternCode.BEZ"
        strSQL &= " FROM Baurecht, MyInternCode"
        strSQL &= " Where (Baurecht.ID2=MyInternCode.ID)"
        strSQL &= " And Baurecht.MODUL='" & Basis.SqlText(pModulID) & "'"
        strSQL &= " And MyInternCode.GRUPPE='BAUAUFGABE'"
        strSQL &= " And Baurecht.ID='" & Basis.SqlText(bereichID) & "'"
        strSQL &= " And Baurecht.GRUPPE='" & BaurechtGruppe.Aufgabe & "'"
        strSQL &= " And Baurecht.LC<>'J'"
      End If

      Return strSQL
    End Function

    Public Shared Function Delete(ByVal pModulID As String, ByVal bereichID As String, ByVal adressID As String, ByVal gruppe As BaurechtCd, ByVal connectString As String) As String
      If pModulID.Length = 0 Then
        Return "MODUL nicht definiert"
      End If
      If bereichID.Length = 0 Then
        Return "ID nicht definiert"
      End If
      If adressID.Length = 0 Then
        Return "ID2 nicht definiert"
      End If

      Dim key() As String = {"MODUL", "ID", "ID2", "GRUPPE"}
      ' GRUPPE starts as Amtsstelle and changes only for Aufgabe, so the enum value picks which
      ' kind of link is removed.
      Dim value() As String = {pModulID, bereichID, adressID, BaurechtGruppe.Amtsstelle}
      If gruppe = BaurechtCd.Aufgabe Then
        value(3) = BaurechtGruppe.Aufgabe
      End If
      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.DeleteRow("Baurecht", key, value, connectString, pt)

      Return result.ErrorMessage
    End Function
    Public Shared Function Save(ByVal pModulID As String, ByVal bereichID As String, ByVal adressID As String, ByVal gruppe As BaurechtCd, ByVal benutzerID As String, ByVal connectString As String) As String
      If pModulID.Length = 0 Then
        Return "MODUL nicht definiert"
      End If
      If bereichID.Length = 0 Then
        Return "ID nicht definiert"
      End If
      If adressID.Length = 0 Then
        Return "ID2 nicht definiert"
      End If
      Dim key() As String = {"MODUL", "ID", "ID2", "GRUPPE"}
      Dim value() As String = {pModulID, bereichID, adressID, BaurechtGruppe.Amtsstelle}
      If gruppe = BaurechtCd.Aufgabe Then
        value(3) = BaurechtGruppe.Aufgabe
      End If

      ' When RowIsAdded reports the four key values, nothing is written and an empty string comes
      ' back, so a repeated save does not fail. AddRow receives only the key columns.
      If gecko.runtime.DataLayer.RowIsAdded("Baurecht", key, value, connectString, pt, False) Then
        Return ""
      End If

      Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.AddRow("Baurecht", key, value, benutzerID, connectString, pt, False)
      Return result.ErrorMessage
    End Function

  End Class

End Namespace
