' Defines the access-rights logic of the Zugriff class: which permission actions apply to which
' function IDs, which functions the Windows client lists per module group, localized function
' labels, and reads, checks and writes against the Zugriff table. Function lists built by
' FunktionsTabelleWindowsClient1 flow either into GetFunktionenWindowsClient, which turns them
' into a DataTable with all action flags cleared, or into FunktionenToList for ID/label pairs.
' Permission checks resolve a login to its user ID and group, then ask the Zugriff table whether
' either holds a '1' in the requested action column. BuchungIsGesperrt combines such a check with
' booking state, closed periods and RAPP parameters to decide whether a record may still be
' edited. All SQL is built as text, with values passed through SqlText and run with the shared
' provider type.
Imports gecko.runtime

Namespace Sicherheit
Partial Public Class Zugriff

    ''' <summary>
    ''' Table name used by the existence checks in GetZugriffe, GetZugriffeForPrint,
    ''' GetZugriffeByUserLogin and Item.Add, and by the UpdateRow and DeleteRow calls in Item; the
    ''' SQL strings themselves spell Zugriff out, so renaming the table means changing both.
    ''' </summary>
    Private Const cTableName As String = "Zugriff"
    ''' <summary>
    ''' Provider type handed to every DataLayer and UsersModel call in this class, including those
    ''' in the nested Item class. It is Shared and not a constant, so assigning it changes the
    ''' dialect for all later calls in the process.
    ''' </summary>
    Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal by doubling each apostrophe, so a value
    ''' such as ab'c becomes ab''c and the literal closes where the surrounding quotes put it.
    ''' Nothing becomes an empty string, so a missing ID matches only rows whose column is empty.
    ''' Every caller writes the surrounding quotes itself, and table names and action columns do not
    ''' pass through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Decides whether a permission checkbox, given as one of the Action column names, makes sense
    ''' for a function ID; it does not look at any stored rights. The Select Case sorts IDs into
    ''' groups that allow only View, only Edit, only Add or only Execute, or all but some actions,
    ''' and unlisted IDs allow everything except Execute. pForWeb only matters for the
    ''' Führungshandbuch ID. Example: ("rReports", XEDIT, False) is in the first group and gives
    ''' False; ("Adresse", XDEL, False) reaches Case Else and gives True.
    ''' </summary>
    Public Shared ReadOnly Property ActionIsRelevant(ByVal funktionID As String, ByVal actionID As String, ByVal pForWeb As Boolean) As Boolean
        Get
            ' Starts as relevant so that any branch which does not clear it leaves the action
            ' enabled.
            Dim isRelevant As Boolean = True
            Select Case funktionID
                ' Report, periodic-work, deadline and similar view-only functions: only XVIEW is
                ' relevant, and Add, Edit, Delete and Execute are all reported as not relevant.
                Case Zugriff.ID.BakoReports, Zugriff.ID.BakoPeriodisch, Zugriff.ID.BakoPendenzen, Zugriff.ID.BakoBfsDatenerhebung,
                     Zugriff.ID.AnbuAbschreibungen1, Zugriff.ID.AnbuBudget, Zugriff.ID.AnbuRestatement, Zugriff.ID.AnbuReports,
                     Zugriff.ID.AnbuPendenzen, Zugriff.ID.PekoReports, Zugriff.ID.PekoPendenzen, Zugriff.ID.PekoPeriodisch,
                     Zugriff.ID.PekoPeriodischSozialhilfe, Zugriff.ID.PekoPeriodischFriedhof, Zugriff.ID.PekoZahlungenSH_Buchen,
                     Zugriff.ID.RappBuchen, Zugriff.ID.RappReports, Zugriff.ID.RappPeriodisch, Zugriff.ID.RappAutoStempelActivated,
                     Zugriff.ID.RappListenKore, Zugriff.ID.RappListenProjekt, Zugriff.ID.RappListenStundenkontrolle,
                     Zugriff.ID.Reports, Zugriff.ID.Akten, Zugriff.ID.AppointShowInfoIntern, Zugriff.ID.ProjPendenzen,
                     Zugriff.ID.ObjektReports, Zugriff.ID.Mietanfragen, Zugriff.ID.Schlüsselschrank
                    If actionID <> Zugriff.Action.View Then
                        isRelevant = False
                    End If

                ' Returns directly instead of clearing isRelevant; the outcome is the same, only
                ' View and Edit apply to the analysis function.
                Case Zugriff.ID.ObjektAnalyse
                    If (actionID = Zugriff.Action.View Or actionID = Zugriff.Action.Edit) = False Then
                        Return False
                    End If

                ' Document functions of the BAKO and PEKO modules: Add and Execute are not
                ' relevant, View, Edit and Delete are.
                Case Zugriff.ID.BakoDokumente, Zugriff.ID.PekoDokumente
                    If actionID = Zugriff.Action.Add Or actionID = Zugriff.Action.Execute Then
                        Return False
                    End If

                ' The access-rights and program-settings functions offer View and Edit only.
                Case Zugriff.ID.Zugriff, Zugriff.ID.Mandant
                    If (actionID = Zugriff.Action.View Or actionID = Zugriff.Action.Edit) = False Then
                        isRelevant = False
                    End If

                ' These three IDs are single switches where only the Edit column carries meaning;
                ' Edit on RappBuchungGesperrt is exactly what BuchungIsGesperrt asks HasZugriff
                ' for.
                Case Zugriff.ID.Administration, Zugriff.ID.AppointAddInPeriodeGesperrt, Zugriff.ID.RappBuchungGesperrt
                    If actionID <> Zugriff.Action.Edit Then
                        isRelevant = False
                    End If

                ' Only the Add column is relevant for group bookings, and only Execute for the
                ' appointment import in the next case.
                Case Zugriff.ID.RappGruppenBuchung
                    If actionID <> Zugriff.Action.Add Then
                        isRelevant = False
                    End If

                Case Zugriff.ID.RaumbelegungenImport
                    If actionID <> Zugriff.Action.Execute Then
                        isRelevant = False
                    End If

                ' Quality notifications support View, Edit and Delete; Add and Execute are not
                ' offered.
                Case Zugriff.ID.Qmeldungen
                    If actionID = Zugriff.Action.Execute Or actionID = Zugriff.Action.Add Then
                        isRelevant = False
                    End If

                ' Execute never applies to the manual. View applies in the Windows client but not
                ' when pForWeb is True, so ("Handbuch", XVIEW, True) gives False while
                ' ("Handbuch", XVIEW, False) gives True.
                Case Zugriff.ID.Führungshandbuch
                    If actionID = Zugriff.Action.Execute Then
                        isRelevant = False
                    ElseIf actionID = Zugriff.Action.View And pForWeb Then
                        isRelevant = False
                    End If

                ' Contracts, contract types and attendance times allow every action except
                ' Execute.
                Case Zugriff.ID.Verträge1, Zugriff.ID.Vertragsarten, Zugriff.ID.RappZeitKarte
                    If actionID = Zugriff.Action.Execute Then
                        isRelevant = False
                    End If

                ' Contract documents are view-only.
                Case Zugriff.ID.Vertragsdokumente
                    If actionID <> Zugriff.Action.View Then
                        isRelevant = False
                    End If

                Case Zugriff.ID.Raumbelegungen, Zugriff.ID.Veranstaltungen
                    If actionID = Zugriff.Action.Execute Then
                        isRelevant = False
                    End If

                ' Fallback for unlisted IDs: an ID beginning with the text Modul is treated as a
                ' module switch that only has View, and any other ID accepts every action except
                ' Execute. StartsWith is case-sensitive here, so an ID starting with modul falls
                ' under the second rule.
                Case Else
                    If funktionID.StartsWith("Modul") Then
                        If actionID <> Zugriff.Action.View Then
                            isRelevant = False
                        End If
                    ElseIf actionID = Zugriff.Action.Execute Then
                        isRelevant = False
                    End If
            End Select
            Return isRelevant
        End Get
    End Property

    ''' <summary>
    ''' Turns the function list of one module group into a DataTable for a permission editor: one
    ''' row per function with ID and label and four action flags, all set to False. When
    ''' includeZusatzFunktkionen is True every kind of function is listed, otherwise only
    ''' Geschäftsobjekte entries; dtRegistergruppen is passed through for the PEKO groups. Returns
    ''' Nothing for a group code FunktionsTabelleWindowsClient1 does not know, and a table with no
    ''' rows for a known group that has no entries of the requested kind.
    ''' </summary>
    Public Shared Function GetFunktionenWindowsClient(ByVal gruppeID As String,
                                                      ByVal includeZusatzFunktkionen As Boolean,
                                                      ByVal dtRegistergruppen As DataTable) As DataTable

        Dim list As List(Of WindowsClientFunktion)
        If (includeZusatzFunktkionen = True) Then
            list = FunktionsTabelleWindowsClient1(gruppeID, KindOfFunktionen.Alle, dtRegistergruppen)
        Else
            list = FunktionsTabelleWindowsClient1(gruppeID, KindOfFunktionen.Geschäftsobjekte, dtRegistergruppen)
        End If
        If (list Is Nothing) = False Then
            Dim dt = New DataTable
            With dt
                ' Column types are resolved by name with Type.GetType, giving String for ID and
                ' BEZ and Boolean for the flags. There is no XEXEC column and the Parent of each
                ' entry is not copied, so callers needing either must read the list itself.
                .Columns.Add("ID", Type.GetType("System.String"))
                .Columns.Add("BEZ", Type.GetType("System.String"))
                .Columns.Add("XVIEW", Type.GetType("System.Boolean"))
                .Columns.Add("XADD", Type.GetType("System.Boolean"))
                .Columns.Add("XEDIT", Type.GetType("System.Boolean"))
                .Columns.Add("XDEL", Type.GetType("System.Boolean"))
            End With
            Dim row As DataRow
            ' Rows are added in list order, which keeps the grouping and ordering laid out in
            ' FunktionsTabelleWindowsClient1.
            For Each item In list
                row = dt.NewRow
                row("ID") = item.ID
                row("BEZ") = item.BEZ
                row("XVIEW") = False
                row("XADD") = False
                row("XEDIT") = False
                row("XDEL") = False
                dt.Rows.Add(row)
            Next
            Return dt
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds the functions the Windows client lists for one module group, filtered by kind: Alle
    ''' returns the Geschäftsobjekte block, the Stammobjekte block and the entries only offered
    ''' under Alle, while Geschäftsobjekte and Stammobjekte return just their own block. Each entry
    ''' carries the function ID, a German label and a Parent heading shared by the whole group. The
    ''' optional register table is read only by the Fall, Fall_Basis and Fall_Gruppen branch. An
    ''' unknown group gives Nothing, a known group without matching entries gives an empty list.
    ''' </summary>
    Public Shared ReadOnly Property FunktionsTabelleWindowsClient1(ByVal gruppeID As String, ByVal pKindOfFunktionen As KindOfFunktionen, Optional ByVal dt As DataTable = Nothing) As List(Of WindowsClientFunktion)
        Get
        Dim entries As New List(Of WindowsClientFunktion)
        ' Parent is set once per branch and reused for every entry of that branch; its leading
        ' number or number and letter is part of the heading text, such as 4c followed by the
        ' module name.
        Dim parent As String = ""
        Select Case gruppeID

            '################################ ADDONS
            Case Sicherheit.Zugriff.Gruppe.AddOns
                ' The Add-ons branch ignores pKindOfFunktionen, so its two entries appear for
                ' every kind, including Stammobjekte.
                parent = "1 - Add-ons"
                entries.Add(New WindowsClientFunktion With {
                            .ID = Sicherheit.Zugriff.ID.Führungshandbuch, .BEZ = "Führungshandbuch", .Parent = parent})
                entries.Add(New WindowsClientFunktion With {
                            .ID = Sicherheit.Zugriff.ID.Organisator, .BEZ = "Organe und Gremien", .Parent = parent})

            '################################ FIBU
            Case Sicherheit.Zugriff.Gruppe.Fibu
                ' The heading combines a fixed prefix with the text gMODUL.Name returns for the
                ' module code FIBU; the other module branches below follow the same pattern with
                ' their own codes.
                parent = "8b - " & gMODUL.Name("FIBU")

                ' VB Or evaluates both comparisons; the test is simply true for Alle and for the
                ' block's own kind, and the same two-condition check guards every Geschäftsobjekte
                ' and Stammobjekte block in this property.
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.FibuBuchungen, .BEZ = "Buchungen", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Finanzkonto, .BEZ = "Finanzkonten", .Parent = parent})
                End If

                ' Blocks guarded by Alle alone hold settings and special rights and are listed
                ' only when all kinds are requested, which is what GetFunktionenWindowsClient asks
                ' for when includeZusatzFunktkionen is True.
                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.FibuInternCode, .BEZ = "Einstellungen", .Parent = parent})
                End If

                '################################ QMS
            Case Sicherheit.Zugriff.Gruppe.Qms
                parent = "7 - " & gMODUL.Name("QMS")

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsMeldungen, .BEZ = "Qualitätsmeldungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsCockpit, .BEZ = "Cockpit", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsPendenzen, .BEZ = "Fristenkontrolle QMS", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsInternCode, .BEZ = "Einstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsImportMeldungen, .BEZ = "Q-Meldungen übernehmen (Web)", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsImportProjekte, .BEZ = "Projektdaten übernehmen (Web)", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.QmsImportSitzungen, .BEZ = "Sitzungsdaten übernehmen (Web)", .Parent = parent})
                End If

                '############################### RAPP
            Case Sicherheit.Zugriff.Gruppe.Rapport
                ' The RAPP branch lists the booking functions, then the master data, then the
                ' Alle-only rights such as RappBuchungGesperrt, whose Edit right BuchungIsGesperrt
                ' checks.
                parent = "2 - " & gMODUL.Name("RAPP")

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappEdit, .BEZ = "Stundenrapporte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappZeitKarte, .BEZ = "Präsenzzeiten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappViewZeiten, .BEZ = "Leistungskontrolle", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappAuftrag, .BEZ = "Aufträge", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Projekt, .BEZ = "Projekte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappPeriodisch, .BEZ = "Periodische Arbeiten LE", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappBuchen, .BEZ = "Leistungen buchen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappRechnungen, .BEZ = "Rechnungen LE", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappReports, .BEZ = "Auswertungen LE", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappBereich, .BEZ = "Geschäftsbereiche", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Mitarbeiter, .BEZ = "Mitarbeitende", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappSollStd, .BEZ = "Sollstunden", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappKonto, .BEZ = "Leistungsarten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kostenstelle, .BEZ = "Kostenstellen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kostenträger, .BEZ = "Kostenträger", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappSpesen, .BEZ = "Spesentarif", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappDienstleistung, .BEZ = "DL Tarif", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappInternCode, .BEZ = "Einstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappBuchungGesperrt, .BEZ = "Gesperrte Buchungen verwalten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappFremdRapporte, .BEZ = "Rapporte anderer Mitarbeitenden", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappAutoStempelActivated, .BEZ = "Manuelle PZ-Stempelungen sperren", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappGruppenBuchung, .BEZ = "Gruppenbuchungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappListenKore, .BEZ = "Listen Kostenrechnung", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappListenProjekt, .BEZ = "Listen Projekte, Auftrag", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.RappListenStundenkontrolle, .BEZ = "Listen Stundenkontrolle", .Parent = parent})
                End If


                '############################### BAKO
            Case Sicherheit.Zugriff.Gruppe.Bau
                ' BAKO documents are listed only under Alle; ActionIsRelevant offers them View,
                ' Edit and Delete.
                parent = "3 - " & gMODUL.Name("BAKO")

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoGesuche, .BEZ = "Baugesuche verwalten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoBfsEdit, .BEZ = "Projekte Baustatistik", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoBfsDatenerhebung, .BEZ = "Datenerhebung BAU/GWR", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoTraktanden, .BEZ = "Traktandenlisten Bau", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoPendenzen, .BEZ = "Fristenkontrolle Bau", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoPeriodisch, .BEZ = "Periodische Arbeiten Bau", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoReports, .BEZ = "Auswertungen Bau", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoBereich, .BEZ = "Leitverfahren", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoProdukt, .BEZ = "Produkte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoKPunkt, .BEZ = "Verfahrensschritte Bau", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoTarif, .BEZ = "Gebührentarif Bau", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Auflage, .BEZ = "Auflagen/Bedingungen", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoInternCode, .BEZ = "Einstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.BakoDokumente, .BEZ = "Dokumente", .Parent = parent})
                End If

                '####################################### PEKO
            Case Sicherheit.Zugriff.Gruppe.Fall, gecko.lib.Sicherheit.Zugriff.Gruppe.Fall_Basis, gecko.lib.Sicherheit.Zugriff.Gruppe.Fall_Gruppen
                ' One branch serves the main PEKO group and its basis and groups variants.
                ' Register entries come from the caller's DataTable rather than from constants, so
                ' the listed registers depend on the rows supplied.
                parent = "4 - " & gMODUL.Name("PEKO")
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    ' Without a register table this part adds nothing; the fixed PEKO entries
                    ' below still follow for Fall and Fall_Basis.
                    If (dt Is Nothing) = False Then
                        ' An empty ID is not one of the three sub-group codes, so
                        ' GetDependingRegistergruppen returns all eight register codes owned by
                        ' the Friedhof, Sozialhilfe and Pflegefinanzierung groups; those are left
                        ' out here because their own branches list them.
                        Dim regs() As String = GetDependingRegistergruppen("")
                        Dim regID As String, found As Boolean
                        ' Each row's ID is read through Format.ToString and compared exactly with
                        ' the eight codes. Example: a row with ID WSH is skipped, while a row with
                        ' ID ABC and BEZ Register ABC becomes the entry pRegisterABC labelled
                        ' Register ABC.
                        For Each row As DataRow In dt.Rows
                            regID = gecko.runtime.Format.ToString(row("ID"))
                            found = False
                            For i As Integer = 0 To regs.Length - 1
                                If regID = regs(i) Then
                                    found = True : Exit For
                                End If
                            Next
                            If found = False Then
                                entries.Add(New WindowsClientFunktion With {
                                                .ID = "pRegister" & regID, .BEZ = gecko.runtime.Format.ToString(row("BEZ")), .Parent = parent})
                            End If
                        Next
                    End If
                End If

                ' Fall_Gruppen stops after the register entries; only Fall and Fall_Basis also get
                ' the meeting, deadline, periodic, report, master-data and Alle-only functions.
                If gruppeID = gecko.lib.Sicherheit.Zugriff.Gruppe.Fall Or gruppeID = gecko.lib.Sicherheit.Zugriff.Gruppe.Fall_Basis Then
                    If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                        entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoTraktanden, .BEZ = "Traktandenlisten", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoPendenzen, .BEZ = "Fristenkontrolle GK", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoPeriodisch, .BEZ = "Periodische Arbeiten GK", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoReports, .BEZ = "Auswertungen Geschäfte", .Parent = parent})
                    End If

                    If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoBereich, .BEZ = "Registergruppen", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoKPunkt, .BEZ = "Verfahrensschritte", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoTarif, .BEZ = "Gebührentarif", .Parent = parent})
                    End If

                    If pKindOfFunktionen = KindOfFunktionen.Alle Then
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoInternCode, .BEZ = "Einstellungen", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoDokumente, .BEZ = "Dokumente", .Parent = parent})
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoBuchungen, .BEZ = "Buchungen (Kontoführung)", .Parent = parent})
                    End If
                End If

            ' The Friedhof group lists its two registers as pRegisterFR and pRegisterTO, with
            ' labels from Akte.GruppenBezeichnung, followed by graves and periodic work; its
            ' Stammobjekte block reuses the Adresse and PekoKPunkt IDs that other groups list too.
            Case gecko.lib.Sicherheit.Zugriff.Gruppe.FallFriedhof
                parent = "4b - " & gMODUL.Name("PEKO_FR")
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    Dim subModule = gecko.lib.Sicherheit.Zugriff.GetDependingRegistergruppen(gecko.lib.Sicherheit.Zugriff.Gruppe.FallFriedhof)
                    For i As Integer = 0 To subModule.Length - 1
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = "pRegister" & subModule(i),
                                    .BEZ = gecko.lib.Registerkontrolle.Akte.GruppenBezeichnung(subModule(i), True, False),
                                    .Parent = parent})
                    Next
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Grab, .BEZ = "Gräber", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoPeriodischFriedhof, .BEZ = "Periodische Arbeiten FR", .Parent = parent})
                End If
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.Adresse, .BEZ = "Kontakte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                    .ID = Sicherheit.Zugriff.ID.PekoKPunkt, .BEZ = "Verfahrensschritte", .Parent = parent})
                End If

            ' The Sozialhilfe group builds pRegisterWSH, pRegisterALBV and pRegisterMBH the same
            ' way, then its own functions; here Kontakte and Finanzkonten sit in the
            ' Geschäftsobjekte block, while other groups put those IDs under Stammobjekte.
            Case gecko.lib.Sicherheit.Zugriff.Gruppe.FallSozialhilfe
                parent = "4c - " & gMODUL.Name("PEKO_SH")
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    Dim subModule = gecko.lib.Sicherheit.Zugriff.GetDependingRegistergruppen(gecko.lib.Sicherheit.Zugriff.Gruppe.FallSozialhilfe)
                    For i As Integer = 0 To subModule.Length - 1
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = "pRegister" & subModule(i),
                                    .BEZ = gecko.lib.Registerkontrolle.Akte.GruppenBezeichnung(subModule(i), False, False),
                                    .Parent = parent})
                    Next
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoDossiersSH, .BEZ = "Sozialstatistik", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoPlausExCentral, .BEZ = "Datenerhebung", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Adresse, .BEZ = "Kontakte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Finanzkonto, .BEZ = "Finanzkonten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                                    .ID = Sicherheit.Zugriff.ID.PekoPeriodischSozialhilfe, .BEZ = "Periodische Arbeiten SH", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.PekoZahlungenSH_Buchen, .BEZ = "Zahlungen FIBU buchen", .Parent = parent})
                End If
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Landcodes, .BEZ = "Länder, Nationalitäten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kantone, .BEZ = "Kantone", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Gemeinden1, .BEZ = "Gemeinden", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Postleitzahlen, .BEZ = "Postleitzahlen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Sozialleistungsträger, .BEZ = "Sozialleistungsträger", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Berufe, .BEZ = "Berufe", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Branchen, .BEZ = "Branchen", .Parent = parent})
                End If

            ' The Pflegefinanzierung group has only the register entries pRegisterPF, pRegisterPFS
            ' and pRegisterPFH, so asking for Stammobjekte returns an empty list, not Nothing.
            Case gecko.lib.Sicherheit.Zugriff.Gruppe.FallPflegefinanzierung
                parent = "4d - " & gMODUL.Name("PEKO_PF")
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    Dim subModule = gecko.lib.Sicherheit.Zugriff.GetDependingRegistergruppen(gecko.lib.Sicherheit.Zugriff.Gruppe.FallPflegefinanzierung)
                    For i As Integer = 0 To subModule.Length - 1
                        entries.Add(New WindowsClientFunktion With {
                                    .ID = "pRegister" & subModule(i),
                                    .BEZ = gecko.lib.Registerkontrolle.Akte.GruppenBezeichnung(subModule(i), False, False),
                                    .Parent = parent})
                    Next

                End If


                '####################################### SCHL Schlüsselverwaltung
            Case Sicherheit.Zugriff.Gruppe.Schlüssel
                ' Key management lists key issues and the key cabinet as business objects and
                ' locking plans and the key directory as master data; it has no Alle-only entries.
                parent = "5 - " & gMODUL.Name("KEYMGT")

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Schlüsselausgabe1, .BEZ = "Schlüsselabgaben", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Schlüsselschrank, .BEZ = "Schlüsselschrank", .Parent = parent})
                End If
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Schlüsselplan, .BEZ = "Schliesspläne", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Schlüssel, .BEZ = "Schlüsselverzeichnis", .Parent = parent})
                End If


                '############################### ANBU
            Case Sicherheit.Zugriff.Gruppe.Anlagen
                parent = "6 - " & gMODUL.Name("ANBU")

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Geschäftsobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuAnlagen, .BEZ = "Anlagen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuAbschreibungen1, .BEZ = "Abschreibungsrechnung", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuBudget, .BEZ = "Budgetierung", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuKlassen, .BEZ = "Anlagenklassen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Finanzkonto, .BEZ = "Finanzkonten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuPendenzen, .BEZ = "Fristenkontrolle Anlagen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuReports, .BEZ = "Auswertungen Inventar", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuKlassen, .BEZ = "Anlagenklassen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Finanzkonto, .BEZ = "Finanzkonten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kostenstelle, .BEZ = "Kostenstellen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kostenträger, .BEZ = "Kostenträger", .Parent = parent})
                End If

                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuInternCode, .BEZ = "Einstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuDokumente, .BEZ = "Dokumente", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuBuchungen, .BEZ = "Buchungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.AnbuHistory, .BEZ = "Historie", .Parent = parent})
                End If


                '###################################### BASIS
            Case Sicherheit.Zugriff.Gruppe.Basis
                ' The Basis branch has no Geschäftsobjekte block, so that kind yields an empty
                ' list; the rights-related IDs Zugriff, Mandant and Administration are listed only
                ' under Alle.
                parent = "9 - Einstellungen"
                If pKindOfFunktionen = KindOfFunktionen.Alle Or pKindOfFunktionen = KindOfFunktionen.Stammobjekte Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Area, .BEZ = "Mandanten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Anwender, .BEZ = "Anwenderkonten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Adresse, .BEZ = "Kontakte", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Grundstück, .BEZ = "Grundstücke", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Strasse, .BEZ = "Strassen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Finanzkonto, .BEZ = "Finanzkonten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Landcodes, .BEZ = "Länder, Nationalitäten", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Kantone, .BEZ = "Kantone", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Gemeinden1, .BEZ = "Gemeinden", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Postleitzahlen, .BEZ = "Postleitzahlen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Prozess, .BEZ = "Prozesse", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Geschäft1, .BEZ = "Geschäfts-Nrn.", .Parent = parent})
                End If
                If pKindOfFunktionen = KindOfFunktionen.Alle Then
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Einstellungen, .BEZ = "Einstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Zugriff, .BEZ = "Zugriffsberechtigungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Mandant, .BEZ = "Programmeinstellungen", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.xPathEdit, .BEZ = "Netzwerkzugriffe", .Parent = parent})
                    entries.Add(New WindowsClientFunktion With {
                                .ID = Sicherheit.Zugriff.ID.Administration, .BEZ = "Administration", .Parent = parent})
                End If

            ' Nothing here, as opposed to an empty list, tells callers the group code is unknown;
            ' GetFunktionenWindowsClient passes that on as a Nothing table.
            Case Else
                Return Nothing

        End Select

        Return entries
        End Get
    End Property

    ''' <summary>
    ''' Maps a sub-group code to the register group codes it owns. Friedhof, Sozialhilfe and
    ''' Pflegefinanzierung each get their own codes; any other value, including an empty string,
    ''' gets all eight in the fixed order FR, TO, WSH, ALBV, MBH, PF, PFS, PFH. Nothing compares
    ''' equal to an empty string in VB and so also takes the last branch. Each call builds a new
    ''' array, so a caller can change the result without affecting later calls.
    ''' </summary>
    Public Shared Function GetDependingRegistergruppen(ByVal pSubModulID As String) As String()

        If pSubModulID = gecko.lib.Sicherheit.Zugriff.Gruppe.FallSozialhilfe Then
            ' Dim s(2) declares upper bound 2, so the array has three elements; the same holds for
            ' the other declarations below.
            Dim s(2) As String
            s(0) = "WSH"
            s(1) = "ALBV"
            s(2) = "MBH"
            Return s

        ElseIf pSubModulID = gecko.lib.Sicherheit.Zugriff.Gruppe.FallPflegefinanzierung Then
            Dim s(2) As String
            s(0) = "PF"
            s(1) = "PFS"
            s(2) = "PFH"
            Return s

        ElseIf pSubModulID = gecko.lib.Sicherheit.Zugriff.Gruppe.FallFriedhof Then
            Dim s(1) As String
            s(0) = "FR"
            s(1) = "TO"
            Return s

        Else
            Dim s(7) As String
            s(0) = "FR"
            s(1) = "TO"
            s(2) = "WSH"
            s(3) = "ALBV"
            s(4) = "MBH"
            s(5) = "PF"
            s(6) = "PFS"
            s(7) = "PFH"
            Return s
        End If
    End Function

    ''' <summary>
    ''' Copies each entry's ID and BEZ into a key/value pair in list order; Parent is dropped, so
    ''' the result no longer shows which heading an entry belongs to.
    ''' </summary>
    Public Shared Function FunktionenToList(ByVal funktionen As List(Of WindowsClientFunktion)) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        For Each item In funktionen
            list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(item.ID, item.BEZ))
        Next
        Return list
    End Function
    ''' <summary>
    ''' Builds the general function list for the given language; each label comes from
    ''' GetZugriffsBezeichnung, so KontoFIBU shows as Finanzkonten or Finance accounts and
    ''' gInternCode as Einstellungen or Settings.
    ''' </summary>
    Public Shared Function LoadFunktionenAllgemein(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Anwender", GetZugriffsBezeichnung("Anwender", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("subjekte", GetZugriffsBezeichnung("subjekte", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("KontoFIBU", GetZugriffsBezeichnung("KontoFIBU", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("fBuchungen", GetZugriffsBezeichnung("fBuchungen", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Kostenstelle", GetZugriffsBezeichnung("Kostenstelle", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Kostenträger", GetZugriffsBezeichnung("Kostenträger", sprachCode)))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gInternCode", GetZugriffsBezeichnung("gInternCode", sprachCode)))
        Return list
    End Function
    ''' <summary>
    ''' Unlike the other lists, every label here is fixed German text and sprachCode is not read, so
    ''' an English caller still gets German labels.
    ''' </summary>
    Public Shared Function LoadFunktionenPortfolio(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("bRelation", "Grundstücke"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Mietanfragen", "Mietanfragen"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Surveillance", "Arealüberwachung"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Feedbacks", "Feedbacks"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("Strasse", "Strassen"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gBuilding", "Liegenschaften"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gBudget", "Budgets"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gPlanung", "Instandsetzung"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gWartung", "Wartung, Kontrollen"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gSchaden", "Reparaturen"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gAnalyse", "SWOT Analyse"))
        list.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("gReports", "Auswertungen"))
        Return list
    End Function

    ''' <summary>
    ''' Agenda and room functions use the lower-case library IDs; raum resolves to Ressourcen or
    ''' Rooms and wTarif to Preisliste or Price list.
    ''' </summary>
    Public Shared Function LoadFunktionenAgenda(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("raum", GetZugriffsBezeichnung("raum", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("material", GetZugriffsBezeichnung("material", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("wTarif", GetZugriffsBezeichnung("wTarif", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("raumstdplan", GetZugriffsBezeichnung("raumstdplan", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("caldays", GetZugriffsBezeichnung("caldays", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("appointments", GetZugriffsBezeichnung("appointments", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("events", GetZugriffsBezeichnung("events", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("agenda", GetZugriffsBezeichnung("agenda", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("rechnung", GetZugriffsBezeichnung("rechnung", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("appointimport", GetZugriffsBezeichnung("appointimport", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' Rapport IDs are passed as their stored strings: rProdukt is the RappAuftrag ID and labels as
    ''' Aufträge, and xEditGesperrt is RappBuchungGesperrt, the right BuchungIsGesperrt checks.
    ''' </summary>
    Public Shared Function LoadFunktionenRapport(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("rBereich", GetZugriffsBezeichnung("rBereich", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Mitarbeiter", GetZugriffsBezeichnung("Mitarbeiter", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("rKonto", GetZugriffsBezeichnung("rKonto", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("rSollStd", GetZugriffsBezeichnung("rSollStd", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Spesen", GetZugriffsBezeichnung("Spesen", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("rProdukt", GetZugriffsBezeichnung("rProdukt", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("rStempelung", GetZugriffsBezeichnung("rStempelung", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("xEditGesperrt", GetZugriffsBezeichnung("xEditGesperrt", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' Three contract IDs, labelled by the Verträge1, Vertragsarten and Vertragsdokumente branches
    ''' of GetZugriffsBezeichnung.
    ''' </summary>
    Public Shared Function LoadFunktionenVertragsmanagement(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("VertragArt", GetZugriffsBezeichnung("VertragArt", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Vertrag", GetZugriffsBezeichnung("Vertrag", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("VertragDok", GetZugriffsBezeichnung("VertragDok", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' jKPunkt matches ProjKPunkt, which shares the Projektverfahren label with Projektschritte.
    ''' </summary>
    Public Shared Function LoadFunktionenProjektmanagement(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("jBereich", GetZugriffsBezeichnung("jBereich", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("jKPunkt", GetZugriffsBezeichnung("jKPunkt", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Projekt", GetZugriffsBezeichnung("Projekt", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' KeyOrganizer is the Schlüsselausgabe1 ID and labels as Schlüsselabgaben or Key issues.
    ''' </summary>
    Public Shared Function LoadFunktionenSchlüsselverwaltung(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("KeyPlan", GetZugriffsBezeichnung("KeyPlan", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Key", GetZugriffsBezeichnung("Key", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("KeyOrganizer", GetZugriffsBezeichnung("KeyOrganizer", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' Every entry except aInventar takes its label from GetZugriffsBezeichnung; aInventar has a
    ''' fixed label because the lookup has no branch for it and would return the ID text.
    ''' </summary>
    Public Shared Function LoadFunktionenAddOnsWeb(ByVal sprachCode As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        list.Add(New KeyValuePair(Of String, String)("Geschäft", GetZugriffsBezeichnung("Geschäft", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("qPendenzView", GetZugriffsBezeichnung("qPendenzView", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Journal", GetZugriffsBezeichnung("Journal", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Dokumente", GetZugriffsBezeichnung("Dokumente", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Organisator", GetZugriffsBezeichnung("Organisator", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Handbuch", GetZugriffsBezeichnung("Handbuch", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("aInventar", "Inventar"))
        list.Add(New KeyValuePair(Of String, String)("Artikel", GetZugriffsBezeichnung("Artikel", sprachCode)))
        list.Add(New KeyValuePair(Of String, String)("Bestellung", GetZugriffsBezeichnung("Bestellung", sprachCode)))
        Return list
    End Function

    ''' <summary>
    ''' Decides whether a record may still be edited and returns an empty string if so, otherwise a
    ''' short German reason. Checks run in a fixed order: the record must be found exactly once, a
    ''' booked record is locked in any case, a user with Edit on RappBuchungGesperrt then passes
    ''' every remaining check, and others are further blocked by a closed booking period and, for
    ''' Stunden, by a closed balance, the system account or a locked account code. tableName goes
    ''' into the SQL unquoted, so it must be an existing table name.
    ''' </summary>
    Public Shared Function BuchungIsGesperrt(ByVal tableName As String,
                                             ByVal belegID As String,
                                             ByVal dimensionID As String,
                                             ByVal userLogin As String,
                                             ByVal connectSharedUsersDb As String,
                                             ByVal connectString As String) As String
        Dim sql As String
        ' Stunden rows are matched by ID and RESSOURCE and joined to the Stamm entry of type K for
        ' the same BEREICH and KONTO, which supplies VCODE for the account-code check at the end.
        ' Because of the inner join, a Stunden row without such a Stamm entry is not found and the
        ' method returns an empty string.
        If (tableName = "Stunden") Then
            sql = "SELECT Stunden.VERBUCHT"
            sql &= ", Stunden.DATUM"
            sql &= ", Stunden.ABSCHLUSS"
            sql &= ", Stunden.KONTO"
            sql &= ", Stamm.VCODE"
            sql &= " FROM Stunden"
            sql &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
            sql &= " AND Stunden.KONTO=Stamm.ID"
            sql &= " AND Stamm.TYP='K')"
            sql &= " WHERE Stunden.ID='" & SqlText(belegID) & "'"
            sql &= " AND Stunden.RESSOURCE='" & SqlText(dimensionID) & "'"

        ElseIf (tableName = "ZeitKarte" Or tableName = "PzStempel") Then
            sql = "Select VERBUCHT, DATUM From " & tableName
            sql &= " Where ID='" & SqlText(belegID) & "'"
            sql &= " And RESSOURCE='" & SqlText(dimensionID) & "'"

        ElseIf tableName = "Faktura" Then
            ' BUCHDT here and DATUM1 for Pendenz are aliased to DATUM so the date can be read
            ' under one column name further down.
            sql = "SELECT VERBUCHT, BUCHDT As DATUM FROM " & tableName
            sql &= " WHERE ID='" & SqlText(belegID) & "'"

        ElseIf tableName = "Pendenz" Then
            sql = "Select VERBUCHT, DATUM1 As DATUM From " & tableName
            sql &= " Where ID='" & SqlText(belegID) & "'"
            sql &= " And BEREICH='" & SqlText(dimensionID) & "'"

        ElseIf tableName = "Akte" Then
            ' Akte rows are read without a VERBUCHT column; the booked check below is skipped for
            ' them and only the date rules apply.
            sql = "Select DATUM From " & tableName
            sql &= " Where ID='" & SqlText(belegID) & "'"
            sql &= " And GRUPPE='" & SqlText(dimensionID) & "'"

        Else
            ' Any other table is queried for VERBUCHT and DATUM by ID alone.
            sql = "Select VERBUCHT, DATUM From " & tableName
            sql &= " Where ID='" & SqlText(belegID) & "'"

        End If

        ' The record is read from connectString; connectSharedUsersDb is used only for the user
        ' lookup inside HasZugriff.
        Dim dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        ' A missing result or a row count other than one, whether zero or several, counts as not
        ' locked and returns an empty string.
        If dt Is Nothing Then
            Return String.Empty
        ElseIf dt.Rows.Count <> 1 Then
            Return String.Empty
        End If

        Dim r = dt.Rows(0)

        If (tableName <> "Akte") Then
            ' VERBUCHT is compared with J in upper case; a booked record is locked before any
            ' permission check, so even holders of the RappBuchungGesperrt right cannot edit it.
            Dim verbucht = gecko.runtime.Format.ToString(r("VERBUCHT"))
            If (verbucht.ToUpper = "J") Then
                Return "Datensatz verbucht."
            End If
        End If

        ' From here on every lock can be lifted by the Edit right on RappBuchungGesperrt, looked
        ' up for userLogin through HasZugriff.
        If Zugriff.HasZugriff(userLogin, Zugriff.ID.RappBuchungGesperrt, Zugriff.Action.Edit, connectSharedUsersDb, connectString) Then
            Return ""
        End If

        Dim datum = gecko.runtime.Format.ToString(r("DATUM"))
        ' Stunden, ZeitKarte, PzStempel and Faktura keep the exact date, so the period check uses
        ' that day. For every other table a valid date is moved to 31 December of its year, so a
        ' record dated anywhere in year N is checked against the period containing 31.12.N. An
        ' invalid or empty date is passed on unchanged.
        If (tableName = "Stunden" Or
            tableName = "ZeitKarte" Or
            tableName = "PzStempel" Or
            tableName = "Faktura") Then
        Else
            If gecko.runtime.Validation.IsDate(datum) Then
                datum = "31.12." & Convert.ToDateTime(datum).ToString("yyyy")
            End If
        End If
        ' A closed booking period for the resulting date blocks the record for everyone without
        ' the override right.
        If gecko.lib.Rapport.Data.BuchPeriodeIsClosed(datum, True, connectString) Then
            Return "Buchungsperiode gesperrt."
        End If

        If tableName = "Stunden" Then
            ' ABSCHLUSS 1 marks a closed balance and blocks the hour entry; otherwise the RAPP
            ' client parameters are loaded to check the system account and the locked account
            ' codes.
            Dim abs = gecko.runtime.Format.ToString(r("ABSCHLUSS"))
            If abs.ToUpper = "1" Then
                Return "Saldo abgeschlossen."
            Else
                Dim config = New gecko.lib.Karteien.Mandant.CurrentParameter(gecko.lib.Karteien.Mandant.GruppeCd.RAPP, connectString, False)
                Dim systemKtoID As String = config.RappKtoVerfallGLZ
                ' An empty RappKtoVerfallGLZ disables the system-account check; when it is set, a
                ' Stunden row booked on exactly that KONTO is locked.
                If systemKtoID.Length <> 0 Then
                    Dim ktoID As String = gecko.runtime.Format.ToString(r("KONTO"))
                    If systemKtoID = ktoID Then
                        Return "Systembuchung gesperrt"
                    End If
                End If
                ' Only when RappKontierungAbwGesperrt is True are hours on accounts whose VCODE,
                ' compared in upper case, is F, U, C, B, K, G or T locked; any other code, or an
                ' empty one, passes.
                If (config.RappKontierungAbwGesperrt = True) Then
                    Dim verCode = gecko.runtime.Format.ToString(r("VCODE"))
                    If verCode.ToUpper = "F" Or
                        verCode.ToUpper = "U" Or
                        verCode.ToUpper = "C" Or
                        verCode.ToUpper = "B" Or
                        verCode.ToUpper = "K" Or
                        verCode.ToUpper = "G" Or
                        verCode.ToUpper = "T" Then
                        Return "Zeitkonto gesperrt"
                    End If
                End If
            End If
        End If

        ' Reaching the end means no check applied and the record is editable.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Returns the label for a function ID: English when sprachCode is exactly en, German for any
    ''' other value, including an empty one. IDs without a branch come back unchanged, so lists
    ''' built with this method show the raw ID for unknown functions. The comparisons use the ID
    ''' constants, so the stored strings decide the match, for example KontoFIBU for Finanzkonto.
    ''' </summary>
    Public Shared Function GetZugriffsBezeichnung(ByVal funktionID As String, ByVal sprachCode As String) As String
        If funktionID = Zugriff.ID.Subjekte Then
            If sprachCode = "en" Then
                Return "Subjects (Accounts, Offices, etc.)"
            Else
                Return "Subjekte (Kontakte)"
            End If
        ElseIf funktionID = Zugriff.ID.KalenderTage Then
            If sprachCode = "en" Then
                Return "Calendar"
            Else
                Return "Feiertage, Ferienpläne, Sitzungsdaten"
            End If
        ElseIf funktionID = Zugriff.ID.Einstellungen Then
            If sprachCode = "en" Then
                Return "Settings"
            Else
                Return "Einstellungen"
            End If
        ElseIf funktionID = Zugriff.ID.Anwender Then
            If sprachCode = "en" Then
                Return "Users"
            Else
                Return "Anwenderkonten"
            End If
        ElseIf funktionID = Zugriff.ID.Finanzkonto Then
            If sprachCode = "en" Then
                Return "Finance accounts"
            Else
                Return "Finanzkonten"
            End If
        ElseIf funktionID = Zugriff.ID.FibuBuchungen Then
            If sprachCode = "en" Then
                Return "Finance settings"
            Else
                Return "Finanzbuchungen"
            End If
        ElseIf funktionID = Zugriff.ID.Kostenstelle Then
            If sprachCode = "en" Then
                Return "Cost centers"
            Else
                Return "Kostenstellen"
            End If
        ElseIf funktionID = Zugriff.ID.Kostenträger Then
            If sprachCode = "en" Then
                Return "Profit centers"
            Else
                Return "Kostenträger"
            End If
        ElseIf funktionID = Zugriff.ID.RaumbelegungenImport Then
            If sprachCode = "en" Then
                Return "Import Schedules"
            Else
                Return "Stundenpläne, Touren importieren"
            End If
        ElseIf funktionID = Zugriff.ID.ResTarif Then
            If sprachCode = "en" Then
                Return "Price list"
            Else
                Return "Preisliste"
            End If
        ElseIf funktionID = Zugriff.ID.AppointShowInfoIntern Then
            If sprachCode = "en" Then
                Return "Calendar: Show more Informations"
            Else
                Return "Kalender: interne Informationen zeigen"
            End If
        ElseIf funktionID = Zugriff.ID.Raumbelegungen Then
            If sprachCode = "en" Then
                Return "Appointments"
            Else
                Return "Raumreservationen"
            End If
        ElseIf funktionID = Zugriff.ID.Veranstaltungen Then
            If sprachCode = "en" Then
                Return "Events"
            Else
                Return "Veranstaltungen"
            End If
        ElseIf funktionID = Zugriff.ID.Agenda Then
            If sprachCode = "en" Then
                Return "Scheduler"
            Else
                Return "Agenda"
            End If
        ElseIf funktionID = Zugriff.ID.AppointAddInPeriodeGesperrt Then
            If sprachCode = "en" Then
                Return "Appointments: Permis closed periods"
            Else
                Return "Agenda: Editieren in gesperrten Perioden zulassen"
            End If
        ElseIf funktionID = Zugriff.ID.Unterrichtstabelle Then
            If sprachCode = "en" Then
                Return "Schedules"
            Else
                Return "Unterrichtstabelle"
            End If
        ElseIf funktionID = Zugriff.ID.Belegungseinheiten Then
            If sprachCode = "en" Then
                Return "Rooms"
            Else
                Return "Ressourcen"
            End If
        ElseIf funktionID = Zugriff.ID.Raumzubehör Then
            If sprachCode = "en" Then
                Return "Room Accessories"
            Else
                Return "Raumzubehör"
            End If
        ElseIf funktionID = Zugriff.ID.Schlüsselplan Then
            If sprachCode = "en" Then
                Return "Locking plans"
            Else
                Return "Schliesspläne"
            End If
        ElseIf funktionID = Zugriff.ID.Schlüssel Then
            If sprachCode = "en" Then
                Return "Keys"
            Else
                Return "Schlüssel"
            End If
        ElseIf funktionID = Zugriff.ID.Schlüsselausgabe1 Then
            If sprachCode = "en" Then
                Return "Key issues"
            Else
                Return "Schlüsselabgaben"
            End If
        ElseIf funktionID = Zugriff.ID.RappKonto Then
            If sprachCode = "en" Then
                Return "Activities"
            Else
                Return "Leistungsarten"
            End If
        ElseIf funktionID = Zugriff.ID.RappAuftrag Then
            If sprachCode = "en" Then
                Return "Projects"
            Else
                Return "Aufträge"
            End If
        ElseIf funktionID = Zugriff.ID.RappBereich Then
            If sprachCode = "en" Then
                Return "Organizational Units"
            Else
                Return "Organisationseinheiten"
            End If
        ElseIf funktionID = Zugriff.ID.Mitarbeiter Then
            If sprachCode = "en" Then
                Return "Employees"
            Else
                Return "MitarbeiterIn"
            End If
        ElseIf funktionID = Zugriff.ID.RappSollStd Then
            If sprachCode = "en" Then
                Return "Schedules"
            Else
                Return "Sollstunden"
            End If
        ElseIf funktionID = Zugriff.ID.RappSpesen Then
            If sprachCode = "en" Then
                Return "Charges"
            Else
                Return "Spesenpositionen"
            End If
        ElseIf funktionID = Zugriff.ID.RappZeitKarte Then
            If sprachCode = "en" Then
                Return "Attendance times"
            Else
                Return "Präsenzzeiten"
            End If
        ElseIf funktionID = Zugriff.ID.RappFremdRapporte Then
            If sprachCode = "en" Then
                Return "Timesheets of other employees"
            Else
                Return "Leistungserfassung: Fremdrapporte"
            End If
        ElseIf funktionID = Zugriff.ID.RappBuchungGesperrt Then
            If sprachCode = "en" Then
                Return "Manage blocked timesheets"
            Else
                Return "Gesperrte Buchungen verwalten"
            End If
        ElseIf funktionID = Zugriff.ID.Qmeldungen Then
            If sprachCode = "en" Then
                Return "Quality Notifications"
            Else
                Return "Qualitätsmeldungen"
            End If
        ElseIf funktionID = Zugriff.ID.Organisator Then
            If sprachCode = "en" Then
                Return "Committees"
            Else
                Return "Organe, Gremien"
            End If
        ElseIf funktionID = Zugriff.ID.Führungshandbuch Then
            If sprachCode = "en" Then
                Return "Management Manual"
            Else
                Return "Führungshandbuch"
            End If
        ElseIf funktionID = Zugriff.ID.Verträge1 Then
            If sprachCode = "en" Then
                Return "Agreements"
            Else
                Return "Verträge"
            End If
        ElseIf funktionID = Zugriff.ID.Vertragsarten Then
            If sprachCode = "en" Then
                Return "Kind of Agreements"
            Else
                Return "Vertragsarten"
            End If
        ElseIf funktionID = Zugriff.ID.Vertragsdokumente Then
            If sprachCode = "en" Then
                Return "Documents (Agreement)"
            Else
                Return "Vertragsdokumente"
            End If
        ElseIf funktionID = Zugriff.ID.Sitzungen Then
            If sprachCode = "en" Then
                Return "Meetings"
            Else
                Return "Sitzungskontrolle"
            End If
        ElseIf funktionID = Zugriff.ID.ProjBereich Then
            If sprachCode = "en" Then
                Return "Project types"
            Else
                Return "Projektarten"
            End If
        ElseIf funktionID = Zugriff.ID.Projekt Then
            If sprachCode = "en" Then
                Return "Projects"
            Else
                Return "Projekte"
            End If
        ElseIf funktionID = Zugriff.ID.Geschäft1 Then
            If sprachCode = "en" Then
                Return "Business Cases"
            Else
                Return "Geschäfte"
            End If
        ElseIf funktionID = Zugriff.ID.Projektschritte Or funktionID = Zugriff.ID.ProjKPunkt Then
            If sprachCode = "en" Then
                Return "Projects (Milestones)"
            Else
                Return "Projektverfahren"
            End If
        ElseIf funktionID = Zugriff.ID.Akten Then
            If sprachCode = "en" Then
                Return "Records and business cases"
            Else
                Return "Akten, Geschäftsfälle, Dossiers"
            End If
        ElseIf funktionID = Zugriff.ID.Artikel Then
            If sprachCode = "en" Then
                Return "Material, Equipment"
            Else
                Return "Material, Geräte"
            End If
        ElseIf funktionID = Zugriff.ID.Bestellung Then
            If sprachCode = "en" Then
                Return "Orders"
            Else
                Return "Bestellungen"
            End If
        ElseIf funktionID = Zugriff.ID.Rechnungen Then
            If sprachCode = "en" Then
                Return "Billing"
            Else
                Return "Rechnungen"
            End If
        ElseIf funktionID = Zugriff.ID.Reports Then
            If sprachCode = "en" Then
                Return "Reports"
            Else
                Return "Auswertungen"
            End If
        ElseIf funktionID = Zugriff.ID.QmsPendenzen Then
            If sprachCode = "en" Then
                Return "Tasks"
            Else
                Return "Aufgaben und Fristen"
            End If
        ElseIf funktionID = Zugriff.ID.Journal1 Then
            If sprachCode = "en" Then
                Return "Comments"
            Else
                Return "Journal (Notizen, Kommentare)"
            End If
        ElseIf funktionID = Zugriff.ID.Dokumente Then
            If sprachCode = "en" Then
                Return "Documents"
            Else
                Return "Dokumente"
            End If
        Else
            Return funktionID
        End If
    End Function

#Region "Funktionen Sicherheit.Zugriff.DefTbl"


    ''' <summary>
    ''' Loads the permission rows stored directly under kontoID, ordered by FUNKTION, with the five
    ''' action columns. Group rights are not merged in; GetZugriffeByUserLogin does that. Returns
    ''' Nothing when the Zugriff table does not exist, when the query yields no table or when no row
    ''' matches, so callers test for Nothing rather than for an empty table.
    ''' </summary>
    Public Shared Function GetZugriffe(ByVal kontoID As String, ByVal connectString As String) As DataTable
        Dim dt As DataTable = Nothing

        ' The existence check lets the method run against databases without a Zugriff table and
        ' return Nothing there.
        If gecko.runtime.DataLayer.DbTableExists(cTableName, connectString, pt, "LC") Then

            Dim sql As String
            sql = "SELECT FUNKTION, XVIEW, XADD"
            sql &= ", XEDIT, XDEL, XEXEC"
            sql &= " FROM Zugriff"
            sql &= " WHERE UserID='" & SqlText(kontoID) & "'"
            sql &= " Order By FUNKTION"

            Dim dt2 As DataTable = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt2 IsNot Nothing Then
                If dt2.Rows.Count <> 0 Then
                    dt = dt2
                End If
            End If
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Loads all permission rows for printing, joined to either user accounts or roles, with the
    ''' columns renamed Name, Modul, FUNKTION, View, Add, Edit, Del and Exec and sorted by name,
    ''' then function. Unlike the other getters it hands back whatever GetData returns, so an
    ''' existing but empty result arrives as a table with no rows.
    ''' </summary>
    Public Shared Function GetZugriffeForPrint(ByVal pPrintUserGroups As Boolean, ByVal connectString As String) As DataTable
        Dim dt As DataTable = Nothing

        If gecko.runtime.DataLayer.DbTableExists(cTableName, connectString, pt, "LC") Then

            ' pPrintUserGroups chooses the joined table: Portal_Users for users, or MyInternCode
            ' limited to GRUPPE ROLLE for roles. Zugriff.UserID is matched against that table's
            ' ID, so only rows whose UserID is found in the chosen table are printed.
            Dim usersTable = "Portal_Users"
            If pPrintUserGroups Then
                usersTable = "MyInternCode"
            End If

            Dim sql As String
            sql = "SELECT " & usersTable & ".BEZ As Name, Zugriff.LC As Modul"
            sql &= ", Zugriff.FUNKTION"
            ' The bracketed aliases quote View, Add and the other short names for SQL Server,
            ' where several of them are reserved words.
            sql &= ", Zugriff.XVIEW As [View]"
            sql &= ", Zugriff.XADD As [Add]"
            sql &= ", Zugriff.XEDIT As [Edit]"
            sql &= ", Zugriff.XDEL As [Del]"
            sql &= ", Zugriff.XEXEC As [Exec]"
            sql &= " FROM Zugriff"
            sql &= " INNER JOIN " & usersTable & " ON (Zugriff.UserID=" & usersTable & ".ID)"
            If pPrintUserGroups Then
                sql &= " WHERE " & usersTable & ".GRUPPE='ROLLE'"
            End If
            sql &= " ORDER BY " & usersTable & ".BEZ, Zugriff.FUNKTION"

            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Loads the permission rows that apply to a login: those stored under its user ID and those
    ''' stored under that user's group, combined in one unordered result. The same FUNKTION can
    ''' appear twice, once from each, and the caller decides how to merge the flags. Returns Nothing
    ''' when the table is missing, the query yields no table or no row matches.
    ''' </summary>
    Public Shared Function GetZugriffeByUserLogin(ByVal userLogin As String, ByVal connectString As String) As DataTable
        Dim dt As DataTable = Nothing

        If gecko.runtime.DataLayer.DbTableExists(cTableName, connectString, pt, "LC") Then
            Dim sql As String

            '##################### Abfrage
            Dim userID = gecko.runtime.UsersModel.Users.UserId(userLogin, connectString, pt)
            Dim gruppe As String = String.Empty
            ' The group is only looked up for a non-empty user ID; an unknown login leaves both
            ' empty.
            If userID.Length <> 0 Then
                gruppe = gecko.runtime.UsersModel.Users.UserGruppe(userID, connectString, pt)
            End If

            ' Builds the IN list, for example ('u17','staff') with a group or ('u17') without; an
            ' unknown login gives ('') and matches only rows with an empty UserID.
            Dim ids As String = "('" & SqlText(userID) & "'"
            If gruppe.Length <> 0 Then
                ids &= ",'" & SqlText(gruppe) & "'"
            End If
            ids &= ")"

            sql = "SELECT FUNKTION, XVIEW, XADD"
            sql &= ", XEDIT, XDEL, XEXEC"
            sql &= " FROM Zugriff"
            sql &= " WHERE UserID IN " & ids

            '################### Ausführen
            Dim dt2 As DataTable = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt2 IsNot Nothing Then
                If dt2.Rows.Count <> 0 Then
                    dt = dt2
                End If
            End If
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Answers whether a login may perform actionID on a function, counting rights stored on the
    ''' user and on the user's group. View on RappFremdRapporte is also granted by View on
    ''' stdrapportf or SelMitarbeiter; every other request checks the single ID. actionID must be
    ''' one of the Action column names, because the private overload uses it as a column name.
    ''' </summary>
    Public Shared Function HasZugriff(ByVal userLogin As String,
                                      ByVal pFunktionsID As String,
                                      ByVal actionID As String,
                                      ByVal connectUsersDb As String,
                                      ByVal connectString As String) As Boolean
        Dim isOK As Boolean = False
        ' VB And evaluates both comparisons; only this exact function and action pair is widened
        ' to three IDs.
        If pFunktionsID = Zugriff.ID.RappFremdRapporte And actionID = Zugriff.Action.View Then
            Dim funktionsID() As String = {Zugriff.ID.RappFremdRapporte, "stdrapportf",
                                           "SelMitarbeiter"}
            isOK = HasZugriff(userLogin, funktionsID, actionID, connectUsersDb, connectString)
        Else
            Dim funktionsID() As String = {pFunktionsID}
            isOK = HasZugriff(userLogin, funktionsID, actionID, connectUsersDb, connectString)
        End If
        Return isOK
    End Function

    ''' <summary>
    ''' Checks whether any Zugriff row for the user or the user's group, for any of the given
    ''' function IDs, has '1' in the action column. User and group are resolved in connectUsersDb
    ''' when that string is non-empty and in connectString otherwise, while the Zugriff query always
    ''' runs on connectString. connectUsersDb must not be Nothing, since its Length is read.
    ''' </summary>
    Private Shared Function HasZugriff(ByVal userLogin As String,
                                       ByVal funktionsID() As String,
                                       ByVal actionID As String, ByVal connectUsersDb As String,
                                       ByVal connectString As String) As Boolean

        Dim usersDb As String = connectString
        If connectUsersDb.Length <> 0 Then
            usersDb = connectUsersDb
        End If

        Dim userID = gecko.runtime.UsersModel.Users.UserId(userLogin, usersDb, pt)
        Dim gruppe As String = String.Empty
        If userID.Length <> 0 Then
            gruppe = gecko.runtime.UsersModel.Users.UserGruppe(userID, usersDb, pt)
        End If

        ' Same IN list shape as in GetZugriffeByUserLogin: the user ID and, when one exists, the
        ' group.
        Dim userIDs As String = "('" & SqlText(userID) & "'"
        If gruppe.Length <> 0 Then
            userIDs &= ",'" & SqlText(gruppe) & "'"
        End If
        userIDs &= ")"

        ' Each ID is quoted and followed by a comma, and the Substring call then drops the last
        ' comma. Example: rEditFremdeRapp, stdrapportf and SelMitarbeiter become
        ' ('rEditFremdeRapp','stdrapportf','SelMitarbeiter'). The public overload always supplies
        ' at least one ID.
        Dim ids As String = "("
        For i As Integer = 0 To funktionsID.Length - 1
            ids &= "'" & SqlText(funktionsID(i)) & "',"
        Next
        ids = ids.Substring(0, ids.Length - 1)
        ids &= ")"

        '################## Abfrage x.View
        Dim sql(3) As String
        ' The upper-cased action is both the selected column and the filter, so only a granted
        ' flag can come back; for XVIEW the query reads SELECT XVIEW FROM Zugriff WHERE UserID IN
        ' (...) AND FUNKTION IN (...) AND XVIEW='1'.
        sql(0) = "SELECT " & actionID.ToUpper & " FROM Zugriff"
        sql(1) = " WHERE UserID IN " & userIDs
        sql(2) = " AND FUNKTION IN " & ids
        sql(3) = " AND " & actionID.ToUpper & "='1'"

        Dim s As String = gecko.runtime.DataLayer.GetSingleStringValue(String.Concat(sql), Nothing, connectString, pt, "", Nothing)
        ' Any single matching row grants the right, and no row or any other value yields False; a
        ' right on the group therefore cannot be withdrawn by a user row holding '0'.
        If s = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' One permission row of a role for one function, with the five action flags. Save writes the
    ''' instance's values under the Rolle and Funktion key, while Add and Delete work only from
    ''' their arguments and do not read the instance fields.
    ''' </summary>
    Public Class Item

        ''' <summary>
        ''' Rolle fills the UserID key column and Funktion the FUNKTION column when saving; both
        ''' start empty so Save can report which one is missing.
        ''' </summary>
        Private _rolle As String = String.Empty
        Private _funktion As String = String.Empty
        Private _xExec As Boolean = False
        Private _xAdd As Boolean = False
        Private _xEdit As Boolean = False
        Private _xDel As Boolean = False
        Private _xView As Boolean = False

        Public Property Rolle() As String
            Get
                Return _rolle
            End Get
            Set(value As String)
                _rolle = value
            End Set
        End Property

        Public Property Funktion() As String
            Get
                Return _funktion
            End Get
            Set(value As String)
                _funktion = value
            End Set
        End Property

        Public Property AllowExec As Boolean
            Get
                Return _xExec
            End Get
            Set(value As Boolean)
                _xExec = value
            End Set
        End Property

        Public Property AllowAdd As Boolean
            Get
                Return _xAdd
            End Get
            Set(value As Boolean)
                _xAdd = value
            End Set
        End Property

        Public Property AllowEdit As Boolean
            Get
                Return _xEdit
            End Get
            Set(value As Boolean)
                _xEdit = value
            End Set
        End Property

        Public Property AllowDelete As Boolean
            Get
                Return _xDel
            End Get
            Set(value As Boolean)
                _xDel = value
            End Set
        End Property

        Public Property AllowView As Boolean
            Get
                Return _xView
            End Get
            Set(value As Boolean)
                _xView = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the flags for Rolle and Funktion through DataLayer.UpdateRow, keyed on UserID and
        ''' FUNKTION, and returns the result's error message. A missing Rolle or Funktion is
        ''' reported before any database call. benutzerID is passed to UpdateRow as the acting user,
        ''' and the table's existence is not checked here, unlike in Add.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            If _rolle.Length = 0 Then
                Return "ROLLE nicht definiert."
            End If
            If _funktion.Length = 0 Then
                Return "FUNKTION nicht definiert."
            End If

            Dim keyFields() As String = {Zugriff.DefTbl.UserID, Zugriff.DefTbl.FUNKTION}
            Dim keyValues() As String = {_rolle, _funktion}
            Dim columns() As String = {Zugriff.DefTbl.XEXEC,
                                       Zugriff.DefTbl.XADD,
                                       Zugriff.DefTbl.XEDIT,
                                       Zugriff.DefTbl.XDEL,
                                       Zugriff.DefTbl.XVIEW}
            ' Flags are written as the text 1 or 0, the same value HasZugriff compares against;
            ' the array order follows the columns array, so XEXEC is first and XVIEW last.
            Dim values() As String = {"0", "0", "0", "0", "0"}
            If _xExec = True Then
                values(0) = "1"
            End If
            If _xAdd = True Then
                values(1) = "1"
            End If
            If _xEdit = True Then
                values(2) = "1"
            End If
            If _xDel = True Then
                values(3) = "1"
            End If
            If _xView = True Then
                values(4) = "1"
            End If

            Dim res = gecko.runtime.DataLayer.UpdateRow(cTableName, keyFields, keyValues, columns, values, benutzerID, connectString, Zugriff.pt, False, False)

            Return res.ErrorMessage

        End Function

        ''' <summary>
        ''' Writes CODE J for the userId and functionId key as the SYSTEM user, and only when the
        ''' Zugriff table exists; the action flags are not set by this call.
        ''' </summary>
        Public Sub Add(ByVal functionId As String, ByVal userId As String, ByVal connectString As String)
            If (gecko.runtime.DataLayer.DbTableExists(cTableName, connectString, Zugriff.pt, "LC") = True) Then
                Dim keyFields() As String = {Zugriff.DefTbl.UserID, Zugriff.DefTbl.FUNKTION}
                Dim keyValues() As String = {userId, functionId}
                Dim columns() As String = {"CODE"}
                Dim values() As String = {"J"}
                Dim res = gecko.runtime.DataLayer.UpdateRow(cTableName,
                                                            keyFields,
                                                            keyValues,
                                                            columns,
                                                            values,
                                                            "SYSTEM",
                                                            connectString,
                                                            Zugriff.pt,
                                                            False,
                                                            False)
            End If
        End Sub

        ''' <summary>
        ''' Removes the row for the userId and functionId key and returns the data layer's error
        ''' message.
        ''' </summary>
        Public Function Delete(ByVal functionId As String, ByVal userId As String, ByVal connectString As String) As String
            Dim keyFields() As String = {Zugriff.DefTbl.UserID, Zugriff.DefTbl.FUNKTION}
            Dim keyValues() As String = {userId, functionId}
            Dim res = gecko.runtime.DataLayer.DeleteRow(cTableName, keyFields, keyValues, connectString, Zugriff.pt)
            Return res.ErrorMessage
        End Function

    End Class

#End Region
    ''' <summary>
    ''' Removes every Zugriff row, for all users and roles, whose FUNKTION is one of the listed IDs.
    ''' The IN list is fixed text; extending it means adding another quoted ID, with a comma between
    ''' entries and none after the last.
    ''' </summary>
    Public Shared Sub DeleteUnusedFunctions(ByVal connectString As String)
        Dim sqlIn As String = "'aDokument', 'aDelDocs', 'bDelDocs','pDelDocs','rDelDocs', 'bDLZ1',"
        sqlIn &= "'bDossierAdd','bImportNEST','bRelationEdit','pAdrExport','rUmlage','xOrganisator',"
        sqlIn &= "'qPeriodisch','qWebPortal','qReports','rAuftragView', 'Pendenzen', 'Parzelle',"
        sqlIn &= "'pFreeArchiv','pImportQMS','rImportWeb','pPublishData','pRegisterBK','pRegisterPFF','pRegisterKKP',"
        sqlIn &= "'RappListe01b','RappListe06','RappListe09a','RappListe12a','RappListe12b','RappListe13',"
        sqlIn &= "'RappListe15','RappListe16','RappListe18','RappListe19','RappListe22'"

        Dim sql As String = "DELETE FROM Zugriff"
        sql &= " WHERE FUNKTION IN (" & sqlIn & ")"
        Dim a = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)

    End Sub

#Region "Types"


    ''' <summary>
    ''' Entry of the function lists: ID is what the FUNKTION column stores, BEZ the German label and
    ''' Parent the group heading. All three start as empty strings.
    ''' </summary>
    Public Class WindowsClientFunktion
        Public ID As String = ""
        Public BEZ As String = ""
        Public Parent As String = ""
    End Class

    ''' <summary>
    ''' Filter for FunktionsTabelleWindowsClient1: Alle lists every block, the other two list only
    ''' the entries of their own kind.
    ''' </summary>
    Public Enum KindOfFunktionen
        Alle = 0
        Geschäftsobjekte = 1
        Stammobjekte = 2
    End Enum

#End Region
End Class
End Namespace
