' Drops and recreates four database views over the planning-application tables: a header view with
' its parcel, area and code descriptions, one view for addresses per application, one for parcels
' and buildings per application, and one over the address master table. All four drops run first
' and their results are ignored. The CREATE statements then run one after another, and the first
' error message returned by Db.DbsExecuteNoneQuery ends the method and is passed back. Each view
' exposes a code column (suffix _Cd) next to its description, taken from the lookup table
' MyInternCode under a GRUPPE filter, and hides rows whose LC column is 'J'.
Option Strict On
Option Explicit On
Option Infer On

Imports gecko.[lib].Runtime


Namespace Data

   Public Class CreateViews

      ''' <summary>
      ''' Names of the four views. The drop loop uses these constants, but the CREATE VIEW texts
      ''' below repeat the same names as literals, so a rename has to change both places.
      ''' </summary>
      Private Const vwName_Penkopf As String = "VwBaugesuch"
      Private Const vwName_PenAdr As String = "VwBaugesuchAdressen"
      Private Const vwName_PenParzGeb As String = "VwBaugesuchBuilding"
      Private Const vwName_Adresse As String = "VwAdressen"

      '----------------------------------------------------------------------------
      '--- Views für die Baugesuche
      '----------------------------------------------------------------------------
      Public Shared Function Baugesuche(ByVal connectString As String) As String

         Dim strError As String

         '--- lösche Views, falls schon vorhanden
         Dim vwNames() As String = {vwName_Penkopf, vwName_PenAdr, vwName_PenParzGeb, vwName_Adresse}
         Dim idx As Integer
         For idx = 0 To vwNames.Length - 1
            ' The result of each DROP is not checked, so a view that does not exist yet, as on a
            ' first run, does not stop the recreation.
            Dim strSql As String = Db.DbsExecuteNoneQuery("DROP VIEW " & vwNames(idx), connectString)
         Next

         '-------------------------------------------------------------------
         '--- Baugesuchs-Kopfdaten
         Dim tblName As String = "PenKopf"
         ' Because every join is a LEFT JOIN, each PenKopf row appears in the view even without a
         ' matching parcel, area or code entry; the joined columns are then NULL.
         Dim sql As String = "CREATE VIEW VwBaugesuch"
         sql &= " AS SELECT "
         sql &= tblName & ".ID As BaugesuchsNr, "
         sql &= tblName & ".ZNR As BaugesuchsIndex, "
         sql &= tblName & ".REGNR As DossierNrDms, "
         sql &= tblName & ".REGNRHRM As RegistraturNr_Cd, "
         sql &= "IC3.OPTION1 As RegistraturNr, "
         sql &= tblName & ".BEREICH As Baugesuchsart_Cd, "
         sql &= "Bereich.BEZ As Baugesuchsart, "
         sql &= tblName & ".ABSCHLUSS As Status, "
         sql &= tblName & ".DATUM As Statusdatum, "
         sql &= tblName & ".BEZ As Bezeichnung, "
         sql &= tblName & ".BEZ2 As Bauvorhaben, "
         sql &= tblName & ".OBJADR As Objektadresse, "
         sql &= tblName & ".EINGANG As Eingangsdatum, "
         sql &= tblName & ".ENTSCHEID As Bewilligungsdatum, "
         sql &= tblName & ".BAUBEGINN As Baubeginn, "
         sql &= tblName & ".BAUENDE As Bauende, "
         sql &= tblName & ".GESTPLAN As GestaltungsplanNr, "
         sql &= "IC2.BEZ As Gestaltungsplan, "
         sql &= "Parzelle.PARZNR As Parzelle, "
         sql &= "Parzelle.GBKREISNR As Kreis_Cd, "
         sql &= "IC1.BEZ As Kreis, "
         sql &= tblName & ".AREAID As Gemeinde_Cd"
         ' The three opening parentheses wrap the first three joins, and each is closed by the
         ' "))" at the end of that join's ON clause. Inserting another join before IC2 needs one
         ' more opening parenthesis here.
         sql &= " FROM (((" & tblName
         sql &= " LEFT JOIN Parzelle ON (" & tblName & ".PARZSTR1=Parzelle.ID))"
         sql &= " LEFT JOIN Bereich ON (" & tblName & ".BEREICH=Bereich.ID)"
         sql &= " And (Bereich.MODUL='BAKO'))"
         ' IC1, IC2 and IC3 are the same lookup table under three aliases. Each alias is limited
         ' to its own GRUPPE value, so every code column resolves only to descriptions of its own
         ' group.
         sql &= " LEFT JOIN MyInternCode AS IC1 ON (Parzelle.GBKREISNR=IC1.ID)"
         sql &= " And (IC1.GRUPPE='GRDBUCHNR'))"
         sql &= " LEFT JOIN MyInternCode AS IC2 ON (" & tblName & ".GESTPLAN=IC2.ID)"
         sql &= " And (IC2.GRUPPE='GESTPLAN')"
         sql &= " LEFT JOIN MyInternCode AS IC3 ON (" & tblName & ".REGNRHRM=IC3.ID)"
         sql &= " And (IC3.GRUPPE='REGPLAN')"
         ' Rows with LC = 'J' are excluded. Rows with NULL in LC are excluded as well, because a
         ' comparison with NULL never evaluates to true.
         sql &= " WHERE " & tblName & ".LC<>'J'"

         ' On the first failing CREATE the method returns that message at once; views created
         ' before it stay in place and later ones are not attempted.
         strError = Db.DbsExecuteNoneQuery(sql, connectString)
         If strError.Length <> 0 Then Return strError

         '-------------------------------------------------------------------
         '--- Baugesuchs-Adressen
         tblName = "PenAdr"
         sql = "CREATE VIEW VwBaugesuchAdressen"
         sql &= " AS SELECT "
         sql &= tblName & ".FALLID As BaugesuchsNr, "
         sql &= tblName & ".ZNR As BaugesuchsIndex, "
         sql &= tblName & ".ID As AdressID, "
         sql &= tblName & ".TYP As Gruppe_Cd, "
         sql &= "IC1.BEZ As Gruppe, "
         sql &= tblName & ".DEFADR As Hauptadresse, "
         sql &= tblName & ".PARZNR As Parzelle, "
         sql &= tblName & ".AREAID As Gemeinde_Cd"
         sql &= " FROM " & tblName
         sql &= " LEFT JOIN MyInternCode AS IC1 ON (" & tblName & ".TYP=IC1.ID)"
         sql &= " And (IC1.GRUPPE='ADRART')"
         sql &= " WHERE " & tblName & ".LC<>'J'"

         strError = Db.DbsExecuteNoneQuery(sql, connectString)
         If strError.Length <> 0 Then Return strError

         '-------------------------------------------------------------------
         '--- Baugesuchs-Gebäude
         tblName = "PenParzGeb"
         sql = "CREATE VIEW VwBaugesuchBuilding"
         sql &= " AS SELECT "
         sql &= tblName & ".FALLID As BaugesuchsNr, "
         sql &= tblName & ".ZNR As BaugesuchsIndex, "
         sql &= "Parzelle.PARZNR As Parzelle, "
         sql &= "Parzelle.GBKREISNR As Kreis_Cd, "
         sql &= "IC1.BEZ As Kreis, "
         sql &= tblName & ".GEBNR As GebäudeNr, "
         sql &= tblName & ".AREAID As Gemeinde_Cd"
         sql &= " FROM (" & tblName
         ' Each building row is linked to its parcel through PenParzGeb.PARZNR = Parzelle.ID, and
         ' the land-register area description comes from the GRDBUCHNR group.
         sql &= " LEFT JOIN Parzelle ON (" & tblName & ".PARZNR=Parzelle.ID))"
         sql &= " LEFT JOIN MyInternCode AS IC1 ON (Parzelle.GBKREISNR=IC1.ID)"
         sql &= " And (IC1.GRUPPE='GRDBUCHNR')"
         sql &= " WHERE " & tblName & ".LC<>'J'"

         strError = Db.DbsExecuteNoneQuery(sql, connectString)
         If strError.Length <> 0 Then Return strError

         '-------------------------------------------------------------------
         '--- Adressen
         tblName = "Adresse"
         sql = "CREATE VIEW VwAdressen"
         sql &= " AS SELECT "
         sql &= tblName & ".ID As AdressID, "
         sql &= tblName & ".BEZ0 As Anrede, "
         sql &= tblName & ".BEZ1 As Name, "
         sql &= tblName & ".BEZ2 As Zusatz1, "
         sql &= tblName & ".BEZ3 As Zusatz2, "
         sql &= tblName & ".BEZ4 As Zusatz3, "
         sql &= tblName & ".STRASSE, "
         sql &= tblName & ".PLZ, "
         sql &= tblName & ".ORT, "
         sql &= tblName & ".KANTON, "
         sql &= tblName & ".NACHNAME, "
         sql &= tblName & ".RUFNAME As VORNAME, "
         sql &= tblName & ".ADRNREXT As ID_EXTERN, "
         sql &= tblName & ".AREAID As Gemeinde_Cd"
         sql &= " FROM " & tblName
         sql &= " WHERE " & tblName & ".LC<>'J'"

         strError = Db.DbsExecuteNoneQuery(sql, connectString)
         If strError.Length <> 0 Then Return strError

         ' An empty string tells the caller that all four views were created.
         Return ""

      End Function

   End Class

End Namespace
