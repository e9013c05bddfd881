Imports gecko.Lib

' Tests of Sicherheit, Schlüssel, Qms, Organisator, Projekte, Aufgaben, Auftragskontrolle, Policenverwaltung.
Public Class SicherheitTests

    ''' <summary>
    ''' Needs no database: the rights catalogue is read only through shared methods of
    ''' Sicherheit.Zugriff, so this checks fixed catalogue content for the Windows client.
    ''' </summary>
    <Fact>
    Public Sub RightsCatalogue()
        ' ActionIsRelevant is expected to report False for the XADD action on bReports, so the add
        ' right is not part of that function's catalogue entry.
        Assert.False(Sicherheit.Zugriff.ActionIsRelevant("bReports", "XADD", False))
        Dim dt = Sicherheit.Zugriff.GetFunktionenWindowsClient("QMS", False, Nothing)
        ' The QMS module lists three functions, and qMeldungen comes first. Its XADD cell comes
        ' back as Object, which is why CBool converts it; the add flag is expected to be off.
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal("qMeldungen", dt.Rows(0)("ID"))
        Assert.False(CBool(dt.Rows(0)("XADD")))
        ' An unknown module name yields Nothing rather than an empty table, so callers must check
        ' for Nothing before reading Rows.
        Assert.Null(Sicherheit.Zugriff.GetFunktionenWindowsClient("GIBTSNICHT", False, Nothing))
        ' With the language code en, the label for the lower-case key subjekte comes back in
        ' English.
        Assert.Equal("Subjects (Accounts, Offices, etc.)", Sicherheit.Zugriff.GetZugriffsBezeichnung("subjekte", "en"))
        ' The second path builds the business-object table and flattens it with FunktionenToList.
        ' It gives the same count of three as the table above, so both ways of reading the QMS
        ' catalogue agree.
        Dim lst = Sicherheit.Zugriff.FunktionenToList(Sicherheit.Zugriff.FunktionsTabelleWindowsClient1("QMS", Sicherheit.Zugriff.KindOfFunktionen.Geschäftsobjekte))
        Assert.Equal(3, lst.Count)
    End Sub

    ''' <summary>
    ''' Rights are saved under a role, here a user ID, and are then checked by login e-mail. Save
    ''' returns an empty string on success and a German message on failure, so every call is
    ''' compared with "".
    ''' </summary>
    <Fact>
    Public Sub StoreListCheckRights()
        ' TestDb.NewDb creates a fresh database holding only the named tables and returns its
        ' connection string. Every later call in the test takes that string as cs.
        Dim cs = TestDb.NewDb("Zugriff", "Portal_Users", "MyInternCode")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE", "'U1','Muster','u1@x','G1'")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE", "'U2','Beispiel','u2@x','G1'")
        ' Only AllowAdd is set, so U1 gets XADD on rRapport but, as checked below, not XDEL.
        Assert.Equal("", New Sicherheit.Zugriff.Item With {.Rolle = "U1", .Funktion = "rRapport", .AllowAdd = True}.Save("u", cs))
        Assert.Equal("", New Sicherheit.Zugriff.Item With {.Rolle = "U1", .Funktion = "rStunden", .AllowView = True}.Save("u", cs))
        ' A right without a Funktion is refused before anything is stored. The count of two rights
        ' for U1 further down shows that no third row was written.
        Assert.Equal("FUNKTION nicht definiert.", New Sicherheit.Zugriff.Item With {.Rolle = "U1"}.Save("u", cs))
        ' HasZugriff resolves the login u1@x to user U1 through Portal_Users and then looks up the
        ' right for that user.
        Assert.True(Sicherheit.Zugriff.HasZugriff("u1@x", "rRapport", "XADD", "", cs))
        Assert.False(Sicherheit.Zugriff.HasZugriff("u1@x", "rRapport", "XDEL", "", cs))
        ' U2 shares group G1 with U1 but holds no own right, and no right was saved for G1, so the
        ' check fails.
        Assert.False(Sicherheit.Zugriff.HasZugriff("u2@x", "rRapport", "XADD", "", cs))
        Assert.Equal(2, Sicherheit.Zugriff.GetZugriffe("U1", cs).Rows.Count)
        ' GetZugriffeForPrint lists the two rights with the user's BEZ as Name. Both rows belong
        ' to U1, so the first one shows U1's name.
        Dim pr = Sicherheit.Zugriff.GetZugriffeForPrint(False, cs)
        Assert.NotNull(pr)
        Assert.Equal(2, pr.Rows.Count)
        Assert.Equal("Muster", pr.Rows(0)("Name"))
        ' Delete takes the function and the role as arguments, so an empty Item is enough to call
        ' it. Only the rRapport right of U1 remains.
        Assert.Equal("", New Sicherheit.Zugriff.Item().Delete("rStunden", "U1", cs))
        Assert.Equal(1, Sicherheit.Zugriff.GetZugriffe("U1", cs).Rows.Count)
    End Sub

    ''' <summary>
    ''' BuchungIsGesperrt returns an empty string when a booking may still be changed and a reason
    ''' text when it may not. The two invoice rows differ only in VERBUCHT.
    ''' </summary>
    <Fact>
    Public Sub BookingLock()
        Dim cs = TestDb.NewDb("Faktura", "Zugriff", "Portal_Users", "MyInternCode", "Mandant", "Stunden", "Stamm")
        Ins(cs, "Faktura", "ID, TYP, BUCHDT, VERBUCHT", "'f1','E','03.03.2025','J'")
        Ins(cs, "Faktura", "ID, TYP, BUCHDT, VERBUCHT", "'f2','E','03.03.2025','N'")
        ' f1 has VERBUCHT='J', so it is reported as booked without any period being closed.
        Assert.Equal("Datensatz verbucht.", Sicherheit.Zugriff.BuchungIsGesperrt("Faktura", "f1", "", "u", "", cs))
        Assert.Equal("", Sicherheit.Zugriff.BuchungIsGesperrt("Faktura", "f2", "", "u", "", cs))
        ' A MyInternCode row of group BUCHJ with ID 2025 and OPTION1='J' closes the year 2025. The
        ' BUCHDT 03.03.2025 of f2 falls into that year, so the same call that passed before now
        ' reports the closed period.
        Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ, OPTION1", "'BUCHJ','2025','2025','J'")
        Assert.Equal("Buchungsperiode gesperrt.", Sicherheit.Zugriff.BuchungIsGesperrt("Faktura", "f2", "", "u", "", cs))
    End Sub

    ''' <summary>
    ''' A right saved under group G1 applies to U1, whose GRUPPE is G1, and the user may be named by
    ''' BEZ instead of e-mail.
    ''' </summary>
    <Fact>
    Public Sub HasZugriff_GroupRightsAndForeignReportView()
        Dim cs = TestDb.NewDb("Zugriff", "Portal_Users")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE", "'U1','Muster','u1@x','G1'")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE", "'U2','Beispiel','u2@x','G2'")
        ' a right of the user's group counts for the user; login by name works like by e-mail
        Assert.Equal("", New Sicherheit.Zugriff.Item With {.Rolle = "G1", .Funktion = "rRapport", .AllowEdit = True}.Save("u", cs))
        Assert.True(Sicherheit.Zugriff.HasZugriff("Muster", "rRapport", "XEDIT", "", cs))
        ' U2 belongs to G2, which holds no right, and an unknown login matches no user row, so
        ' both checks are False.
        Assert.False(Sicherheit.Zugriff.HasZugriff("u2@x", "rRapport", "XEDIT", "", cs))
        Assert.False(Sicherheit.Zugriff.HasZugriff("unbekannt@x", "rRapport", "XEDIT", "", cs))
        ' viewing other staff's reports is also granted by stdrapportf; other actions are not
        Assert.Equal("", New Sicherheit.Zugriff.Item With {.Rolle = "U2", .Funktion = "stdrapportf", .AllowView = True, .AllowEdit = True}.Save("u", cs))
        ' The right was saved for stdrapportf, yet it answers a query on rEditFremdeRapp. It does
        ' so for viewing only, even though AllowEdit was also set.
        Assert.True(Sicherheit.Zugriff.HasZugriff("u2@x", "rEditFremdeRapp", "XVIEW", "", cs))
        Assert.False(Sicherheit.Zugriff.HasZugriff("u2@x", "rEditFremdeRapp", "XEDIT", "", cs))
    End Sub

    ''' <summary>
    ''' Hours bookings are checked for a closed balance, a system account and a closed period. A
    ''' user right can lift the locks.
    ''' </summary>
    <Fact>
    Public Sub BuchungIsGesperrt_RightAndHoursChecks()
        Dim cs = TestDb.NewDb("Stunden", "Stamm", "Zugriff", "Portal_Users", "MyInternCode", "Mandant")
        ' The Mandant row for SYSTEM and RAPP names KV, so that moving s2 to account KV later
        ' yields the system-booking message.
        Ins(cs, "Mandant", "ID, MODUL, FELD0", "'SYSTEM','RAPP','KV'")
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, VCODE, GULTIGVON, GULTIGBIS", "'K','K1','B1','Arbeit','V','-','-'")
        ' s1 is dated 2024 with ABSCHLUSS 1 and s2 is dated 2025 with ABSCHLUSS 0, so only s1
        ' gives the closed-balance message.
        Ins(cs, "Stunden", "ID, RESSOURCE, BEREICH, KONTO, DATUM, VERBUCHT, ABSCHLUSS", "'s1','M1','B1','K1','03.03.2024','N',1")
        Ins(cs, "Stunden", "ID, RESSOURCE, BEREICH, KONTO, DATUM, VERBUCHT, ABSCHLUSS", "'s2','M1','B1','K1','03.03.2025','N',0")
        Assert.Equal("Saldo abgeschlossen.", Sicherheit.Zugriff.BuchungIsGesperrt("Stunden", "s1", "M1", "u1@x", "", cs))
        Assert.Equal("", Sicherheit.Zugriff.BuchungIsGesperrt("Stunden", "s2", "M1", "u1@x", "", cs))
        TestDb.Exec(cs, "UPDATE Stunden SET KONTO='KV' WHERE ID='s2'")
        ' The master row for KV, with VCODE 'K', is added before the system-booking check is run.
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, VCODE, GULTIGVON, GULTIGBIS", "'K','KV','B1','Verfall GLZ','K','-','-'")
        Assert.Equal("Systembuchung gesperrt", Sicherheit.Zugriff.BuchungIsGesperrt("Stunden", "s2", "M1", "u1@x", "", cs))
        ' the year 2024 is closed, unless the user holds the right to edit locked bookings
        Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ, OPTION1", "'BUCHJ','2024','2024','J'")
        ' s1 still has ABSCHLUSS 1, yet it now reports the closed period instead of the closed
        ' balance. So once the year is closed, the period message is the one returned.
        Assert.Equal("Buchungsperiode gesperrt.", Sicherheit.Zugriff.BuchungIsGesperrt("Stunden", "s1", "M1", "u1@x", "", cs))
        ' The user row is needed so that u1@x resolves to U1, whose right is then found.
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE", "'U1','Muster','u1@x','G1'")
        Assert.Equal("", New Sicherheit.Zugriff.Item With {.Rolle = "U1", .Funktion = "xEditGesperrt", .AllowEdit = True}.Save("u", cs))
        ' With xEditGesperrt, s1 passes completely: neither the period lock nor its closed balance
        ' produces a message.
        Assert.Equal("", Sicherheit.Zugriff.BuchungIsGesperrt("Stunden", "s1", "M1", "u1@x", "", cs))
    End Sub

    ''' <summary>
    ''' SetNewTable replaces the whole list stored for an ID rather than adding to it. Both staff
    ''' visibility and document access use the same pattern.
    ''' </summary>
    <Fact>
    Public Sub VisibleStaffAndDocumentGroups()
        Dim cs = TestDb.NewDb("StdZugriff", "Stamm", "ZugriffDokument")
        Ins(cs, "Stamm", "TYP, ID, BEZ, GULTIGVON, GULTIGBIS", "'M','M2','Zwei','-','-'")
        Ins(cs, "Stamm", "TYP, ID, BEZ, GULTIGVON, GULTIGBIS", "'M','M3','Drei','-','-'")
        ' M1 may view the reports of M2 and M3. The Stamm rows of type M supply the names that
        ' LoadZugriffe returns.
        Assert.Equal("", Sicherheit.ZugriffRapporte.SetNewTable("M1", New ArrayList From {"M2", "M3"}, "u", cs))
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM StdZugriff WHERE ID='M1'"))
        Dim dt = Sicherheit.ZugriffRapporte.LoadZugriffe("M1", "", cs)
        Assert.Equal(2, dt.Rows.Count)
        ' The first row carries the BEZ of M2 from Stamm, which shows that LoadZugriffe joins the
        ' staff master data.
        Assert.Equal("Zwei", dt.Rows(0)("BEZ"))
        ' Calling again with only M3 drops M2 and leaves one row, so the stored list is replaced,
        ' not merged.
        Assert.Equal("", Sicherheit.ZugriffRapporte.SetNewTable("M1", New ArrayList From {"M3"}, "u", cs))
        Assert.Equal(1, Sicherheit.ZugriffRapporte.LoadZugriffe("M1", "", cs).Rows.Count)
        ' Document groups are stored in ZugriffDokument, keyed by USERID, one row per group.
        Assert.Equal("", Sicherheit.ZugriffDokumente.SetNewTable("U1", New ArrayList From {"D1", "D2"}, "u", cs))
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM ZugriffDokument WHERE USERID='U1'"))
    End Sub

    ''' <summary>
    ''' Changing a user's e-mail must carry the new login into every place that stores it:
    ''' Portal_Users, GRUPPE2 of the staff row and Settings.ANWENDER.
    ''' </summary>
    <Fact>
    Public Sub UserAccounts()
        Dim cs = TestDb.NewDb("Portal_Users", "Stamm", "Settings", "MyInternCode", "QmsPendenz", "QmsPenZugriff", "JumboZugriff", "Jumbo",
                              "Portal_UserRoles", "Portal_UserAccounts", "Portal_Roles", "Zugriff", "ZugriffBereich", "ZugriffDokument")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE, WEBUSER, AUTHUSER", "'U1','Muster','u1@x','G1',1,0")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL, GRUPPE, WEBUSER, AUTHUSER", "'U2','Beispiel','u2@x','G1',1,0")
        ' The staff row M1 holds the old login u1@x in GRUPPE2, and Settings holds it in ANWENDER.
        ' Both are expected to follow the change.
        Ins(cs, "Stamm", "TYP, ID, BEZ, GRUPPE2, GULTIGVON, GULTIGBIS", "'M','M1','Muster','u1@x','-','-'")
        Ins(cs, "Settings", "ANWENDER", "'u1@x'")
        Assert.Equal(2, Sicherheit.Anwender.GetUsers(True, cs).Rows.Count)
        ' SetNewEmail returns an array whose first element is the error text, which is empty on
        ' success.
        Dim r = Sicherheit.Anwender.SetNewEmail("U1", "new@x", True, cs)
        Assert.Equal("", r(0))
        Assert.Equal("new@x", Value(cs, "SELECT EMAIL FROM Portal_Users WHERE ID='U1'"))
        Assert.Equal("new@x", Value(cs, "SELECT GRUPPE2 FROM Stamm WHERE ID='M1'"))
        Assert.Equal("new@x", Value(cs, "SELECT ANWENDER FROM Settings"))
        ' UserIsUnique is False for u2@x because U2 already uses that address.
        Assert.False(Sicherheit.Anwender.UserIsUnique("u2@x", "", cs))
        ' A GUID in the temp-file name keeps parallel or repeated runs from writing to the same
        ' file.
        Dim f = Path.Combine(Path.GetTempPath(), "u-" & Guid.NewGuid().ToString("N") & ".xml")
        Assert.Equal("", Sicherheit.Anwender.Publish(f, False, cs))
        Assert.True(File.Exists(f))
        ' Delete also returns the error text as the first array element. Afterwards only U1 is
        ' left in GetUsers.
        Assert.Equal("", Sicherheit.Anwender.Delete("U2", True, cs)(0))
        Assert.Equal(1, Sicherheit.Anwender.GetUsers(True, cs).Rows.Count)
        ' the main-admin check stays in force: no password given, no admin
        Assert.False(New Sicherheit.Anwender().IsMainAdmin("hauptadmin", ""))
    End Sub

    ''' <summary>
    ''' AddRole returns the new role's ID, 36 characters long, the length of a hyphenated GUID
    ''' string. That ID links users to the role.
    ''' </summary>
    <Fact>
    Public Sub RolesAndCurrentUser()
        Dim cs = TestDb.NewDb("Portal_Roles", "Portal_UserRoles", "Portal_Users")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL", "'U1','Muster','u1@x'")
        Ins(cs, "Portal_Users", "ID, BEZ, EMAIL", "'U2','Beispiel','u2@x'")
        Dim roles As New Sicherheit.Roles()
        Dim g = roles.AddRole("Leser", cs)
        Assert.Equal(36, g.Length)
        ' AddUserRole is shared and its result is not checked. Membership is confirmed through
        ' GetRoleMembers instead.
        Sicherheit.Roles.AddUserRole(g, "U1", cs)
        Sicherheit.Roles.AddUserRole(g, "U2", cs)
        Assert.Equal(2, roles.GetRoleMembers(g, cs).Rows.Count)
        ' DeleteUserRole removes only U2's link, leaving the role itself and U1 as a member.
        Assert.Equal("", roles.DeleteUserRole(g, "U2", cs))
        Assert.Equal(1, roles.GetRoleMembers(g, cs).Rows.Count)
        Assert.Equal(1, roles.GetPortalRoles(cs).Rows.Count)
        ' With an empty login, CurrentUser takes the Windows user name cut to 20 characters. That
        ' is why the expected value is shortened the same way.
        Dim cu As New Sicherheit.CurrentUser("", cs)
        Dim expected = Environment.UserName
        If expected.Length > 20 Then expected = expected.Substring(0, 20)
        Assert.Equal(expected, cu.Login)
        ' When an e-mail is given, CurrentUser finds the Portal_Users row and exposes its ID.
        Assert.Equal("U1", New Sicherheit.CurrentUser("u1@x", cs).UserID)
    End Sub

    ''' <summary>
    ''' These tables are created together for every key test: plans, plan-building links, keys,
    ''' holders, addresses and Mandant.
    ''' </summary>
    Private Shared ReadOnly KeyTables As String() = {"KeyPlan", "KeyPlanGebRel", "KeyNr", "KeyInhaber", "Adresse", "Mandant"}

    ''' <summary>
    ''' Plans are saved by number, mapped both ways between plan number and generated ID, and linked
    ''' to a building through that ID.
    ''' </summary>
    <Fact>
    Public Sub LockingPlans()
        Dim cs = TestDb.NewDb(KeyTables)
        Assert.Equal("", New Schlüssel.Schliessplan.Item With {.PlanNr = "P1", .Bezeichnung = "Schulhaus"}.Save("u", cs))
        Assert.Equal("", New Schlüssel.Schliessplan.Item With {.PlanNr = "P2", .Bezeichnung = "Turnhalle"}.Save("u", cs))
        Dim id = Schlüssel.Schliessplan.ID("P1", cs)
        Assert.Equal(36, id.Length)
        Assert.Equal("P1", Schlüssel.Schliessplan.PlanNr(id, cs))
        ' SetSchliessplan stores in KeyPlanGebRel the link from building GEB1 to the plan's
        ' generated ID.
        Assert.Equal("", Schlüssel.SchliessplanGebäudeZuweisung.SetSchliessplan("GEB1", id, "u", cs))
        Assert.Equal(id, Value(cs, "SELECT PLANID FROM KeyPlanGebRel WHERE GEBID='GEB1'"))
        ' Deleting a plan returns an error array. Removing P2 leaves one row in KeyPlan.
        Assert.Equal("", Schlüssel.Schliessplan.Delete(Schlüssel.Schliessplan.ID("P2", cs), cs)(0))
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM KeyPlan"))
    End Sub

    ''' <summary>
    ''' Shared setup for the key tests: saves plan P1 and returns its generated ID, which becomes
    ''' PlanID of each key.
    ''' </summary>
    Private Shared Function Plan(cs As String) As String
        Assert.Equal("", New Schlüssel.Schliessplan.Item With {.PlanNr = "P1", .Bezeichnung = "Schulhaus"}.Save("u", cs))
        Return Schlüssel.Schliessplan.ID("P1", cs)
    End Function

    <Fact>
    Public Sub KeyInventory()
        Dim cs = TestDb.NewDb(KeyTables)
        Dim p = Plan(cs)
        ' FachNr '7' is stored padded to four digits as '0007', as the read-back below shows.
        Dim k1 As New Schlüssel.Schlüssel.Item With {.PlanID = p, .SchlüsselNr = "A1", .FachNr = "7", .Menge = 3, .Status = "Vorhanden"}
        Assert.Equal("", k1.Save("u", cs))
        Assert.Equal("", New Schlüssel.Schlüssel.Item With {.PlanID = p, .SchlüsselNr = "A2", .FachNr = "8", .Menge = 1, .Status = "Vorhanden"}.Save("u", cs))
        Dim id = Value(cs, "SELECT ID FROM KeyNr WHERE KEYNR='A1'")
        Assert.Equal("0007", Value(cs, "SELECT FACHNR FROM KeyNr WHERE ID='" & id & "'"))
        ' While nobody holds the key, the available stock equals its saved Menge of 3.
        Assert.Equal(3, Schlüssel.Schlüssel.BestandVerfügbar(id, cs))
        ' Only compartments 0007 and 0008 are used so far, and numbering starts at one, so the
        ' next free one is 0001.
        Assert.Equal("0001", Schlüssel.Schlüssel.GetNextFreeFachNr(cs))
        ' Copy reports failure through ErrorMessage on the returned object instead of a string
        ' return. It adds a third KeyNr row.
        Dim c = Schlüssel.Schlüssel.Copy(id, "u", cs)
        Assert.Equal("", c.ErrorMessage)
        Assert.Equal("3", Value(cs, "SELECT COUNT(LC) FROM KeyNr"))
        ' Deleting the original leaves two rows: A2 and the copy.
        Assert.Equal("", Schlüssel.Schlüssel.Delete(id, cs)(0))
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM KeyNr"))
        ' a key marked deleted is no stock
        TestDb.Exec(cs, "INSERT INTO KeyNr (ID, KEYNR, BEZ, PLANID, MENGE, STATUS, FACHNR, LC) VALUES ('K9','A2-alt','" & One(cs, "SELECT BEZ FROM KeyNr WHERE KEYNR='A2'") & "','" & p & "',2,'Vorhanden','0008','J')")
        ' Compartment 0008 holds A2 with Menge 1 and K9 with Menge 2. The expected Schrank value
        ' of 1 shows that K9 is not counted.
        Assert.Equal("1", Schlüssel.Schlüssel.Kontrollliste(p, False, cs).Select("Fach='0008'")(0)("Schrank"))
        ' the copy of a key without a numeric compartment goes to 0000; 0001 is taken, 0002 is free
        Assert.Equal("", New Schlüssel.Schlüssel.Item With {.PlanID = p, .SchlüsselNr = "B1", .FachNr = "Tresor", .Menge = 1, .Status = "Vorhanden"}.Save("u", cs))
        Assert.Equal("", Schlüssel.Schlüssel.Copy(Value(cs, "SELECT ID FROM KeyNr WHERE KEYNR='B1'"), "u", cs).ErrorMessage)
        Assert.Equal("", New Schlüssel.Schlüssel.Item With {.PlanID = p, .SchlüsselNr = "B2", .FachNr = "1", .Menge = 1, .Status = "Vorhanden"}.Save("u", cs))
        ' B2's compartment '1' is stored as 0001, so the lowest free number is 0002.
        Assert.Equal("0002", Schlüssel.Schlüssel.GetNextFreeFachNr(cs))
    End Sub

    ''' <summary>
    ''' Available stock is the key's Menge minus the copies still out: two issues of one leave 1 of
    ''' 3, and one return brings it back to 2.
    ''' </summary>
    <Fact>
    Public Sub IssueAndReturnKeys()
        Dim cs = TestDb.NewDb(KeyTables)
        Dim p = Plan(cs)
        Assert.Equal("", New Schlüssel.Schlüssel.Item With {.PlanID = p, .SchlüsselNr = "A1", .FachNr = "7", .Menge = 3, .Status = "Vorhanden"}.Save("u", cs))
        Dim k = Value(cs, "SELECT ID FROM KeyNr WHERE KEYNR='A1'")
        For Each n In {"Muster", "Beispiel"}
            ' Each issue writes a KeyInhaber row whose RETOUR is '-' until the key comes back. The
            ' count of open rows below relies on that.
            Assert.Equal("", New Schlüssel.Inhaber.Item With {.KeyID = k, .PersonBEZ = n, .PersonType = 1, .Menge = 1, .AusgabeAm = "1.3.2025"}.Save("u", cs))
        Next
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM KeyInhaber WHERE RETOUR='-'"))
        Assert.Equal(1, Schlüssel.Schlüssel.BestandVerfügbar(k, cs))
        Dim items As New Schlüssel.Inhaber.Items
        ' Read takes a raw SQL filter and a sort clause; the filter here is built by concatenating
        ' the key's ID.
        items.Read("KeyInhaber.KEYID='" & k & "'", "KeyInhaber.BEZ", cs)
        Assert.Equal(2, items.List.Count)
        Dim id1 = Value(cs, "SELECT ID FROM KeyInhaber WHERE BEZ='Muster'")
        ' Rückgabe stores the return date in dd.MM.yyyy form, 05.03.2025 from 5.3.2025, and that
        ' row no longer counts against the stock.
        Assert.Equal("", Schlüssel.Schlüssel.Rückgabe(id1, "5.3.2025", "u", cs))
        Assert.Equal("05.03.2025", Value(cs, "SELECT RETOUR FROM KeyInhaber WHERE ID='" & id1 & "'"))
        Assert.Equal(2, Schlüssel.Schlüssel.BestandVerfügbar(k, cs))
        ' Deleting one holder row leaves the other holder's row in KeyInhaber.
        Assert.Equal("", Schlüssel.Inhaber.Delete(id1, cs)(0))
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM KeyInhaber"))
    End Sub

    ''' <summary>
    ''' Report numbers are the report date's year plus a three-digit counter, and each table counts
    ''' on its own.
    ''' </summary>
    <Fact>
    Public Sub QualityReports()
        Dim cs = TestDb.NewDb("Meldung", "MeldungIdee")
        For Each n In {"Defekt", "Verspätung"}
            Dim m As New Qms.Meldung.Item With {.TYP = "F", .Notiz = n, .Datum = "03.03.2025"}
            ' Save also takes the type F as its first argument, next to the TYP on the Item.
            Assert.Equal("", m.Save("F", "u", cs))
        Next
        Dim b = Rows(cs, "SELECT BELEG FROM Meldung ORDER BY BELEG")
        ' Both reports are dated 2025, so they get 2025-001 and 2025-002 in the order they were
        ' saved.
        Assert.Equal("2025-001", b.Rows(0)("BELEG"))
        Assert.Equal("2025-002", b.Rows(1)("BELEG"))
        Dim items As New Qms.Meldung.Items
        items.Read("F", "", "", cs)
        Assert.Equal(2, items.List.Count)
        ' a malformed top number is skipped; the loop reads the next row
        Ins(cs, "Meldung", "ID, TYP, BELEG, JAHR", "'x','F','2025-XYZ','2025'")
        ' By string order 2025-XYZ sorts above 2025-002, since X comes after 0, yet the new number
        ' is 2025-003, counting on from 2025-002.
        Assert.Equal("2025-003", Qms.Meldung.GetNewBelegID("04.03.2025", cs))
        ' Suggestions are numbered in MeldungIdee with their own counter, so the first one is
        ' 2025-001 again.
        Assert.Equal("", New Qms.Vorschlag.Item With {.Idee = "Idee", .Datum = "03.03.2025"}.Save("u", cs))
        Assert.Equal("2025-001", Value(cs, "SELECT BELEG FROM MeldungIdee"))
        ' Delete returns an array whose first element is the error text.
        Assert.Equal("", Qms.Meldung.Delete(items.List(0).ID, cs)(0))
    End Sub

    Private Shared ReadOnly OrgTables As String() = {"Org_Organe", "SitzZugriff", "Org_Mitglieder", "Org_Rollen", "Org_RolleAnsatz", "Adresse", "Sitzungen", "SitzTeilnehmer"}

    ''' <summary>
    ''' Two bodies are set up, along with role R1 at a default rate of 50. O1 has two members: P1
    ''' with its own rate of 80 and P2 with 0, both valid from 2020 without end.
    ''' </summary>
    Private Shared Function Organe(cs As String) As String
        Ins(cs, "Org_Organe", "ID, BEZ, GULTIGVON, GULTIGBIS", "'O1','Baukommission','-','-'")
        Ins(cs, "Org_Organe", "ID, BEZ, GULTIGVON, GULTIGBIS", "'O2','Schulrat','-','-'")
        Ins(cs, "Org_Rollen", "ID, BEZ, ANSATZ", "'R1','Mitglied',50")
        Ins(cs, "Org_Mitglieder", "ORGAN, PERSON, ROLLE, ANSATZ1, GULTIGVON, GULTIGBIS", "'O1','P1','R1',80,'01.01.2020','-'")
        Ins(cs, "Org_Mitglieder", "ORGAN, PERSON, ROLLE, ANSATZ1, GULTIGVON, GULTIGBIS", "'O1','P2','R1',0,'01.01.2020','-'")
        Ins(cs, "Adresse", "ID, BEZ1, NACHNAME, RUFNAME", "'P1','Muster Hans','Muster','Hans'")
        Ins(cs, "Adresse", "ID, BEZ1, NACHNAME, RUFNAME", "'P2','Beispiel Eva','Beispiel','Eva'")
        Return "O1"
    End Function

    <Fact>
    Public Sub BodiesAndRates()
        Dim cs = TestDb.NewDb(OrgTables)
        Organe(cs)
        ' GetItems matches on part of the name: 'Bau' finds only Baukommission, and an empty
        ' filter returns both bodies.
        Dim dt = Organisator.DB.GetItems("", "Bau", True, cs)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Baukommission", dt.Rows(0)("BEZ"))
        Assert.Equal(2, Organisator.DB.GetItems("", "", True, cs).Rows.Count)
        ' AnsatzStunde uses the member's own rate when one is set, so P1 gives 80. P2's rate of 0
        ' falls back to role R1's 50, and P9 is not a member, so 0 comes back.
        Assert.Equal(80.0, Organisator.DB.AnsatzStunde("O1", "P1", "1.6.2025", cs))
        Assert.Equal(50.0, Organisator.DB.AnsatzStunde("O1", "P2", "1.6.2025", cs))
        Assert.Equal(0.0, Organisator.DB.AnsatzStunde("O1", "P9", "1.6.2025", cs))
        ' without a date only a membership valid today counts, not an ended one
        Ins(cs, "Org_Mitglieder", "ORGAN, PERSON, ROLLE, ANSATZ1, GULTIGVON, GULTIGBIS", "'O1','P3','R1',70,'01.01.2020','31.12.2021'")
        Assert.Equal(0.0, Organisator.DB.AnsatzStunde("O1", "P3", "", cs))
        ' P1's membership has no end date, so it still counts when no date is given.
        Assert.Equal(80.0, Organisator.DB.AnsatzStunde("O1", "P1", "", cs))
    End Sub

    <Fact>
    Public Sub MeetingsAndParticipants()
        Dim cs = TestDb.NewDb(OrgTables)
        Organe(cs)
        ' Save derives MENGE1 as the meeting's length in hours: 08:30 to 11:00 is 2.5.
        Dim s As New Organisator.Sitzungen.Item With {.ID = "S1", .OrganID = "O1", .Datum = "02.06.2025", .ZeitVon = "08:30", .ZeitBis = "11:00"}
        Assert.Equal("", s.Save("u", cs))
        Assert.Equal(2.5, CDbl(Value(cs, "SELECT MENGE1 FROM Sitzungen WHERE ID='S1'")))
        Assert.Equal("", Organisator.Teilnehmer.Add("S1", "P1", True, "02.06.2025", "08:30", "11:00", 2.5, "u", cs))
        Assert.Equal("", Organisator.Teilnehmer.Add("S1", "P2", True, "02.06.2025", "08:30", "11:00", 2.5, "u", cs))
        ' Adding a participant stores the rate in ANSATZ1, and P1 gets 80, the same value
        ' AnsatzStunde gives for P1.
        Assert.Equal(80.0, CDbl(Value(cs, "SELECT ANSATZ1 FROM SitzTeilnehmer WHERE PERSON='P1'")))
        Dim t As New Organisator.Teilnehmer.Items
        t.Read("SitzTeilnehmer.ID='S1'", "", cs)
        Assert.Equal(2, t.List.Count)
        ' Participant names come from Adresse.BEZ1, and P1 is listed first.
        Assert.Equal("Muster Hans", t.List(0).TeilnehmerName)
        Dim items As New Organisator.Sitzungen.Items
        ' Meetings are selected with a raw filter on the ORGAN column.
        items.Read("ORGAN='O1'", "", cs)
        Assert.Equal(1, items.List.Count)
    End Sub

    ''' <summary>
    ''' Provider whose column lists are used to create the two project tables in the test database.
    ''' </summary>
    Private Const pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' KPunkt and Stamm come from TestDb, while ProjBuchung and ProjTermin are built through
    ''' DataLayer from the schema column list. DbTableCreate returns "" on success.
    ''' </summary>
    Private Shared Function ProjDb() As String
        Dim cs = TestDb.NewDb("KPunkt", "Stamm")
        For Each t In {"ProjBuchung", "ProjTermin"}
            Assert.Equal("", gecko.runtime.DataLayer.DbTableCreate(t, gecko.runtime.DataLayerSchema.DbTableGetColumnList(t, pt), cs, pt))
        Next
        Return cs
    End Function

    <Fact>
    Public Sub ProjectCosts()
        Dim cs = ProjDb()
        For Each b In {100.0, 50.0}
            ' Two RE bookings of 100 and 50 are made on debit account 4000, so P1's external costs
            ' are 150.
            Dim it As New Projekte.Buchung.Item With {.ProjektID = "P1", .BuchungsTYP = "RE", .KontoSoll = "4000", .KontoHaben = "999999", .Betrag = b, .BuchungsDatum = "1.1.2025"}
            Assert.Equal("", it.Save("u", cs))
        Next
        Assert.Equal(150.0, Projekte.Buchung.GetKostenExtern("P1", cs))
        ' A project without bookings yields 0 instead of an error.
        Assert.Equal(0.0, Projekte.Buchung.GetKostenExtern("P9", cs))
        Dim items As New Projekte.Buchung.Items
        items.Read("PROJEKT='P1'", "", cs)
        Assert.Equal(2, items.List.Count)
        Assert.Equal("", Projekte.Buchung.Delete(items.List(0).BuchungsID, cs))
        ' After one booking is deleted 50 remains, so the deleted row was the 100 one. The
        ' precision 6 compares the doubles to six decimal places.
        Assert.Equal(50.0, Projekte.Buchung.GetKostenExtern("P1", cs), 6)
    End Sub

    <Fact>
    Public Sub ProjectSchedule()
        Dim cs = ProjDb()
        For Each k In {"K1", "K2"}
            ' AufgabeFolge '1' and '2' come back padded as 01 and 02, which sets the order of the
            ' schedule rows.
            Dim it As New Projekte.Termine1.Item With {.ProjektID = "P1", .ProjektZNR = "00", .ProjektArt = "A", .AufgabeID = k, .AufgabeFolge = k.Substring(1), .DatumStart = "1.2.2025"}
            Assert.Equal("", it.Save("u", cs))
        Next
        Dim dt = Projekte.Termine1.GetTermine("P1", "00", "", cs)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("01", dt.Rows(0)("FOLGE"))
        Assert.Equal("02", dt.Rows(1)("FOLGE"))
        ' a task added from the project type's first step is listed with the others
        Ins(cs, "KPunkt", "MODUL, BEREICH, ID, BEZ, FOLGE, VERANTW", "'PROJ','A','K0','Start','00','M1'")
        ' Add builds the task K0 from the KPunkt row for type A, giving three tasks.
        Assert.Equal("", Projekte.Termine1.Add("P1", "00", "A", "1.1.2025", "u", cs))
        Assert.Equal(3, Projekte.Termine1.GetTermine("P1", "00", "", cs).Rows.Count)
        Dim items As New Projekte.Termine1.Items
        items.Read("PROJEKT='P1'", "", cs)
        Assert.Equal(3, items.List.Count)
        ' Delete by project, ZNR and task ID removes only K0.
        Assert.Equal("", Projekte.Termine1.Delete("P1", "00", "K0", cs))
        Assert.Equal(2, Projekte.Termine1.GetTermine("P1", "00", "", cs).Rows.Count)
    End Sub

    ''' <summary>
    ''' Shared setup: BAKO task definitions K1 and K2 in area B, whose BEZ is shown as the task name
    ''' of saved tasks.
    ''' </summary>
    Private Shared Function CaseDb() As String
        Dim cs = TestDb.NewDb("PenPos", "PendenzPos", "PenPosFolge", "PendenzPosFolge", "PenAufgabe", "KPunkt", "Faktura", "Stamm", "MyInternCode")
        Ins(cs, "KPunkt", "MODUL, BEREICH, ID, BEZ, FOLGE", "'BAKO','B','K1','Profile stellen','01'")
        Ins(cs, "KPunkt", "MODUL, BEREICH, ID, BEZ, FOLGE", "'BAKO','B','K2','Abnahme','02'")
        Return cs
    End Function

    <Fact>
    Public Sub CaseTasks()
        Dim cs = CaseDb()
        For Each k In {"K1", "K2"}
            ' The Item takes the module in its constructor; FolgeNr is the digit of the task ID.
            Dim it As New Aufgaben.Termin.Item("BAKO") With {.FALLID = "24-1", .ZNR = "00", .Bereich = "B", .FolgeNr = k.Substring(1), .ID = k, .Datum = "2.2.2025"}
            Assert.Equal("", it.Save("u", cs))
        Next
        Dim dt = Aufgaben.Termin.GetItems("BAKO", "24-1", "00", "", False, cs)
        Assert.Equal(2, dt.Rows.Count)
        ' The first row's Aufgabe is K1's text from KPunkt, so GetItems joins the task
        ' definitions.
        Assert.Equal("Profile stellen", dt.Rows(0)("Aufgabe"))
        ' IsExisting matches area, case, ZNR and task ID together; K9 was never saved.
        Assert.True(New Aufgaben.Termin("BAKO").IsExisting("B", "24-1", "00", "K1", cs))
        Assert.False(New Aufgaben.Termin("BAKO").IsExisting("B", "24-1", "00", "K9", cs))
        Assert.Equal("", Aufgaben.Termin.Delete("BAKO", "24-1", "00", "B", "K2", cs))
        Assert.Equal(1, Aufgaben.Termin.GetItems("BAKO", "24-1", "00", "", False, cs).Rows.Count)
        ' a task read back is saved to its own row
        Dim items As New Aufgaben.Termin.Items("BAKO")
        items.Read("FALLID='24-1'", "", cs)
        items.List(0).Datum = "3.3.2025"
        Assert.Equal("", items.List(0).Save("u", cs))
        ' The joined string checks two things at once: there is still exactly one row, and its
        ' date is now 03.03.2025.
        Assert.Equal("1|03.03.2025", One(cs, "SELECT COUNT(*) FROM PenPos WHERE FALLID='24-1'") & "|" & One(cs, "SELECT DATUM FROM PenPos WHERE FALLID='24-1'"))
        ' deleting a PEKO task keeps the same task of the other ZNR
        For Each z In {"00", "01"}
            Assert.Equal("", New Aufgaben.Termin.Item("PEKO") With {.FALLID = "24-2", .ZNR = z, .Bereich = "B", .FolgeNr = "1", .ID = "K1", .Datum = "2.2.2025"}.Save("u", cs))
        Next
        ' PEKO tasks are stored in PendenzPos, not PenPos. Deleting the ZNR 00 task leaves only
        ' the 01 row.
        Assert.Equal("", Aufgaben.Termin.Delete("PEKO", "24-2", "00", "B", "K1", cs))
        Assert.Equal("01", One(cs, "SELECT ZNR FROM PendenzPos WHERE FALLID='24-2'"))
        ' a task execution read back can be saved again
        Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ, OPTION1", "'BAUAUFGABE','GEB','Gebühr','1'")
        Ins(cs, "PenAufgabe", "FALLID, ZNR, ID, KPUNKT, BEREICH", "'24-1','00','GEB','K1','B'")
        ' GetItem reads the PenAufgabe row for task K1 of case 24-1/00 after the BAUAUFGABE entry
        ' for GEB is set up.
        Dim au = Aufgaben.Ausführung.GetItem("BAKO", "K1", "24-1", "00", "", cs)
        au.Notizen = "bezahlt"
        ' The row is written back in place, so NOTIZ of GEB now reads bezahlt.
        Assert.Equal("", au.Save(False, "u", cs))
        Assert.Equal("bezahlt", One(cs, "SELECT NOTIZ FROM PenAufgabe WHERE ID='GEB'"))
    End Sub

    <Fact>
    Public Sub FollowUpDates()
        Dim cs = CaseDb()
        For Each d In {"3.3.2025", "10.3.2025"}
            ' Each follow-up gets its own new GUID as ID, so the two dates make two rows.
            Dim it As New Aufgaben.FolgeTermine.Item("BAKO") With {.ID = Guid.NewGuid().ToString(), .FALLID = "24-1", .ZNR = "00", .KPUNKT = "K1", .BEREICH = "B", .DATUM = d}
            Assert.Equal("", it.Save("u", cs))
        Next
        ' Without KPUNKT the save is refused with a message and nothing is written.
        Assert.Equal("KPUNKT nicht definiert", New Aufgaben.FolgeTermine.Item("BAKO") With {.FALLID = "24-1"}.Save("u", cs))
        Dim dt = Aufgaben.FolgeTermine.GetItems("BAKO", "24-1", "00", "", cs)
        Assert.Equal(2, dt.Rows.Count)
        ' The date is returned in dd.MM.yyyy form, 03.03.2025 from 3.3.2025.
        Assert.Equal("03.03.2025", dt.Rows(0)("DATUM"))
        Dim items As New Aufgaben.FolgeTermine.Items("BAKO")
        items.Read("FALLID='24-1'", "", cs)
        Assert.Equal(2, items.List.Count)
        ' a follow-up date read back is saved to its own row
        items.List(0).DATUM = "4.3.2025"
        Assert.Equal("", items.List(0).Save("u", cs))
        ' There are still two rows, the earliest date is now 04.03.2025, and BEREICH B survived
        ' the read and save.
        Assert.Equal("2|04.03.2025|B", Value(cs, "SELECT COUNT(LC) FROM PenPosFolge") & "|" & One(cs, "SELECT MIN(DATUM) FROM PenPosFolge") & "|" & One(cs, "SELECT MIN(BEREICH) FROM PenPosFolge"))
        ' Follow-up dates live only in PenPosFolge; nothing is written to PenPos.
        Assert.Equal("0", Value(cs, "SELECT COUNT(LC) FROM PenPos"))
    End Sub

    <Fact>
    Public Sub ConstructionTasks()
        Dim cs = CaseDb()
        Ins(cs, "Stamm", "TYP, ID, BEZ, GRUPPE2, GULTIGVON, GULTIGBIS", "'N','G1','Gebühr','A1','-','-'")
        ' Two invoice lines of type N on fee account G1 for case 24-1/00, 120 and 80, with AKONTO
        ' '0'.
        Ins(cs, "Faktura", "ID, TYP, KONTO, AUFTRAG, ZNR, BETRAG, AKONTO", "'f1','N','G1','24-1','00',120,'0'")
        Ins(cs, "Faktura", "ID, TYP, KONTO, AUFTRAG, ZNR, BETRAG, AKONTO", "'f2','N','G1','24-1','00',80,'0'")
        Ins(cs, "PenAufgabe", "FALLID, ZNR, ID, BETRAG", "'24-1','00','A1',0")
        ' AktualisiereGebühren writes their sum of 200 into task A1, the value held in GRUPPE2 of
        ' the Stamm row for G1.
        Assert.Equal("", Aufgaben.Ausführung.AktualisiereGebühren("BAKO", "24-1", "00", "", cs))
        Assert.Equal(200.0, CDbl(Value(cs, "SELECT BETRAG FROM PenAufgabe WHERE ID='A1'")))
        ' For PEKO the same call also returns an empty string.
        Assert.Equal("", Aufgaben.Ausführung.AktualisiereGebühren("PEKO", "24-1", "00", "", cs))
        ' Kurzbezeichnung maps kanal1 to ARA without using the database.
        Assert.Equal("ARA", Aufgaben.Ausführung.Kurzbezeichnung("kanal1"))
    End Sub

    Private Shared ReadOnly PenTables As String() = {"QmsPendenz", "Pendenz", "Portal_Handbuch", "PenKopf", "Inventar", "MyInternCode", "QmsPenZugriff", "KPunkt", "PenPos"}

    ''' <summary>
    ''' AddFrist stores a deadline counted from the start date, and SetStatus marks a deadline as
    ''' done.
    ''' </summary>
    <Fact>
    Public Sub Deadlines()
        Dim cs = TestDb.NewDb(PenTables)
        ' The deadline is the start date plus the given days: 1.3.2025 plus 10 is 11.03.2025, and
        ' plus 20 is 21.03.2025.
        Assert.Equal("", Auftragskontrolle.Auftrag.AddFrist("", "", "BAKO", "24-1", "00", "Neubau", "B", "", "Prüfen", "1.3.2025", 10, "", "", "u", "", cs))
        Assert.Equal("", Auftragskontrolle.Auftrag.AddFrist("", "", "BAKO", "24-1", "00", "Neubau", "B", "", "Abnahme", "1.3.2025", 20, "", "", "u", "", cs))
        ' Ordering by FRISTSORT puts the earlier deadline first.
        Dim dt = Rows(cs, "SELECT ID, FRIST, STATUS FROM QmsPendenz ORDER BY FRISTSORT")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("11.03.2025", dt.Rows(0)("FRIST"))
        Assert.Equal("21.03.2025", dt.Rows(1)("FRIST"))
        ' SetStatus with True stores 'J' in STATUS; an empty ID is refused with a message.
        Assert.Equal("", Auftragskontrolle.Auftrag.SetStatus(dt.Rows(0)("ID").ToString, True, cs))
        Assert.Equal("J", Value(cs, "SELECT STATUS FROM QmsPendenz WHERE ID='" & dt.Rows(0)("ID").ToString & "'"))
        Assert.Equal("ID nicht definiert", Auftragskontrolle.Auftrag.SetStatus("", True, cs))
    End Sub

    <Fact>
    Public Sub ListsAndPrintTable()
        Dim cs = TestDb.NewDb(PenTables)
        ' The PenKopf row gives case 24-1/00 its header.
        Ins(cs, "PenKopf", "ID, ZNR, BEZ2", "'24-1','00','Neubau EFH'")
        For Each t In {"Prüfen", "Abnahme"}
            Assert.Equal("", Auftragskontrolle.Auftrag.AddFrist("", "", "BAKO", "24-1", "00", "Neubau", "B", "", t, "1.3.2025", 10, "", "", "u", "", cs))
        Next
        Assert.Equal(2, Auftragskontrolle.Auftrag.GetPendingItems("BAKO", "", "", cs).List.Count)
        Dim cnt As New Auftragskontrolle.Auftrag.AbfrageItemsCount()
        ' SetItems counts the pending items per case, and Total takes the case and the ZNR, giving
        ' 2 here.
        cnt.SetItems("BAKO", "", cs)
        Assert.Equal(2, cnt.Total("24-1", "00"))
        ' The print table has seven columns and one row per pending item.
        Dim pr = New Auftragskontrolle.Auftrag.Pendenzenliste().CreatePrintOutput("BAKO", "", True, "", cs)
        Assert.Equal(7, pr.Columns.Count)
        Assert.Equal(2, pr.Rows.Count)
    End Sub

    <Fact>
    Public Sub GpisSql()
        ' Only the shape of the generated SQL text is checked, its start and its end, without
        ' running it.
        Dim s = Policenverwaltung.Sql.GpisInterneInfos()
        Assert.StartsWith("Select Adresse.BEZ1", s)
        ' TrimEnd drops trailing whitespace or line breaks, so the end comparison sees the final
        ' condition.
        Assert.EndsWith("Notiz.MODUL='GPIS' And Notiz.GRUPPE='AdrNotiz'", s.TrimEnd())
    End Sub

End Class
