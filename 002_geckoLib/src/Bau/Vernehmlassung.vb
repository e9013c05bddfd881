' Reads and maintains consultation entries in the PenVern table, which are rows of TYP E keyed by
' case ID, ZNR and address ID. The two GetItems overloads return either full rows or a display
' table with German column headings, and GetList returns only the IDs, all sorted by BEZ. Delete
' removes one entry after checking its keys. Update writes dates, notes and outcome and copies the
' contact's name and postal fields when the address is found; it edits the row if the key exists
' and adds it otherwise. Errors come back as strings, and empty means success.
Imports gecko.lib.Runtime

Namespace Bau
Public Class Vernehmlassung
   Private Const cTableName As String = "PenVern"

   Public Shared Function GetItems(fallID As String, fallZNR As String, adressID As String,
                                   connectString As String) As DataTable
      Dim sql As String
      Dim tb As DataTable

      sql = ""
      sql = "SELECT * FROM PenVern"
      sql = sql & " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And TYP='E'"
      ' An empty address ID drops this filter, returning every E row of the case.
      If adressID.Length <> 0 Then sql = sql & " And ID='" & Replace(adressID, "'", "''") & "'"
      sql = sql & " Order By BEZ"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function

   Public Shared Function GetItems(fallID As String, fallZNR As String, connectString As String) _
          As DataTable
      Dim sql As String
      Dim tb As DataTable

      sql = ""
      ' Columns are aliased to readable headings so the table can be shown directly.
      sql = "SELECT BEZ As Amtsstelle, VERSANDT As [Versand am], "
      sql = sql & " RETOURDT As [Stellungnahme], BUCHTXT As Bemerkungen"
      sql = sql & " FROM PenVern"
      sql = sql & " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And TYP='E'"
      sql = sql & " Order By BEZ"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function

   Public Shared Function GetList(fallID As String, fallZNR As String, connectString As String) _
          As ArrayList
      Dim sql As String
      Dim al As ArrayList

      sql = ""
      sql = "Select ID From PenVern"
      sql = sql & " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And TYP='E'"
      sql = sql & " Order By BEZ"
      ' Rows are ordered by BEZ, so the IDs come back in the same order as the GetItems tables.
      al = Gecko.lib.Data.Db.LoadDataArray(sql, connectString)

      Return al
   End Function

   Public Shared Function Delete(fallID As String, fallZNR As String, adressID As String,
                                 connectString As String) As String
      ' Bounds of 3 give four slots, one per key column.
      Dim keyName(3) As String
      Dim keyValue(3) As String
      Dim err As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Prüfen Input
      If fallID.Length = 0 Then
         Return "FallID nicht definiert"
      End If
      If fallZNR.Length = 0 Then
         Return "FallZNR nicht definiert"
      End If
      If adressID.Length = 0 Then
         Return "ID Kontakt nicht definiert."
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Löschen
      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"
      keyName(3) = "TYP"

      keyValue(0) = fallID
      keyValue(1) = fallZNR
      keyValue(2) = adressID
      ' TYP is fixed to E so only consultation rows of this address can be removed.
      keyValue(3) = "E"

      err = String.Empty
      err = Gecko.lib.Data.Db.RecDel(Vernehmlassung.cTableName, keyName, keyValue, connectString)
      Return err
   End Function

   '---------------------------------------------------------------------------------------------Update
   Public Shared Function Update(fallID As String,
                                 fallZNR As String,
                                 adressID As String,
                                 datumVersand As String,
                                 datumRetour As String,
                                 notizen As String,
                                 verfahrensAusgang As String,
                                 benutzerID As String,
                                 connectString As String) As String

      Dim err As String
      Dim keyName(), keyValue() As String
      Dim fldName(), fldValue() As String
      Dim akku As Karteien.Adresse.Item

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
      err = String.Empty
      ' An empty address ID makes the call a no-op that reports success.
      If adressID.Length = 0 Then Return err

      akku = Gecko.lib.Karteien.Adresse.GetItem(adressID, connectString)

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Vorbereiten
      keyName = New String() {"FALLID", "ZNR", "ID", "TYP"}
      keyValue = New String() {fallID, fallZNR, adressID, "E"}

      ' Fifteen slots hold the ten entry fields plus five address fields. When the address is not
      ' found, only ten are kept, so BEZ through ORT are neither written on add nor overwritten on
      ' edit.
      ReDim fldName(14)
      ReDim fldValue(14)
      If akku Is Nothing Then
         ReDim fldName(9)
         ReDim fldValue(9)
      End If

      fldName(0) = "FALLID"
      fldName(1) = "ZNR"

      fldName(2) = "TYP"
      fldName(3) = "ID"
      fldName(4) = "VERSANDT"
      fldName(5) = "VERSAND"
      fldName(6) = "RETOURDT"
      fldName(7) = "RETOUR"

      fldName(8) = "BUCHTXT"
      fldName(9) = "AUSGANG"

      fldValue(0) = fallID
      fldValue(1) = fallZNR

      fldValue(2) = "E"
      fldValue(3) = adressID

      ' A parseable date is stored as day.month.year with a four-digit year and the flag J.
      ' Anything else stores "-" with flag N, so an unparsable value clears the date rather than
      ' failing.
      If Runtime.Check.IsDate(datumVersand) = True Then
         fldValue(4) = CDate(datumVersand).ToString("dd.MM.yyyy")
         fldValue(5) = "J"
      Else
         fldValue(4) = "-"
         fldValue(5) = "N"
      End If

      If Runtime.Check.IsDate(datumRetour) = True Then
         fldValue(6) = CDate(datumRetour).ToString("dd.MM.yyyy")
         fldValue(7) = "J"
      Else
         fldValue(6) = "-"
         fldValue(7) = "N"
      End If

      fldValue(8) = notizen
      fldValue(9) = verfahrensAusgang

      If akku IsNot Nothing Then
         fldName(10) = "BEZ"
         fldName(11) = "BEZ1"
         fldName(12) = "STRASSE"
         fldName(13) = "PLZ"
         fldName(14) = "ORT"

         fldValue(10) = akku.FullName
         fldValue(11) = akku.Zusatz1
         fldValue(12) = akku.Strasse
         fldValue(13) = akku.PLZ
         fldValue(14) = akku.Ort
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Hinzufügen oder Erneuern Neu
      If Gecko.lib.Data.Db.RecIsAdded(cTableName, keyName, keyValue, connectString, Nothing) Then
         err = Gecko.lib.Data.Db.RecEdit(cTableName, fldName, fldValue, keyName, keyValue, benutzerID,
                                         connectString, False)
      Else
         err = Gecko.lib.Data.Db.RecAdd(cTableName, fldName, fldValue, benutzerID, connectString, False)
      End If

      Return err

   End Function
End Class
End Namespace
