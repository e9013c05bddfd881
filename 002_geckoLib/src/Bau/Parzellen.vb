Namespace Bau
''' <summary>
''' Links between permit cases and parcels, stored in PenParz under the key FALLID, ZNR and ID,
''' where ID is the parcel.
''' </summary>
Public Class Parzellen
   '------------------------------------------------------------------------------------------GetGesuche
   Public Shared Function GetGesuche(pParzelleID As String, connectString As String) As DataTable
      ' --- Die Tabelle existiert erst, seitdem neue Gesuchsinstanzen angelegt werden
      If Data.Db.TableExists("PenParz", connectString, Nothing) = False Then
         ' Nothing here means the table is absent. Callers have to tell this apart from an empty
         ' table, which means the table exists but holds no links.
         Return Nothing
      End If

      ' Each link is joined to its PenKopf row on both FALLID=ID and ZNR. Every row therefore
      ' carries BEZ, BEREICH, EINGANG and ABSCHLUSS of that one case instance.
      Dim tb As DataTable
      Dim sql As String

      sql = "Select PenParz.FALLID, PenParz.ZNR,"
      sql = sql & " PenKopf.BEZ, PenKopf.BEREICH, PenKopf.EINGANG, PenKopf.ABSCHLUSS"
      sql = sql & " From PenParz, PenKopf"
      sql = sql & " Where (PenParz.FALLID=PenKopf.ID) And (PenParz.ZNR=PenKopf.ZNR)"
      sql = sql & " And PenParz.ID='" & Replace(pParzelleID, "'", "''") & "'"
      ' Rows with LC 'J' are left out. The newest case comes first.
      sql = sql & " And PenParz.LC<>'J'"
      sql = sql & " Order By PenParz.FALLID Desc, PenParz.ZNR"

      tb = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

      Return tb
   End Function
   '----------------------------------------------------------------------------------------IsExisting
   Public Shared Function IsExisting(fallID As String, fallZNR As String, parzelleID As String,
                                     connectString As String) As Boolean
      Dim als As ArrayList
      Dim sql As String

      ' Only rows with LC other than 'J' are counted. The method returns False just when the query
      ' gives back an empty list.
      sql = "Select ID From PenParz"
      sql = sql & " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And ID='" & Replace(parzelleID, "'", "''") & "'"
      sql = sql & " And LC<>'J'"

      als = Gecko.lib.Data.Db.LoadDataArray(sql, connectString)
      If als IsNot Nothing AndAlso als.Count = 0 Then
         Return False
      End If

      Return True
   End Function
   '-------------------------------------------------------------------------------------------GetItems
   Public Shared Function GetItems(fallID As String, fallZNR As String, connectString As String) _
          As ArrayList
      Dim sql As String
      Dim als As ArrayList

      ' Returns the parcel IDs of one case instance as an ArrayList in ascending ID order, leaving
      ' out rows with LC 'J'.
      sql = "Select ID From PenParz"
      sql = sql & " Where FALLID='" & Replace(fallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
      sql = sql & " And LC<>'J'"
      sql = sql & " Order By FALLID, ZNR, ID"

      als = Gecko.lib.Data.Db.LoadDataArray(sql, connectString)

      Return als
   End Function
   '--------------------------------------------------------------------------------------------------Add
   Public Shared Function Add(fallID As String, fallZNR As String, alParzelle() As String,
                              benutzerID As String, connectString As String) As String
      Dim keyName(2) As String
      Dim keyValue(2) As String
      Dim fldName(2) As String
      Dim fldValue(2) As String

      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"

      fldName(0) = "FALLID"
      fldName(1) = "ZNR"
      fldName(2) = "ID"

      Dim i As Integer
      Dim s As String
      Dim err As String
      ' Empty or Nothing entries are skipped. For example, {"12", "", "15"} can add at most the
      ' links for 12 and 15.
      For i = 0 To alParzelle.Length - 1
         s = alParzelle(i)
         ' The key and field values are rebuilt for each parcel, because the arrays are reused
         ' across iterations.
         If s IsNot Nothing AndAlso s.Length <> 0 Then
            keyValue(0) = fallID
            keyValue(1) = fallZNR
            keyValue(2) = alParzelle(i)

            fldValue(0) = keyValue(0)
            fldValue(1) = keyValue(1)
            fldValue(2) = keyValue(2)

            ' A key that RecIsAdded already reports is left untouched. Only keys it does not
            ' report are written with RecAdd.
            If Gecko.lib.Data.Db.RecIsAdded("PenParz", keyName, keyValue, connectString, Nothing) Then
            Else
               err = Gecko.lib.Data.Db.RecAdd("PenParz", fldName, fldValue, benutzerID, connectString, False)
               ' The first failing RecAdd ends the loop and its text is returned. Parcels handled
               ' before it stay written.
               If err.Length <> 0 Then
                  Return err
               End If
            End If
         End If
      Next

      ' An empty string means every non-empty parcel in the array was either already present or
      ' added.
      Return ""
   End Function

   ''' <summary>
   ''' Deletes one parcel link by its three key parts. Unlike Add and the read methods, LC plays no
   ''' role here, and the values reach RecDel without an emptiness check.
   ''' </summary>
   Public Shared Function Delete(fallID As String, fallZNR As String, parzelleID As String,
                                 connectString As String) As String
      Dim keyName(2) As String
      Dim keyValue(2) As String
      Dim err As String

      keyName(0) = "FALLID"
      keyName(1) = "ZNR"
      keyName(2) = "ID"

      keyValue(0) = fallID
      keyValue(1) = fallZNR
      keyValue(2) = parzelleID

      err = Gecko.lib.Data.Db.RecDel("PenParz", keyName, keyValue, connectString)
      Return err

   End Function

End Class
End Namespace
