' Rebuilds the landowner address entries for one case and ZNR. Existing PenAdr rows of type U are
' deleted first. The case's parcels are then looked up and their owners read, and each owner is
' saved as a dossier address in group U. Errors are returned as text, and an empty string means
' success or nothing to add.
Imports gecko.lib.Runtime


Namespace Bau
Public Class Grundeigentümer
   '------------------------------------------------------------------------------------------------Add
   Public Shared Function Add(fallID As String, fallZNR As String, benutzerID As String,
                              connectString As String) As String
      Dim err As String
      Dim pFallID As String
      Dim pFallZNR As String
      Dim sql As String

      pFallID = fallID
      pFallZNR = fallZNR

      ' Deleting first makes a repeated call replace the owner list instead of duplicating it;
      ' single quotes are doubled so they stay inside the SQL literals.
      sql = "DELETE FROM PenAdr"
      sql = sql & " WHERE FALLID='" & Replace(pFallID, "'", "''") & "'"
      sql = sql & " And ZNR='" & Replace(pFallZNR, "'", "''") & "'"
      sql = sql & " And TYP='U'"
      err = Gecko.lib.Data.Db.DbsExecuteNoneQuery(sql, connectString)
      ' A failed delete stops here before anything is added.
      If err.Length <> 0 Then Return err

      Dim akku As String
      akku = Bau.Dossier.GetBauParzellen1(pFallID, pFallZNR, True, connectString, False, Nothing, Nothing)
      ' With no parcels the method ends after the delete, so the case is left with no U rows.
      If akku.Length = 0 Then
         Return ""
      End If

      Dim items As New Karteien.Grundeigentümer.Items
      items.Read(akku, True, "", connectString)

      If items Is Nothing Then Return ""

      Dim owner As gecko.lib.Karteien.Grundeigentümer.Item

      For Each owner In items.List
         ' Entries carrying this marker in place of an owner ID are not saved as addresses.
         If owner.EigentümerID = "Eigentumsverhaeltnis.RechtGrundstueck" Then Continue For

         Dim dossierAdresse As New DossierAdressen.Item

         dossierAdresse.FallID = pFallID
         dossierAdresse.FallZNR = pFallZNR
         dossierAdresse.Parzelle = owner.ParzelleID
         dossierAdresse.AdressID = owner.EigentümerID
         dossierAdresse.Gruppe = "U"
         ' Share numerator and denominator are stored as text.
         dossierAdresse.AnteilZähler = owner.EigentümerAnteilZähler.ToString
         dossierAdresse.AnteilNenner = owner.EigentümerAnteilNenner.ToString

         dossierAdresse.Name = owner.EigentümerName
         dossierAdresse.NameZusatz = owner.EigentümerNameZusatz
         dossierAdresse.Strasse = owner.EigentümerAdresseStrasse
         dossierAdresse.PLZ = owner.EigentümerAdressePLZ
         dossierAdresse.Ort = owner.EigentümerAdresseOrt

         ' The first failing save ends the loop; owners saved before it stay, and the earlier
         ' delete is not undone.
         err = dossierAdresse.Save(False, benutzerID, connectString)

         If err.Length <> 0 Then Return err
      Next

      Return ""
   End Function
End Class
End Namespace
