Imports gecko.lib.Runtime

Namespace Bau
''' <summary>
''' Data access for the conditions of a permit case, stored in PenAufl under the key FALLID, ZNR and
''' ID. Every method that writes returns an error text, and an empty string means success.
''' </summary>
Public Class Auflagen
   ''' <summary>
   ''' Table name used by Delete, Add and AddSpezifikation. The SELECT statements in this class name
   ''' PenAufl directly, so renaming the table means changing both places.
   ''' </summary>
   Private Const cTableName As String = "PenAufl"

   ''' <summary>
   ''' One condition as GetItem reads it. Every field is text from Check.IsVar, and dates keep their
   ''' stored dd.MM.yyyy or "-" form. VersanCd and ErledigtCd hold the J/N flags that Add writes
   ''' next to the two dates.
   ''' </summary>
   Public Structure Item
      Public ID As String
      Public Bezeichnung As String
      Public VersandAm As String
      Public VersanCd As String
      Public ErledigtAm As String
      Public ErledigtCd As String
      Public Notizen As String
      Public FristenCd As String
      Public FristenCdName As String
      Public Mutiert As String
   End Structure
   '------------------------------------------------------------------------------------Fristencodes
   Public Shared Function Fristencodes() As List(Of KeyValuePair(Of String, String))
      ' The pairs are built in the fixed order E, B, R, A, F, so a list bound to this result shows
      ' the deadlines in that order. Each value is the display text from FristenCdName, for
      ' example ("B", "Baubeginn").
      Dim li As New List(Of KeyValuePair(Of String, String))
      li.Add(New KeyValuePair(Of String, String)("E", FristenCdName("E")))
      li.Add(New KeyValuePair(Of String, String)("B", FristenCdName("B")))
      li.Add(New KeyValuePair(Of String, String)("R", FristenCdName("R")))
      li.Add(New KeyValuePair(Of String, String)("A", FristenCdName("A")))
      li.Add(New KeyValuePair(Of String, String)("F", FristenCdName("F")))

      Return li
   End Function

   '=========================================================================================FristenCdName
   Private Shared ReadOnly Property FristenCdName(id As String) As String
      Get
         ' Each test is a plain string equality, so a code must match one of the five letters
         ' exactly to get a text.
         If id = "E" Then Return "Bewilligung Baugesuch"

         If id = "B" Then Return "Baubeginn"
         If id = "R" Then Return "Beginn Rohbau"
         If id = "A" Then Return "Bauende (Mangel Baukontrolle)"

         If id = "F" Then Return "Abschluss Bauvorhaben"

         ' Any code not listed above, including an empty one, gets an empty display text rather
         ' than an error.
         Return ""
      End Get
   End Property

   '------------------------------------------------------------------------------------------GetItems
   Public Shared Function GetItems(fallID As String, fallZNR As String, auflageID As String,
                                   connectString As String) As DataTable

      Dim sql As String
      Dim tb As DataTable

      ' PenAufl.* returns every PenAufl column under its own name. GetItem relies on this when it
      ' reads BEZ, VERSANDT, NOTIZ, ACODE, BENUTZER and MDATUM.
      sql = "Select PenAufl.*"
      sql = sql & " From PenAufl, Stamm"
      sql = sql & " Where (PenAufl.ID=Stamm.ID)"
      ' Only conditions whose Stamm entry has TYP 'O' are returned. A condition whose ID has no
      ' Stamm row, or has a Stamm row of another type, is dropped by the join.
      sql = sql & " And Stamm.TYP='O'"
      ' Single quotes are doubled before a value goes into a literal, so an ID such as A'1 is sent
      ' as 'A''1'.
      sql = sql & " And PenAufl.FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And PenAufl.ZNR='" & Replace(fallZNR, "'", "''") & "'"
      ' An empty auflageID adds no ID filter, so the call returns every condition of the case.
      If auflageID.Length <> 0 Then sql = sql & " And PenAufl.ID='" & Replace(auflageID, "'", "''") & "'"
      ' Rows come in Stamm.VIEWORDER order. Stamm.ID breaks ties, so rows with an equal VIEWORDER
      ' keep a stable order.
      sql = sql & " Order By Stamm.VIEWORDER, Stamm.ID"

      ' The DataTable is returned as GetDataTable gives it. GetItem and the display overload both
      ' check it for Nothing before reading rows.
      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function

   '------------------------------------------------------------------------------------------GetItems
   Public Shared Function GetItems(fallID As String, fallZNR As String, connectString As String) _
          As DataTable

      Dim sql As String
      Dim tb As DataTable
      Dim dr As DataRow

      ' Unlike the other overload, this one selects only four columns and renames them Name, Bis,
      ' Mitgeteilt am and Erfüllt am. The table can go straight into a grid, but it carries no key
      ' columns.
      sql = "Select Stamm.BEZ as Name, PenAufl.ACODE As Bis, PenAufl.VERSANDT As [Mitgeteilt am], "
      sql = sql & "PenAufl.ERLEDIGTDT As [Erfüllt am]"
      sql = sql & " From PenAufl, Stamm"
      sql = sql & " Where (PenAufl.ID=Stamm.ID)"
      sql = sql & " And Stamm.TYP='O'"
      sql = sql & " And PenAufl.FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And PenAufl.ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " Order By Stamm.VIEWORDER, Stamm.ID"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      If tb IsNot Nothing Then
         For Each dr In tb.Rows
            ' The code is overwritten in place. An unknown or empty ACODE shows as an empty cell.
            dr("Bis") = FristenCdName(Runtime.Check.IsVar(dr("Bis")))
         Next
      End If

      Return tb
   End Function

   '-------------------------------------------------------------------------------------------GetItem
   Public Shared Function GetItem(fallID As String, fallZNR As String, auflageID As String,
                                  connectString As String) As Item

      Dim tb As DataTable
      Dim dr As DataRow

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Initialisieren
      GetItem.ID = auflageID
      GetItem.Bezeichnung = ""
      GetItem.VersandAm = ""
      GetItem.VersanCd = ""
      GetItem.ErledigtAm = ""
      GetItem.ErledigtCd = ""
      GetItem.Notizen = ""
      GetItem.FristenCd = ""
      GetItem.FristenCdName = ""
      GetItem.Mutiert = ""

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Bereiten
      tb = Auflagen.GetItems(fallID, fallZNR, auflageID, connectString)

      If tb IsNot Nothing Then
         For Each dr In tb.Rows
            GetItem.Bezeichnung = Runtime.Check.IsVar(dr("BEZ"))
            ' ID is overwritten with the stored value. That value is the same key unless auflageID
            ' was empty.
            GetItem.ID = Runtime.Check.IsVar(dr("ID"))
            GetItem.VersandAm = Runtime.Check.IsVar(dr("VERSANDT"))
            GetItem.VersanCd = Runtime.Check.IsVar(dr("VERSAND"))
            GetItem.ErledigtAm = Runtime.Check.IsVar(dr("ERLEDIGTDT"))
            GetItem.ErledigtCd = Runtime.Check.IsVar(dr("ERLEDIGT"))
            GetItem.Notizen = Runtime.Check.IsVar(dr("NOTIZ"))
            GetItem.FristenCd = Runtime.Check.IsVar(dr("ACODE"))
            ' The code is translated at once, for example ACODE "A" gives "Bauende (Mangel
            ' Baukontrolle)". An unknown code leaves FristenCdName empty.
            GetItem.FristenCdName = FristenCdName(GetItem.FristenCd)

            ' Mutiert is built as "user - change date", for example "abc - <MDATUM>". With neither
            ' value present it reads " - ".
            GetItem.Mutiert = Runtime.Check.IsVar(dr("BENUTZER")) & " - " & Runtime.Check.IsVar(dr("MDATUM"))

            ' Only the first matching row is used.
            Exit For
         Next
      End If
   End Function

   '-----------------------------------------------------------------------------------Spezifikation()
   Public Shared Function GetSpezifikation(fallID As String, fallZNR As String, auflageID As String,
                                           connectString As String) As String

      Dim sql As String
      Dim al As ArrayList
      Dim s As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Alternative 1
      sql = "Select NOTIZ_LANG From PenAufl"
      sql = sql & " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And ID='" & Replace(auflageID, "'", "''") & "'"

      al = Gecko.lib.Data.Db.LoadDataArray(sql, connectString)
      ' The stored text is used only when exactly one row comes back and its text is not empty. No
      ' row, several rows or an empty NOTIZ_LANG all fall through to Alternative 2.
      If al IsNot Nothing AndAlso al.Count = 1 Then
         s = Runtime.Check.IsVar(al.Item(0))
         If s.Length <> 0 Then
            Return s
         End If
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Alternative 2
      Return Karteien.Auflage.Spezifikation(auflageID, connectString)
   End Function

   '--------------------------------------------------------------------------------------------Delete
   Public Shared Function Delete(fallID As String, fallZNR As String, auflageID As String,
                                 connectString As String) As String
      Dim keyName(2) As String
      Dim keyValue(2) As String
      Dim err As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Prüfen Input
      If fallID.Length = 0 Then
         Return "FallID nicht definiert"
      End If
      If fallZNR.Length = 0 Then
         Return "FallZNR nicht definiert"
      End If
      If auflageID.Length = 0 Then
         Return "ID Auflage nicht definiert."
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Löschen
      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"

      keyValue(0) = fallID
      keyValue(1) = fallZNR
      keyValue(2) = auflageID

      err = String.Empty
      err = Gecko.lib.Data.Db.RecDel(cTableName, keyName, keyValue, connectString)
      Return err
   End Function

   '------------------------------------------------------------------------------------------------Add
   Public Shared Function Add(fallID As String,
                              fallZNR As String,
                              auflageID As String,
                              auflageName As String,
                              datumVersand As String,
                              datumEingang As String,
                              auflageCodeBis As String,
                              notizen As String,
                              benutzerID As String,
                              connectString As String) As String

      Dim err As String
      Dim keyName(), keyValue() As String
      Dim fldName(), fldValue() As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Check Input
      If fallID.Length = 0 Then
         Return "FallID nicht definiert"
      End If
      If fallZNR.Length = 0 Then
         Return "FallZNR nicht definiert"
      End If
      ' "-" and "--" count as no selection and are rejected by the following check.
      If auflageID = "-" Or auflageID = "--" Then
         auflageID = String.Empty
      End If
      If auflageID.Length = 0 Then
         Return "ID Auflage nicht definiert."
      End If
      ' The name is required, but only fallID, fallZNR and auflageID form the key. BEZ is written
      ' as an ordinary field.
      If auflageName.Length = 0 Then
         Return "BEZ Auflage nicht definiert."
      End If

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Vorbereiten
      ReDim keyName(2)
      ReDim keyValue(2)

      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"

      keyValue(0) = fallID
      keyValue(1) = fallZNR
      keyValue(2) = auflageID

      ' fldName and fldValue are matched by index. Both must keep the same size and order.
      ReDim fldName(9)
      ReDim fldValue(9)

      ' The three key columns appear again as fields because RecAdd gets no key arrays. Listing
      ' them here is how a new row gets its key values.
      fldName(0) = "FALLID"
      fldName(1) = "ZNR"
      fldName(2) = "ID"
      fldName(3) = "BEZ"
      fldName(4) = "VERSANDT"
      fldName(5) = "VERSAND"
      fldName(6) = "ERLEDIGTDT"
      fldName(7) = "ERLEDIGT"
      fldName(8) = "NOTIZ"
      fldName(9) = "ACODE"

      fldValue(0) = fallID
      fldValue(1) = fallZNR
      fldValue(2) = auflageID
      fldValue(3) = auflageName

      ' Dates are stored as dd.MM.yyyy text, with a J/N flag telling whether a date is set.
      ' Anything that does not parse as a date is stored as "-" with "N".
      If Runtime.Check.IsDate(datumVersand) = True Then
         ' CDate parses with the current culture. ToString then fixes the stored form to a
         ' two-digit day, a two-digit month and a four-digit year.
         fldValue(4) = CDate(datumVersand).ToString("dd.MM.yyyy")
         fldValue(5) = "J"
      Else
         fldValue(4) = "-"
         fldValue(5) = "N"
      End If

      If Runtime.Check.IsDate(datumEingang) = True Then
         fldValue(6) = CDate(datumEingang).ToString("dd.MM.yyyy")
         fldValue(7) = "J"
      Else
         fldValue(6) = "-"
         fldValue(7) = "N"
      End If

      ' notizen and auflageCodeBis are stored as passed. ACODE is not checked against the five
      ' Fristencodes, and an unknown code later shows an empty FristenCdName.
      fldValue(8) = notizen
      fldValue(9) = auflageCodeBis

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Hinzufügen oder Erneuern Neu
      err = String.Empty
      ' When RecIsAdded reports a row for the three-part key, RecEdit writes all ten fields to it.
      ' Otherwise RecAdd creates the row. In both cases the call's error text is returned.
      If Gecko.lib.Data.Db.RecIsAdded(cTableName, keyName, keyValue, connectString, Nothing) _
      Then
         err = Gecko.lib.Data.Db.RecEdit(cTableName, fldName, fldValue, keyName,
                                         keyValue, benutzerID, connectString, False)
      Else
         err = Gecko.lib.Data.Db.RecAdd(cTableName, fldName, fldValue, benutzerID,
                                        connectString, False)
      End If

      Return err

   End Function
   '------------------------------------------------------------------------------------Spezifikation()
   Public Shared Function AddSpezifikation(fallID As String, fallZNR As String, auflageID As String,
                                           value As String, benutzerID As String,
                                           connectString As String) As String
      ' Writes only NOTIZ_LANG, the long text that GetSpezifikation reads back. The condition row
      ' must already exist, as created by Add.
      Dim err As String

      Dim keyName() As String
      Dim keyValue() As String
      Dim fldName() As String
      Dim fldValue() As String

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Check Input
      If fallID.Length = 0 Then
         Return "FallID nicht definiert"
      End If
      If fallZNR.Length = 0 Then
         Return "FallZNR nicht definiert"
      End If
      If auflageID.Length = 0 Then
         Return "ID Auflage nicht definiert."
      End If

      ReDim keyName(2)
      ReDim keyValue(2)

      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"

      keyValue(0) = fallID
      keyValue(1) = fallZNR
      keyValue(2) = auflageID

      '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - Schreiben Notizen
      ReDim fldName(0)
      ReDim fldValue(0)

      fldName(0) = "NOTIZ_LANG"
      fldValue(0) = value

      ' Unlike Add, this method does not create a missing row. In that case it returns the error
      ' text below and writes nothing.
      If Gecko.lib.Data.Db.RecIsAdded(cTableName, keyName, keyValue, connectString, Nothing) Then
         err = Gecko.lib.Data.Db.RecEdit(cTableName, fldName, fldValue, keyName, keyValue,
                                         benutzerID, connectString, False)
         Return err
      Else
         Return "Auflage für diesen Fall noch nicht eingetragen."
      End If
   End Function
End Class
End Namespace
