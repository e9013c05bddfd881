Namespace Registerkontrolle
Public Class Parzellen

#Region "shared..."
    ''' <summary>
    ''' Returns Nothing without querying when the PendenzParz table is absent. Otherwise it returns
    ''' the parcel-case links of area HSV for one parcel ID, each row joined to its Pendenz record
    ''' for BEZ and both dates.
    ''' </summary>
    Public Shared Function GetGesuche(ByVal pParzelleID As String, ByVal connectString As String) As DataTable
        'Gesuch: Rückbaute/Abbruchgesuch 
        'Art der Arbeit: Abbruch Mauer, Abbruch Nebengebäude, Kanalisation erstellen, Rückbau Kanalisation
        ' Umbaubewilligung, Liegennschaft/Adressänderung (S.o.)
        'Unterstellen nicht betroffen
        'Bauherrschaft/Besitzer: ZusatzName (XXX) ist betroffen

        If Data.Db.TableExists("PendenzParz", connectString, Nothing) = False Then Return Nothing

        Dim sSql As String = "Select PendenzParz.FALLID, PendenzParz.ZNR,"
        sSql &= " Pendenz.BEZ, Pendenz.DATUM1, Pendenz.DATUM2"
        sSql &= " From PendenzParz, Pendenz"
        ' A PendenzParz row matches its Pendenz record only when area, case number (FALLID against
        ' Pendenz.ID) and ZNR all agree.
        sSql &= " Where (PendenzParz.BEREICH=Pendenz.BEREICH) And (PendenzParz.FALLID=Pendenz.ID) And (PendenzParz.ZNR=Pendenz.ZNR)"
        sSql &= " And PendenzParz.BEREICH='HSV'"
        sSql &= " And PendenzParz.ID='" & SqlText(pParzelleID) & "'"
        ' Under SQL comparison rules, rows whose LC is NULL fail `<>` as well, so only rows with a
        ' non-null LC other than 'J' are returned.
        sSql &= " And PendenzParz.LC<>'J'"
        ' Sorted by FALLID descending, then ZNR ascending within one case.
        sSql &= " Order By PendenzParz.FALLID Desc, PendenzParz.ZNR"

        Dim dt As DataTable = Data.Db.GetDataTable(sSql, connectString, Data.Db.ConnectionType.Missing)
        Return dt
    End Function
    ''' <summary>
    ''' Checks for one row keyed by area, case, ZNR and parcel ID; only the row count is used, not
    ''' the LC value that is selected.
    ''' </summary>
    Public Shared Function IsExisting(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleID As String, ByVal connectString As String) As Boolean
        Dim sSql As String = "Select LC From PendenzParz"
        sSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
        sSql &= " And FALLID='" & SqlText(fallID) & "'"
        ' ZNR is stored two characters wide, so "3" is looked up as "03"; values already two or
        ' more characters long are unchanged.
        sSql &= " And ZNR='" & SqlText(fallZNR.PadLeft(2, "0"c)) & "'"
        sSql &= " And ID='" & SqlText(parzelleID) & "'"

        Dim al As ArrayList = Data.Db.LoadDataArray(sSql, connectString)
        ' A failed load (Nothing) is reported as existing, so callers get True both for a found
        ' row and for a read that returned nothing at all.
        If al Is Nothing Then Return True
        If al.Count = 0 Then Return False
        Return True
    End Function

#Region "..."
    ''' <summary>
    ''' Returns the raw parcel IDs of one case, without Grundbuch stripping; this is the list
    ''' DoUpdateStammblatt builds its summary from.
    ''' </summary>
    Public Shared Function GetParzellen(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As ArrayList
        Return ReadParzellen(bereichID, fallID, fallZNR, False, Nothing, connectString)
    End Function
    ''' <summary>
    ''' Reads the case's parcels, optionally stripped to parcel numbers, and joins them with ","
    ''' through gFormat.ArrayList, passing AsInRange on. Returns "" when the read yields Nothing.
    ''' </summary>
    Public Shared Function GetParzellen(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal AsInRange As Boolean, ByVal stripOffGrundbuchNr As Boolean, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter, ByVal connectString As String) As String
        Dim s As String = ""
        Dim al As ArrayList = ReadParzellen(bereichID, fallID, fallZNR, stripOffGrundbuchNr, params, connectString)
        If al Is Nothing = False Then s = Runtime.gFormat.ArrayList(al, AsInRange, ",")
        Return s
    End Function
    ''' <summary>
    ''' Loads parcel IDs of one case ordered by ID. When stripping is requested, each entry is
    ''' replaced in place with the parcel number that ConfigID.Split extracts using the Mandant
    ''' parameters.
    ''' </summary>
    Private Shared Function ReadParzellen(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal stripOffGrundbuchNr As Boolean, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter, ByVal connectString As String) As ArrayList
        Dim sSql As String = "Select ID From PendenzParz"
        sSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
        sSql &= " And FALLID='" & SqlText(fallID) & "'"
        sSql &= " And ZNR='" & SqlText(fallZNR.PadLeft(2, "0"c)) & "'"
        sSql &= " Order By FALLID, ZNR, ID"

        Dim al As ArrayList = Data.Db.LoadDataArray(sSql, connectString)
        If al Is Nothing = False Then
            ' Stripping needs both the flag and a parameter object; with params Nothing the IDs
            ' come back unchanged even if the flag is True.
            If stripOffGrundbuchNr = True And params Is Nothing = False Then
                Dim i As Integer
                Dim iid As gecko.lib.Karteien.Parzelle.ConfigID
                Dim parts As gecko.lib.Karteien.Parzelle.ConfigID.Parts
                Dim parzID As String
                For i = 0 To al.Count - 1
                    parzID = gecko.lib.Runtime.Check.IsVar(al.Item(i))

                    iid = New gecko.lib.Karteien.Parzelle.ConfigID
                    parts = iid.Split(parzID, params)
                    ' An ID that Split cannot parse stays in the list as read, so the result can
                    ' mix full IDs and bare parcel numbers.
                    If parts.HasError = False Then
                        al.Item(i) = parts.ParzelleNr.ToString
                    End If
                Next
            End If
        End If
        Return al
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value sits inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
#End Region

#End Region

#Region "Add / Del"
    ''' <summary>
    ''' Links each non-empty parcel ID to the case, optionally copies the parcel's land owners into
    ''' Eigentümer, then optionally refreshes the case's INFO3 summary. Returns "" on success or the
    ''' first error message, leaving earlier writes of this call in place.
    ''' </summary>
    Public Shared Function Add(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal alParzelle() As String, ByVal addEigentümer As Boolean, ByVal updateStammblatt As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String
        Dim s As String
        Dim sbereichID As String = bereichID
        Dim sfallID As String = fallID
        ' Padded once here so every key, owner row and the Stammblatt update use the same
        ' two-character ZNR.
        Dim sfallZNR As String = fallZNR.PadLeft(2, "0"c)

        Dim saKeyFields() As String = {"BEREICH", "FALLID", "ZNR", "ID"}
        Dim saKeyValue() As String = {sbereichID, sfallID, sfallZNR, ""}
        Dim saFields() As String = {"BEREICH", "FALLID", "ZNR", "ID"}
        Dim saValues() As String = {sbereichID, sfallID, sfallZNR, ""}

        Dim i As Integer
        Dim parzelleID As String
        For i = 0 To alParzelle.Length - 1
            parzelleID = alParzelle(i)
            ' Nothing and empty entries in the array are skipped silently rather than reported.
            If parzelleID Is Nothing = True Then Continue For
            If parzelleID.Length = 0 Then Continue For

            saKeyValue(0) = sbereichID
            saKeyValue(1) = sfallID
            saKeyValue(2) = sfallZNR
            saKeyValue(3) = parzelleID
            saValues(0) = saKeyValue(0)
            saValues(1) = saKeyValue(1)
            saValues(2) = saKeyValue(2)
            saValues(3) = saKeyValue(3)

            'Gibt es schon?
            If Data.Db.RecIsAdded("PendenzParz", saKeyFields, saKeyValue, connectString, Nothing) = True Then
                'do nothing
            Else
                ' Inserts only when no row with the four key values exists, so repeated IDs in the
                ' array or already linked parcels add no duplicate.
                s = Data.Db.RecAdd("PendenzParz", saFields, saValues, benutzerID, connectString, False)
                ' Messages are strings where empty means success; a non-zero Length converts to
                ' True and ends the whole call.
                If s.Length Then Return s
            End If

            'add grundeigentümer from ParzelleID
            If addEigentümer = True And Geschäft.HasObjektdaten(sbereichID) = True Then
                ' Owners are copied even when the parcel link already existed, and only for areas
                ' where HasObjektdaten is True.
                Dim items As New gecko.lib.Karteien.Grundeigentümer.Items
                items.Read(parzelleID, False, "", connectString)
                If items Is Nothing = False Then
                    Dim it As gecko.lib.Karteien.Grundeigentümer.Item
                    For Each it In items.List
                        ' Entries carrying this EigentümerID value are not written as owners.
                        If it.EigentümerID = "Eigentumsverhaeltnis.RechtGrundstueck" Then Continue For

                        Dim owner As New Eigentümer.Item
                        owner.FallBereich = sbereichID
                        owner.FallID = sfallID
                        owner.FallZNR = sfallZNR
                        owner.ParzelleID = parzelleID
                        owner.AdressID = it.EigentümerID
                        ' Owners copied from parcel data are saved with TYP "G" together with
                        ' their ownership kind and share as numerator and denominator.
                        owner.TYP = "G"
                        owner.EigentumsArt = it.EigentumsArt
                        owner.AnteilZähler = it.EigentümerAnteilZähler
                        owner.AnteilNenner = it.EigentümerAnteilNenner
                        s = owner.Save(benutzerID, connectString)
                        If s.Length Then Return s
                    Next
                End If
            End If
        Next

        ' Runs once after all parcels, so the summary reflects the whole new list.
        If updateStammblatt = True Then
            'update Dossier (Stammblatt):
            s = DoUpdateStammblatt(sbereichID, sfallID, sfallZNR, connectString)
            If s.Length Then Return s
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes one parcel from a case, then that parcel's owners for the case, then optionally
    ''' refreshes INFO3. Stops at the first non-empty message, with earlier steps already done.
    ''' </summary>
    Public Shared Function Delete(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleNr As String, ByVal updateStammblatt As Boolean, ByVal connectString As String) As String
        If bereichID.Length = 0 Then Return "BEREICH nicht definiert"
        If fallID.Length = 0 Then Return "FALLID nicht definiert"
        If fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
        If parzelleNr.Length = 0 Then Return "ID (Parzelle) nicht definiert"
        ' Padding must match the padded ZNR that Add stores, otherwise the key would find no row.
        fallZNR = fallZNR.PadLeft(2, "0"c)

        Dim s As String

        Dim saKeyFields() As String = {"BEREICH", "FALLID", "ZNR", "ID"}
        Dim saKeyValue() As String = {bereichID, fallID, fallZNR, parzelleNr}
        ' The parcel row goes first; if that fails, owners and summary are left untouched.
        s = Data.Db.RecDel("PendenzParz", saKeyFields, saKeyValue, connectString)
        If s.Length Then Return s

        'usually this will be done, too: remove Grundeigentümer (!!)
        s = Eigentümer.DeleteByParzelle(bereichID, fallID, fallZNR, parzelleNr, connectString)
        If s.Length Then Return s

        If updateStammblatt = True Then
            'update Dossier (Stammblatt):
            s = DoUpdateStammblatt(bereichID, fallID, fallZNR, connectString)
            If s.Length Then Return s
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Rewrites Pendenz.INFO3 with a text summary of the case's parcels, only for areas with
    ''' Objektdaten; other areas return "" without writing.
    ''' </summary>
    Private Shared Function DoUpdateStammblatt(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
        If Geschäft.HasObjektdaten(bereichID) = False Then Return ""

        Dim info As String = String.Empty
        Dim al As ArrayList = GetParzellen(bereichID, fallID, fallZNR, connectString)
        If al Is Nothing Then Return "Parzellen konnten nicht gelesen werden"
        ' One parcel gives "ID, address", e.g. "123, Dorfstrasse 5", using Parzelle.Objektadresse.
        If al.Count = 1 Then
            info = Runtime.Check.IsVar(al.Item(0))
            Dim s As String = Karteien.Parzelle.Objektadresse(Runtime.Check.IsVar(al.Item(0)), False, connectString)
            info &= ", " & s
        ElseIf al.Count > 1 Then
            Dim sa(al.Count - 1) As String
            Dim i As Integer
            For i = 0 To al.Count - 1
                info &= Runtime.Check.IsVar(al.Item(i)) & ","
            Next
            ' Several parcels are joined with a trailing comma that is cut here: IDs 12 and 15
            ' give "12,15," then "12,15".
            info = info.Substring(0, info.Length - 1)
        Else
            ' No parcels write "-", so an emptied case overwrites any older summary.
            info = "-"
        End If

        If info.Length Then
            ' Cut to 255 characters before the update; longer parcel lists lose their tail.
            If info.Length > 255 Then info = info.Substring(0, 255)

            Dim sSql As String
            sSql = "Update Pendenz"
            sSql &= " Set INFO3='" & SqlText(info) & "'"
            sSql &= " Where ID='" & SqlText(fallID) & "'"
            sSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            sSql &= " And BEREICH='" & SqlText(bereichID) & "'"
            Dim s As String = Data.Db.DbsExecuteX(sSql, connectString)
            If s.Length Then Return s
        End If

        Return ""
    End Function
#End Region

End Class
End Namespace
