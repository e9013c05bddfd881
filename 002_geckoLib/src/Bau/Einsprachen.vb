Imports gecko.lib.Runtime

Namespace Bau
''' <summary>
''' Objections and statements, stored in PenEins with TYP 'P'. STNAHME '1' marks a statement and '0'
''' marks an objection.
''' </summary>
Public Class Einsprachen
   ''' <summary>
   ''' The inner join on Adresse drops rows whose ID has no address record. Objections come before
   ''' statements, because STNAHME is sorted first, then by name.
   ''' </summary>
   Public Shared Function GetItems(fallID As String, fallZNR As String, adressID As String,
                                   connectString As String) As DataTable
      Dim sql As String
      Dim tb As DataTable

      ' Adresse.REFID is returned next to every PenEins column, so callers get the address
      ' reference without a second query.
      sql = "Select PenEins.*, Adresse.REFID"
      sql = sql & " From PenEins, Adresse"
      sql = sql & " Where (PenEins.ID=Adresse.ID)"
      sql = sql & " And PenEins.FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And PenEins.ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And PenEins.TYP='P'"
      ' An empty adressID adds no filter and returns every type P row of the case.
      If adressID.Length <> 0 Then sql = sql & " And PenEins.ID='" & Replace(adressID, "'", "''") & "'"
      sql = sql & " Order By PenEins.STNAHME, PenEins.BEZ"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function
   '------------------------------------------------------------------------------------------GetItems
   Public Shared Function GetItems(fallID As String, fallZNR As String, pNurStellungnahmen As Boolean,
                                   connectString As String) As DataTable
      Dim sql As String
      Dim tb As DataTable

      ' This display overload returns four renamed columns. Each call returns only one kind:
      ' statements when pNurStellungnahmen is True, objections otherwise.
      sql = "Select PenEins.BEZ As Name, PenEins.EINGANGDT As [Eingang am], "
      sql = sql & "PenEins.ERLEDIGTDT As [Erledigt am], PenEins.BUCHTXT As Bemerkungen"
      sql = sql & " From PenEins, Adresse"
      sql = sql & " Where (PenEins.ID=Adresse.ID)"
      sql = sql & " And PenEins.FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And PenEins.ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And PenEins.TYP='P'"
      If pNurStellungnahmen = True Then
         sql = sql & " And PenEins.STNAHME='1'"
      Else
         sql = sql & " And PenEins.STNAHME='0'"
      End If
      sql = sql & " Order By PenEins.BEZ"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function
   '--------------------------------------------------------------------------------------------Delete
   Public Shared Function Delete(fallID As String, fallZNR As String, adressID As String,
                                 connectString As String) As String
      ' TYP is a fourth key part fixed to "P", so only the type P row of this contact in this case
      ' is deleted. Rows with the same ID and another TYP stay.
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
      keyValue(3) = "P"

      err = String.Empty
      err = Gecko.lib.Data.Db.RecDel("PenEins", keyName, keyValue, connectString)
      Return err
   End Function

   '------------------------------------------------------------------------------------------------Add
   Public Shared Function Add(fallID As String,
                              fallZNR As String,
                              adressID As String,
                              datumEingang As String,
                              datumErledigt As String,
                              notizen As String,
                              nurStellungnahme As Boolean,
                              verfahrensAusgang As String,
                              benutzerID As String,
                              connectString As String) As String

      Dim err As String
      Dim keyName(), keyValue() As String
      Dim fldName(), fldValue() As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Check Input
      If fallID.Length = 0 Then
         ' fallID and fallZNR are checked before the contact ID, so an empty case key is reported
         ' first.
         Return "FallID nicht definiert"
      End If
      If fallZNR.Length = 0 Then
         Return "FallZNR nicht definiert"
      End If
      ' As in Auflagen.Add, "-" and "--" mean no selection and end in the error below.
      If adressID = "-" Or adressID = "--" Then
         adressID = String.Empty
      End If
      If adressID.Length = 0 Then
         Return "ID Kontakt nicht definiert."
      End If

      ' An empty note is stored as "-".
      If notizen.Length = 0 Then
         notizen = "-"
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Vorbereiten
      Dim akku As Karteien.Adresse.Item
      ' The address is loaded before the arrays are sized, because whether it was found decides
      ' between 15 and 10 fields.
      akku = Gecko.lib.Karteien.Adresse.GetItem(adressID, connectString)

      keyName = New String() {"FALLID", "ZNR", "ID", "TYP"}
      keyValue = New String() {fallID, fallZNR, adressID, "P"}

      ' ReDim without Preserve creates new, empty arrays. Shrinking to 10 when akku is Nothing
      ' therefore loses nothing, since the fields are filled only afterwards.
      ReDim fldName(14)
      ReDim fldValue(14)
      If akku Is Nothing Then
         ReDim fldName(9)
         ReDim fldValue(9)
      End If

      fldName(0) = "FALLID"
      fldName(1) = "ZNR"
      ' The two field arrays are paired by index. Here TYP is at 2 and ID at 3, the reverse of
      ' their order in keyName and keyValue.
      fldName(2) = "TYP"
      fldName(3) = "ID"
      fldName(4) = "EINGANGDT"
      fldName(5) = "ERLEDIGTDT"
      fldName(6) = "ERLEDIGT"
      fldName(7) = "BUCHTXT"
      fldName(8) = "STNAHME"
      fldName(9) = "AUSGANG"

      fldValue(0) = fallID
      fldValue(1) = fallZNR
      fldValue(2) = "P"
      fldValue(3) = adressID

      ' The receipt date has no J/N flag, unlike the completion date. It is "-" when missing or
      ' not a valid date.
      fldValue(4) = "-"
      If Runtime.Check.IsDate(datumEingang) = True Then
         fldValue(4) = CDate(datumEingang).ToString("dd.MM.yyyy")
      End If

      If Runtime.Check.IsDate(datumErledigt) = True Then
         fldValue(5) = CDate(datumErledigt).ToString("dd.MM.yyyy")
         ' Only the completion date gets a J/N flag, in ERLEDIGT. This matches
         ' UpdateDatumErledigung, which sets ERLEDIGT to 'J' together with the date.
         fldValue(6) = "J"
      Else
         fldValue(5) = "-"
         fldValue(6) = "N"
      End If

      fldValue(7) = notizen

      ' STNAHME is "1" for a statement and "0" for an objection, the same values the display
      ' GetItems filters on.
      fldValue(8) = "0"
      If nurStellungnahme = True Then
         fldValue(8) = "1"
      End If
      ' verfahrensAusgang is written to AUSGANG without any check.
      fldValue(9) = verfahrensAusgang

      ' The address fields are copied only when the address is found, as in Vernehmlassung.Update.
      If akku IsNot Nothing Then
         fldName(10) = "BEZ"
         fldName(11) = "BEZ1"
         fldName(12) = "STRASSE"
         fldName(13) = "PLZ"
         fldName(14) = "ORT"

         ' Name, Zusatz1, street, PLZ and Ort are copied onto the PenEins row. The row keeps the
         ' address as it was when saved, and later address changes reach it only when Add runs
         ' again for this contact.
         fldValue(10) = akku.FullName
         fldValue(11) = akku.Zusatz1
         fldValue(12) = akku.Strasse
         fldValue(13) = akku.PLZ
         fldValue(14) = akku.Ort
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Hinzufügen oder Erneuern Neu
      err = String.Empty
      ' An existing row for the four-part key, TYP included, is updated with RecEdit. Otherwise
      ' RecAdd creates it. The result of that call is returned as the error text.
      If Gecko.lib.Data.Db.RecIsAdded("PenEins", keyName, keyValue, connectString, Nothing) Then
         err = Gecko.lib.Data.Db.RecEdit("PenEins", fldName, fldValue, keyName, keyValue, benutzerID,
                                         connectString, False)
      Else
         err = Gecko.lib.Data.Db.RecAdd("PenEins", fldName, fldValue, benutzerID, connectString, False)
      End If

      Return err

   End Function

   ''' <summary>
   ''' The date is written exactly as passed in, without any dd.MM.yyyy reformatting. It is set on
   ''' every PenEins row of the case, whatever its TYP or STNAHME.
   ''' </summary>
   Public Shared Function UpdateDatumErledigung(fallID As String, fallZNR As String, datum As String,
                                                connectString As String) As String
      Dim err As String
      Dim sql As String

      sql = "Update PenEins"
      ' For example, datum "x" is stored as 'x' with ERLEDIGT 'J'. Callers therefore pass text
      ' already in dd.MM.yyyy form if it should match what Add writes.
      sql = sql & " Set ERLEDIGTDT='" & Replace(datum, "'", "''") & "'"
      sql = sql & ", ERLEDIGT='J'"
      sql = sql & " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      ' The result of DbsExecuteNoneQuery is returned unchanged as the error text.
      err = Gecko.lib.Data.Db.DbsExecuteNoneQuery(sql, connectString)

      Return err
   End Function


End Class
End Namespace
