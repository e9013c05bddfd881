' Tests of the outside-system imports: NEST and GemoWin read from a second
' database made from stubs/Nest/Nest.sql and stubs/GemoWin/GemoWin.sql; VRSG, Ruf, GRAVIS, NSP
' and FIBU read files the test writes to a temp folder.
Imports System.Runtime.CompilerServices
Imports gecko.Lib.Umsystem

''' <summary>
''' xUnit facts for the import classes. Each fact builds its own gecko database and source, so facts
''' share no rows and can run in any order. A Start or UpdateEigentümer call returns "" on success.
''' On failure it returns a message, which the facts compare word for word.
''' </summary>
Public Class UmsystemTests

    ''' <summary>
    ''' Tables created in every gecko test database. TestDb.NewDb throws if any of them cannot be
    ''' created, naming the table. A table an import reads or writes must appear here, or the
    ''' import's queries fail against the fresh catalog.
    ''' </summary>
    Shared ReadOnly GeckoTables As String() = {"Mandant", "Adresse", "AdrKontakt", "Parzelle", "Besitzer", "ParzRechte", "PenVern", "MyInternCode", "v_land", "v_gemeinde", "Import", "PenAdr", "PendenzAdr"}

    ''' <summary>
    ''' CallerFilePath fills here with this source file's path at compile time. The loop then climbs
    ''' parent folders until one contains rel. For example, from tests/geckoLib.Tests it tries that
    ''' folder, then tests, then the level above.
    ''' </summary>
    Private Shared Function RepoFile(rel As String, <CallerFilePath> Optional here As String = "") As String
        Dim d = Path.GetDirectoryName(here)
        ' AndAlso stops before File.Exists once d is Nothing. If no ancestor holds rel, d ends as
        ' Nothing and Path.Combine throws ArgumentNullException instead of returning a path.
        Do While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d, rel))
            d = Path.GetDirectoryName(d)
        Loop
        Return Path.Combine(d, rel)
    End Function

    ''' <summary>A fresh database with the stubs scripts run batch by batch (GO lines).</summary>
    Private Shared Function OutsideDb(ParamArray scripts() As String) As String
        ' Scripts run in the order given, so a later script can insert into tables an earlier one
        ' created.
        Dim cs = TestDb.NewConnectString()
        For Each script In scripts
            ' GO is a batch separator for client tools, not T-SQL, so the file is cut at lines
            ' holding only GO. Multiline makes ^ and $ match at line ends. \s* also swallows the
            ' carriage return of a CRLF line.
            For Each batch In System.Text.RegularExpressions.Regex.Split(File.ReadAllText(RepoFile(script)), "^GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline)
                ' A nonzero length converts to True, so blank pieces are skipped, such as the text
                ' after a final GO.
                If batch.Trim.Length Then TestDb.Exec(cs, batch)
            Next
        Next
        Return cs
    End Function

    Private Shared Function TempDir() As String
        ' The "N" format gives 32 hex digits without dashes, so each call makes a distinct folder
        ' under the temp path.
        Dim d = Path.Combine(Path.GetTempPath(), "umsys" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>A gecko config file: pairs of section, key, value.</summary>
    Private Shared Function Config(ParamArray entries() As String) As String
        ' Builds the config XML the importers receive as a file path.
        Dim x As New System.Xml.Linq.XElement("gecko")
        ' Entries are read in triples. Config("SYSTEM","pConnect",cs) yields
        ' <gecko><SYSTEM><id>pConnect</id><value>cs</value></SYSTEM></gecko>. A count not
        ' divisible by three indexes past the array end. A section may repeat as sibling elements.
        For i = 0 To entries.Length - 1 Step 3
            x.Add(New System.Xml.Linq.XElement(entries(i), New System.Xml.Linq.XElement("id", entries(i + 1)), New System.Xml.Linq.XElement("value", entries(i + 2))))
        Next
        ' Each config gets its own folder, so the fixed file name never collides between calls.
        Dim f = Path.Combine(TempDir(), "gecko.config.xml")
        x.Save(f)
        Return f
    End Function

    ''' <summary>A gecko database with the tables the imports use and the module rows PEKO and BAKO.</summary>
    Private Shared Function GeckoDb() As String
        ' Mandant gets one row per module, both with ID SYSTEM. Facts later change settings with
        ' UPDATE ... WHERE MODUL=, which touches only one of the two rows.
        Dim cs = TestDb.NewDb(GeckoTables)
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL) VALUES ('SYSTEM', 'PEKO')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL) VALUES ('SYSTEM', 'BAKO')")
        Return cs
    End Function

    ''' <summary>NEST with stubs/Nest/Sample.sql (subjects 101, 102; parcel 123 owned by 101) and 101's resident data.</summary>
    Private Shared Function NestData() As String
        ' Sample.sql must follow Nest.sql because it fills the tables that script creates.
        Dim nest = OutsideDb("stubs/Nest/Nest.sql", "stubs/Nest/Sample.sql")
        ' Gives subject 101 a resident row, so the import also reads resident fields for it.
        TestDb.Exec(nest, "INSERT INTO Schnittstelle.VR_Einwohner_talrodor (ID_Subjekt, RegisterNr, Heimatort1) VALUES (101, '75612345678', 'Luzern')")
        Return nest
    End Function

    ' ---------- NEST batch sync ----------
    <Fact>
    Public Sub NestBatch_AddressesParcelOwner()
        Dim gecko = GeckoDb()
        Dim nest = NestData()
        Dim cfg = Config("SYSTEM", "pConnect", gecko, "BAKO", "pConnectNEST", nest)
        Assert.Equal("", New Nest(True, "").Start(cfg))
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT, NACHNAME FROM Adresse ORDER BY ADRNREXT")
        ' ADRNREXT holds the outside subject number. Ordering by it makes row 0 subject 101.
        Assert.Equal({"101", "102"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        Assert.Equal("Muster", adr.Rows(0)("NACHNAME").ToString)
        Assert.Equal(1, Rows(gecko, "SELECT ID FROM Parzelle").Rows.Count)
        Dim bes = Rows(gecko, "SELECT ID2, ID FROM Besitzer")
        Assert.Equal(1, bes.Rows.Count)
        ' Besitzer.ID2 holds the owner's Adresse ID. Parcel 123 belongs to 101, which is row 0.
        Assert.Equal(adr.Rows(0)("ID").ToString, bes.Rows(0)(0).ToString)
        ' a second run updates instead of adding
        Assert.Equal("", New Nest(True, "").Start(cfg))
        ' Still two rows after the second run, so existing addresses are matched by ADRNREXT and
        ' updated rather than inserted again.
        Assert.Equal(2, Rows(gecko, "SELECT ID FROM Adresse").Rows.Count)
        ' without pConnect
        Assert.Equal("Connection to gecko DB not defined.", New Nest(True, "").Start(Config("BAKO", "pConnectNEST", nest)))
    End Sub

    ' ---------- NEST interactive starts ----------
    <Fact>
    Public Sub NestInteractive_SubjectParcelsCase()
        ' The interactive constructors take the gecko connection directly. The config therefore
        ' only needs the NEST entry.
        Dim gecko = GeckoDb()
        Dim nest = NestData()
        Dim cfg = Config("BAKO", "pConnectNEST", nest)
        ' one subject
        Assert.Equal("", New Nest("101", gecko).Start(cfg))
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT FROM Adresse")
        Assert.Equal(1, adr.Rows.Count)
        Dim id101 = adr.Rows(0)("ID").ToString
        ' chosen parcels: without owners all parcels, with owners the listed ones and their owners
        Assert.Equal("", New Nest(New List(Of String), False, gecko).Start(cfg))
        Assert.Equal(1, Rows(gecko, "SELECT ID FROM Parzelle WHERE ID='123'").Rows.Count)
        Assert.Equal(0, Rows(gecko, "SELECT ID FROM Besitzer").Rows.Count)
        Assert.Equal("", New Nest(New List(Of String) From {"123"}, True, gecko).Start(cfg))
        Assert.Equal(id101, Rows(gecko, "SELECT ID2 FROM Besitzer WHERE ID='123'").Rows(0)(0).ToString)
        ' a case's subjects: only the addresses linked to the case (PenAdr) are refreshed
        TestDb.Exec(nest, "UPDATE Schnittstelle.VR_Subjekt_talrodor SET Name='Neu'")
        ' Links 101's address to case F1. After the name change in the source, the case form
        ' should refresh only addresses tied to F1 through PenAdr.
        TestDb.Exec(gecko, "INSERT INTO PenAdr (ID, FALLID, TYP) VALUES ('" & id101 & "', 'F1', 'H')")
        Assert.Equal("", New Nest("BAKO", "F1", "", gecko).Start(cfg))
        adr = Rows(gecko, "SELECT ADRNREXT, NACHNAME FROM Adresse")
        ' Still one address, so the case refresh updated 101 in place and did not bring in 102.
        Assert.Equal(1, adr.Rows.Count)
        Assert.Equal("Neu", adr.Rows(0)("NACHNAME").ToString)
    End Sub

    ' ---------- GemoWin sync ----------
    <Fact>
    Public Sub GemoWin_AddressesParcelsOwners()
        Dim gecko = GeckoDb()
        Dim gw = OutsideDb("stubs/GemoWin/GemoWin.sql")
        ' Each p string supplies the first eight values. The loop appends the same six for
        ' postcode, place, address type, death flag and birth date.
        For Each p In {"'P1', 'E1', 'Muster Hans', 'Muster', 'Hans', 'M', 'Dorfstrasse', '1'", "'P2', 'E2', 'Beispiel Eva', 'Beispiel', 'Eva', 'F', 'Seeweg', '2'"}
            TestDb.Exec(gw, "INSERT INTO VwGmxSSTE_IF (PersNr, TbEwkPers_ID, KurzBEZ, Name, Vorname, Sex_CD, Strasse, HausNr, Plz, Ort, Adressart, Tod, GEBDAT) VALUES (" & p & ", '6000', 'Luzern', 'MAIN', '0', '13.05.1970')")
        Next
        ' Parcel 123 is shared half and half by P1 and P2, and parcel 124 is held wholly by P1.
        ' That makes three ownership rows.
        For Each o In {"'123', 'P1', '1/2'", "'123', 'P2', '1/2'", "'124', 'P1', '1/1'"}
            TestDb.Exec(gw, "INSERT INTO VwGmx_OBJ (Parzellen_Nr, Person_ID, Anteil, Grundbuchkreis, Objekt_Typ, Objekt_Strasse, Anrede) VALUES (" & o & ", '1', 'Grundstück', 'Dorfstrasse', 'Herr')")
        Next
        ' GemoWin reads its source from [BAKO] pConnectExtData, not from pConnectNEST.
        Dim cfg = Config("SYSTEM", "pConnect", gecko, "BAKO", "pConnectExtData", gw)
        Assert.Equal("", New GemoWin().Start(cfg))
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT, NACHNAME FROM Adresse ORDER BY ADRNREXT")
        Assert.Equal({"P1", "P2"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        Assert.Equal(2, Rows(gecko, "SELECT ID FROM Parzelle WHERE ID IN ('123','124')").Rows.Count)
        Dim bes = Rows(gecko, "SELECT ID, ID2, ANTEILNENNER FROM Besitzer ORDER BY ID, ID2")
        Assert.Equal(3, bes.Rows.Count)
        ' The denominator of the Anteil text lands in ANTEILNENNER. Both shares of 123 are written
        ' "1/2", so two rows have 2.
        Assert.Equal(2, bes.Select("ID='123' AND ANTEILNENNER=2").Length)
        ' one subject only
        TestDb.Exec(gw, "UPDATE VwGmxSSTE_IF SET Name='Neu'")
        ' Both source rows were renamed, but the single-subject form refreshes only P2. Exactly
        ' one address carries the new name.
        Assert.Equal("", New GemoWin("P2", gecko).Start(cfg))
        Assert.Equal(1, Rows(gecko, "SELECT ID FROM Adresse WHERE NACHNAME='Neu'").Rows.Count)
        ' a parcel number the sync cannot take
        TestDb.Exec(gw, "INSERT INTO VwGmx_OBJ (Parzellen_Nr, Person_ID, Grundbuchkreis, Objekt_Typ) VALUES ('12a', 'P1', '1', 'Parzelle')")
        ' A parcel number with a letter makes the whole run return this message instead of "".
        Assert.Equal("Parzellen-Nr. 12a nicht nummerisch.", New GemoWin().Start(cfg))
    End Sub

    ' ---------- Ruf file import ----------
    Private Const ObjektDef As String = "<ObjektDef><subjekt><S_ID>Nr</S_ID><S_NAME>Name</S_NAME><S_VORNAME>Vorname</S_VORNAME><S_TITEL/><S_ANREDE/>" &
        "<S_STRASSE>Strasse</S_STRASSE><S_HAUSNR>HausNr</S_HAUSNR><S_PLZ>PLZ</S_PLZ><S_ORT>Ort</S_ORT><S_AHVNR/><S_GEBDATUM/><S_NATION>Nation</S_NATION></subjekt>" &
        "<objekt><P_ID>ParzNr</P_ID><P_GEBNR/><P_STRASSE>Lage</P_STRASSE><P_HAUSNR/><P_ORT>Ort</P_ORT><SPLIT_ORT/><P_WERT>Wert</P_WERT></objekt></ObjektDef>"

    ''' <summary>
    ''' ObjektDef maps each S_ (subject) and P_ (parcel) field to a header in the import file. An
    ''' empty element means the file has no such column. The Ruf facts edit this text to switch
    ''' features on and off.
    ''' </summary>
    <Fact>
    Public Sub Ruf_ResidentsAndParcelsFromFiles()
        Dim gecko = GeckoDb()
        ' The v_land row links source code 8100 to alpha code CHE. E1's Nation 8100 becomes CHE,
        ' while E2 has no nation.
        TestDb.Exec(gecko, "INSERT INTO v_land (ID, BEZ, ALPHA_CODE, UMSYSTEM_CODE, LC) VALUES (1, 'Schweiz', 'CHE', '8100', 'N')")
        Dim d = TempDir()
        File.WriteAllText(Path.Combine(d, "ObjektDef.xml"), ObjektDef)
        ' Tab-separated file. Its header names must match the texts in ObjektDef.
        File.WriteAllLines(Path.Combine(d, "einwohner.txt"), {"Nr" & vbTab & "Name" & vbTab & "Vorname" & vbTab & "Strasse" & vbTab & "HausNr" & vbTab & "PLZ" & vbTab & "Ort" & vbTab & "Nation",
            "E1" & vbTab & "Muster" & vbTab & "Hans" & vbTab & "Dorfstrasse" & vbTab & "1" & vbTab & "6000" & vbTab & "Luzern" & vbTab & "8100",
            "E2" & vbTab & "Beispiel" & vbTab & "Eva" & vbTab & "Seeweg" & vbTab & "2" & vbTab & "6000" & vbTab & "Luzern" & vbTab & ""})
        ' The parcel file uses semicolons, while the resident file uses tabs.
        File.WriteAllLines(Path.Combine(d, "parzellen.csv"), {"ParzNr;Lage;Ort;Wert", "123;Dorfstrasse 1;Luzern;250000", "124;Seeweg 2;Luzern;180000"})
        ' no pConnectExtAdresse / pConnectExtData: those registers are skipped
        Dim cfg = Config("SYSTEM", "pConnect", gecko, "SYSTEM", "pPathObjektDef", Path.Combine(d, "ObjektDef.xml"),
                         "BAKO", "pConnectExtSubjekt", Path.Combine(d, "einwohner.txt"), "BAKO", "pTableNameSubjekt", "einwohner",
                         "BAKO", "pConnectExtObjekt", Path.Combine(d, "parzellen.csv"), "BAKO", "pTableNameObjekt", "parzellen")
        ' The batch form with an empty path takes both files from [BAKO] pConnectExtSubjekt and
        ' pConnectExtObjekt. The other sources are absent from the config.
        Assert.Equal("", New Ruf(True, "").Start(cfg, ""))
        Dim adr = Rows(gecko, "SELECT ADRNREXT, NACHNAME, NATION FROM Adresse ORDER BY ADRNREXT")
        Assert.Equal({"E1", "E2"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        ' the nationality is written after a successful save
        Assert.Equal("CHE", adr.Rows(0)("NATION").ToString)
        ' KATASTERWERT comes from the Wert column named by P_WERT.
        Dim parz = Rows(gecko, "SELECT ID, KATASTERWERT FROM Parzelle ORDER BY ID")
        Assert.Equal({"123", "124"}, parz.Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString).ToArray)
        Assert.Equal("250000", parz.Rows(0)("KATASTERWERT").ToString)
        ' a named file that does not exist
        Assert.Equal("Datei " & Path.Combine(d, "fehlt.txt") & " nicht gefunden.", New Ruf(False, gecko).Start(cfg, Path.Combine(d, "fehlt.txt")))
        ' title and salutation both filled; no PLZ column, so PLZ and a two-word Ort are split
        File.WriteAllText(Path.Combine(d, "ObjektDef.xml"), ObjektDef.Replace("<S_TITEL/><S_ANREDE/>", "<S_TITEL>Titel</S_TITEL><S_ANREDE>Anrede</S_ANREDE>").Replace("<S_PLZ>PLZ</S_PLZ>", "<S_PLZ/>").Replace("<SPLIT_ORT/>", "<SPLIT_ORT>1</SPLIT_ORT>"))
        File.WriteAllLines(Path.Combine(d, "e3.txt"), {"Nr" & vbTab & "Name" & vbTab & "Vorname" & vbTab & "Titel" & vbTab & "Anrede" & vbTab & "Strasse" & vbTab & "HausNr" & vbTab & "Ort" & vbTab & "Nation",
            "E3" & vbTab & "Keller" & vbTab & "Anna" & vbTab & "Dr." & vbTab & "Frau" & vbTab & "Ring" & vbTab & "3" & vbTab & "9000 St. Gallen" & vbTab & ""})
        ' Giving a file path to Start imports just that file with the subject form.
        Assert.Equal("", New Ruf(False, gecko).Start(cfg, Path.Combine(d, "e3.txt")))
        Dim e3 = Rows(gecko, "SELECT BEZ0, TITEL, PLZ, ORT FROM Adresse WHERE ADRNREXT='E3'").Rows(0)
        ' BEZ0 receives the salutation column and TITEL the title column.
        Assert.Equal({"Frau", "Dr.", "9000", "St. Gallen"}, {e3("BEZ0").ToString, e3("TITEL").ToString, e3("PLZ").ToString, e3("ORT").ToString})
        File.WriteAllLines(Path.Combine(d, "p3.csv"), {"ParzNr;Lage;Ort;Wert", "125;Ring 3;9000 St. Gallen;1"})
        ' The four-argument constructor imports parcels. The same Ort split applies to the
        ' parcel's place.
        Assert.Equal("", New Ruf(Nothing, False, False, gecko).Start(cfg, Path.Combine(d, "p3.csv")))
        Assert.Equal("St. Gallen", Rows(gecko, "SELECT ORT FROM Parzelle WHERE ID='125'").Rows(0)(0).ToString)
        ' a required column left empty in the definition file
        File.WriteAllText(Path.Combine(d, "ObjektDef.xml"), ObjektDef.Replace("<P_ID>ParzNr</P_ID>", "<P_ID/>").Replace("<S_NAME>Name</S_NAME>", "<S_NAME/>"))
        ' Both required fields are blanked, but each form reports only the one it needs: P_ID for
        ' parcels, S_NAME for subjects.
        Assert.Equal("Spalte P_ID nicht definiert", New Ruf(Nothing, False, False, gecko).Start(cfg, Path.Combine(d, "p3.csv")))
        Assert.Equal("Spalte S_NAME nicht definiert", New Ruf(False, gecko).Start(cfg, Path.Combine(d, "e3.txt")))
    End Sub

    ' ---------- VRSG owner sync ----------
    <Fact>
    Public Sub Vrsg_CoOwnersFromCsv()
        Dim gecko = GeckoDb()
        Dim f = Path.Combine(TempDir(), "vrsg.csv")
        ' Thirty-three columns. V1 is the only row with representative (VTR) fields filled. V2 has
        ' a six-digit postcode. The row for parcel 125 has no owner of its own, only 123 in
        ' EIG-GR-NR.
        File.WriteAllLines(f, {"GR-NR;GR-KREIS;GR-ART;STR;HNR;ORT;EIG-PERS-ID;EIG-GR-NR;ANT-NENNER;ANT-ZAEHLER;ANT-GVON;EIG-NAME-1;EIG-NAME-2;EIG-NAME-3;GESCHLECHT;GEB-DAT;EIG-STR;EIG-HNR;EIG-PLZ;EIG-ORT;EIG-ORT-ZUS;EIG-LAND;VTR-PERS-ID;VTR-PERS-ART;VTR-NAME-1;VTR-NAME-2;VTR-NAME-3;VTR-STR;VTR-HNR;VTR-PLZ;VTR-ORT;VTR-ORT-ZUS;VTR-LAND",
            "123;1;Liegenschaft;Dorfstrasse;1;Luzern;V1;;2;1;01.01.2020;Muster;;Hans;M;13.05.1970;Dorfstrasse;1;6000;Luzern;;Schweiz;T1;P;Treu;;Hand;Postweg;5;6000;Luzern;;Schweiz",
            "123;1;Liegenschaft;Dorfstrasse;1;Luzern;V2;;2;1;01.01.2020;Beispiel;;Eva;F;01.02.1975;Seeweg;2;600000;Luzern;;Schweiz;;;;;;;;;;;",
            "125;1;Liegenschaft;Dorfstrasse;3;Luzern;;123;1;1;;;;;;;;;;;;;;;;;;;;;;;"})
        ' VRSG takes the CSV path from the same key GemoWin uses for a database connection.
        Dim cfg = Config("SYSTEM", "pConnect", gecko, "BAKO", "pConnectExtData", f)
        Assert.Equal("", New VRSG().Start(cfg))
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT, PLZ FROM Adresse ORDER BY ADRNREXT")
        Assert.Equal({"V1", "V2"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        Assert.Equal("6000", adr.Rows(1)("PLZ").ToString)  ' Swiss postcode cut to 4 digits
        ' V1's representative produces exactly one AdrKontakt row on V1's address.
        Assert.Equal(1, Rows(gecko, "SELECT ID FROM AdrKontakt WHERE ID='" & adr.Rows(0)("ID").ToString & "'").Rows.Count)
        ' Two owners with denominator 2 on parcel 123 are stored with ART Miteigentum1.
        Assert.Equal(2, Rows(gecko, "SELECT ID2 FROM Besitzer WHERE ID='123' AND ART='Miteigentum1'").Rows.Count)
        ' parcel 125 takes the owners of the parcel it refers to
        Assert.Equal(2, Rows(gecko, "SELECT ID2 FROM Besitzer WHERE ID='125'").Rows.Count)
        ' With no [BAKO] entry, the message names the section and the key.
        Assert.Equal("Konfiguration [BAKO] pConnectExtData->Connection not defined.", New VRSG().Start(Config("SYSTEM", "pConnect", gecko)))
        ' extended parcel IDs: the owners go to the parcel the import creates, also on a second run
        Dim g2 = GeckoDb()
        TestDb.Exec(g2, "UPDATE Mandant SET FLAG3='1', FELD9='.' WHERE MODUL='BAKO'")
        Assert.Equal("", New VRSG().Start(Config("SYSTEM", "pConnect", g2, "BAKO", "pConnectExtData", f)))
        ' The second run must leave the count at 2, so owners are replaced, not appended.
        Assert.Equal("", New VRSG().Start(Config("SYSTEM", "pConnect", g2, "BAKO", "pConnectExtData", f)))
        Assert.Equal(2, Rows(g2, "SELECT ID2 FROM Besitzer WHERE ID='123.1'").Rows.Count)
        ' Runs after the asserts, so a failing assert above skips these assignments.
        Dim p As New Global.gecko.Lib.Karteien.Mandant.CurrentParameter()
        p.BakoParzelleIdExtend = False : p.BakoParzelleIdSeparator = ""
    End Sub

    ' ---------- GRAVIS owner update ----------
    <Fact>
    Public Sub Gravis_OwnersFromGb2avXml()
        Dim gecko = GeckoDb()
        ' In g, {0} numbers the TID and {1} is the parcel number, which also forms the EGRID as CH
        ' plus the number.
        Dim g = "<GB2AV.Eigentumsverhaeltnis.Grundstueck TID=""G{0}""><Art>Liegenschaft</Art><Nummer><GB2AV.GrundstueckNummer><EGRID>CH{1}</EGRID><Nummer>{1}</Nummer><SubKreis>1</SubKreis></GB2AV.GrundstueckNummer></Nummer></GB2AV.Eigentumsverhaeltnis.Grundstueck>"
        ' In p, {0} serves as both the TID suffix and the house number.
        Dim p = "<GB2AV.Eigentumsverhaeltnis.Person TID=""P{0}""><Name>{1}</Name><Vorname>{2}</Vorname><Strasse>Dorfstrasse</Strasse><Hausnummer>{0}</Hausnummer><PLZ>6000</PLZ><Ortschaft>Luzern</Ortschaft><Art>natuerlichePerson</Art><Geburtsjahr>1970</Geburtsjahr><Geburtsmonat>5</Geburtsmonat><Geburtstag>13</Geburtstag></GB2AV.Eigentumsverhaeltnis.Person>"
        ' In r, {0} serves both its own TID and the REF to parcel G{0}. Right 1 therefore ties
        ' parcel 123 to P1 as sole owner, and right 2 ties 124 to P2 with denominator 2.
        Dim r = "<GB2AV.Eigentumsverhaeltnis.RechtPerson TID=""R{0}""><betroffenesGrundstueck REF=""G{0}""/><Berechtigter REF=""P{1}""/><Art>{2}</Art><AnteilZaehler>1</AnteilZaehler><AnteilNenner>{3}</AnteilNenner></GB2AV.Eigentumsverhaeltnis.RechtPerson>"
        Dim xml = "<TRANSFER><HEADERSECTION/><DATASECTION><GB2AV.Eigentumsverhaeltnis BID=""b1"">" &
            String.Format(g, 1, 123) & String.Format(g, 2, 124) & String.Format(p, 1, "Muster", "Hans") & String.Format(p, 2, "Beispiel", "Eva") &
            String.Format(r, 1, 1, "Alleineigentum", 1) & String.Format(r, 2, 2, "Miteigentum", 2) &
            "</GB2AV.Eigentumsverhaeltnis></DATASECTION></TRANSFER>"
        Dim f = Path.Combine(TempDir(), "gb2av.xml")
        File.WriteAllText(f, xml)
        Assert.Equal("", New GRAVIS(f, gecko).UpdateEigentümer())
        Dim parz = Rows(gecko, "SELECT ID, EGRID FROM Parzelle ORDER BY ID")
        Assert.Equal({"CH123", "CH124"}, parz.Rows.Cast(Of DataRow).Select(Function(x) x("EGRID").ToString).ToArray)
        ' Persons from the file become addresses of TYP Z, with their TID in ADRNREXT2.
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT2 FROM Adresse WHERE TYP='Z' ORDER BY ADRNREXT2")
        Assert.Equal({"P1", "P2"}, adr.Rows.Cast(Of DataRow).Select(Function(x) x("ADRNREXT2").ToString).ToArray)
        ' Row 1 is P2, the owner of parcel 124 through right R2.
        Assert.Equal(adr.Rows(1)("ID").ToString, Rows(gecko, "SELECT ID2 FROM Besitzer WHERE ID='124'").Rows(0)(0).ToString)
        ' only the listed parcel, and a file without DATASECTION
        Assert.Equal("", New GRAVIS(f, gecko, New List(Of String) From {"124"}).UpdateEigentümer())
        ' Rerunning for 124 only keeps two Besitzer rows, so that parcel's owners are rewritten
        ' rather than added.
        Assert.Equal(2, Rows(gecko, "SELECT ID FROM Besitzer").Rows.Count)
        File.WriteAllText(f, "<TRANSFER/>")
        ' A file without DATASECTION returns this message.
        Assert.Equal("Bitte wähle eine gültige Datei.", New GRAVIS(f, gecko).UpdateEigentümer())
    End Sub

    ' ---------- NSP resident / contact import ----------
    <Fact>
    Public Sub Nsp_ResidentsAndContacts()
        Dim gecko = GeckoDb()
        TestDb.Exec(gecko, "INSERT INTO v_land (ID, BEZ, ALPHA_CODE, UMSYSTEM_CODE, LC) VALUES (1, 'Schweiz', 'CHE', '8100', 'N')")
        Dim d = TempDir()
        Dim t = vbTab
        File.WriteAllLines(Path.Combine(d, "ew.txt"), {"Nummer" & t & "Adressname" & t & "Rufname" & t & "Strasse" & t & "Hausnummer" & t & "PLZ" & t & "Ort" & t & "Staatsangehörigkeit",
            "N1" & t & "Muster" & t & "Hans" & t & "Dorfstrasse" & t & "1" & t & "6000" & t & "Luzern" & t & "8100",
            "N2" & t & "Beispiel" & t & "Eva" & t & "Seeweg" & t & "2" & t & "6000" & t & "Luzern" & t & ""})
        ' False selects the resident import and True the contact import. The gecko connection is
        ' passed directly.
        Assert.Equal("", New NewSystemPublic(False, Path.Combine(d, "ew.txt"), gecko).Start())
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT, NACHNAME, NATION FROM Adresse ORDER BY ADRNREXT")
        Assert.Equal({"N1", "N2"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        Assert.Equal("CHE", adr.Rows(0)("NATION").ToString)
        ' contacts: Eva Beispiel 6000 is found by name, the unknown one is listed in Import
        File.WriteAllLines(Path.Combine(d, "kontakte.txt"), {"Nr." & t & "Name" & t & "Nachname" & t & "Vorname" & t & "Adresse" & t & "Adresse 2" & t & "PLZ" & t & "Ort",
            "K1" & t & "Eva Beispiel" & t & "Beispiel" & t & "Eva" & t & "Seeweg 2" & t & "" & t & "6000" & t & "Luzern",
            "K2" & t & "Neu AG" & t & "" & t & "" & t & "Gasse 3" & t & "" & t & "6003" & t & "Luzern"})
        Assert.Equal("", New NewSystemPublic(True, Path.Combine(d, "kontakte.txt"), gecko).Start())
        ' K1 matches N2's address by name and postcode, and its number replaces ADRNREXT on that
        ' existing address.
        Assert.Equal("K1", Rows(gecko, "SELECT ADRNREXT FROM Adresse WHERE ID='" & adr.Rows(1)("ID").ToString & "'").Rows(0)(0).ToString)
        ' A contact with no matching address is listed in Import with TYPE Kontakt instead of
        ' creating an address.
        Dim imp = Rows(gecko, "SELECT ID, BEZ1 FROM Import WHERE TYPE='Kontakt'")
        Assert.Equal(1, imp.Rows.Count)
        Assert.Equal("K2", imp.Rows(0)("ID").ToString)
        ' a contact file without the optional column "Adresse 2"
        File.WriteAllLines(Path.Combine(d, "kontakte2.txt"), {"Nr." & t & "Name" & t & "Nachname" & t & "Vorname" & t & "Adresse" & t & "PLZ" & t & "Ort",
            "K3" & t & "Bau GmbH" & t & "" & t & "" & t & "Gasse 5" & t & "6003" & t & "Luzern"})
        ' The Adresse 2 column is optional, so a file without it still returns "".
        Assert.Equal("", New NewSystemPublic(True, Path.Combine(d, "kontakte2.txt"), gecko).Start())
        Assert.Equal("K3", Rows(gecko, "SELECT ID FROM Import WHERE TYPE='Kontakt'").Rows(0)(0).ToString)
        ' a file without the number column
        File.WriteAllLines(Path.Combine(d, "leer.txt"), {"Name" & t & "PLZ", "X" & t & "1"})
        Assert.Equal("Tabelle enthält keine Spalte 'Nummer'. Aktion abgebrochen.", New NewSystemPublic(False, Path.Combine(d, "leer.txt"), gecko).Start())
    End Sub

    ' ---------- FIBU bookings through the system the PEKO row names (Mandant FELD2) ----------
    <Fact>
    Public Sub Fibu_NestCsbAndNspTxt()
        Dim gecko = GeckoDb()
        TestDb.Exec(gecko, "INSERT INTO Adresse (ID, DEBITOR) VALUES ('A1', 'D1')")
        TestDb.Exec(gecko, "UPDATE Mandant SET FELD2='Nest' WHERE MODUL='PEKO'")
        Dim d = TempDir()
        ' Builds a comma-separated record. Ten fields come first, with date, account, amount and
        ' S/H at positions 3, 4, 7 and 9. Seventeen zero fields follow, and the debtor is last,
        ' for 28 fields in all.
        Dim line = Function(datum As String, konto As String, betrag As String, sh As String, deb As String) _
            "1,2," & datum & "," & konto & ",1000,Miete," & betrag & ",x," & sh & ",953000" & String.Concat(Enumerable.Repeat(",0", 17)) & "," & deb
        ' Two bookings for debtor D1, which A1 holds, and one for D9, which no address holds.
        File.WriteAllLines(Path.Combine(d, "fibu.csb"), {line("15.03.2025", "3100", "50.00", "H", "D1"), line("16.03.2025", "4200", "80.00", "S", "D1"), line("17.03.2025", "3100", "9.00", "S", "D9")})
        Dim r = New BuchungenFIBU(Path.Combine(d, "fibu.csb"), gecko).GetData("")
        Assert.Equal("", r.ErrorMessage)
        ' Only D1's two bookings come back, each as a negative amount: H 50.00 gives -50 and S
        ' 80.00 gives -80.
        Assert.Equal({"-50", "-80"}, r.Buchungen.Rows.Cast(Of DataRow).Select(Function(x) x("Betrag").ToString).ToArray)
        Assert.Equal("15.03.2025", r.Buchungen.Rows(0)("Datum").ToString)
        ' With FELD2 set to Nest, a path not ending in csb is refused before anything is read. The
        ' file named here was never written.
        Assert.Equal("Exportieren Sie die Daten als csb-Datei. Andere Formate werden nicht unterstützt.", New BuchungenFIBU(Path.Combine(d, "fibu.csv"), gecko).GetData("").ErrorMessage)
        Dim t = vbTab
        File.WriteAllLines(Path.Combine(d, "fibu.txt"), {"Analyseansichtscode" & t & "Kontonr." & t & "Dimensionswertcode 1" & t & "Buchungsdatum" & t & "Sollbetrag" & t & "Habenbetrag",
            "WSH" & t & "3100" & t & "D1" & t & "15.03.2025" & t & "0" & t & "120.5", "WSH" & t & "4200" & t & "D1" & t & "16.03.2025" & t & "80" & t & "0"})
        ' The system is chosen from the PEKO row's FELD2 on each GetData call, so switching the
        ' row switches the parser.
        TestDb.Exec(gecko, "UPDATE Mandant SET FELD2='NSP' WHERE MODUL='PEKO'")
        r = New BuchungenFIBU(Path.Combine(d, "fibu.txt"), gecko).GetData("")
        Assert.Equal("", r.ErrorMessage)
        ' Haben 120.5 gives -120.5 and Soll 80 gives -80. The Soll and Haben columns are folded
        ' into Betrag.
        Assert.Equal({"-120.5", "-80"}, r.Buchungen.Rows.Cast(Of DataRow).Select(Function(x) x("Betrag").ToString).ToArray)
        Assert.False(r.Buchungen.Columns.Contains("SOLL"))
        ' an empty debit cell, and a file without a required column
        File.WriteAllLines(Path.Combine(d, "fibu2.txt"), {"Analyseansichtscode" & t & "Kontonr." & t & "Dimensionswertcode 1" & t & "Buchungsdatum" & t & "Sollbetrag" & t & "Habenbetrag",
            "WSH" & t & "4200" & t & "D1" & t & "16.03.2025" & t & "" & t & "80"})
        r = New BuchungenFIBU(Path.Combine(d, "fibu2.txt"), gecko).GetData("")
        Assert.Equal("", r.ErrorMessage)
        ' An empty Soll cell with Haben 80 yields 80.
        Assert.Equal("80", r.Buchungen.Rows(0)("Betrag").ToString)
        File.WriteAllLines(Path.Combine(d, "fibu3.txt"), {"Analyseansichtscode" & t & "Kontonr.", "WSH" & t & "4200"})
        r = New BuchungenFIBU(Path.Combine(d, "fibu3.txt"), gecko).GetData("")
        ' A missing required column gives a message naming it, and the result still lacks a SOLL
        ' column.
        Assert.Equal("Stelle sicher, dass die Exportdatei die Spalte 'Dimensionswertcode 1' enthält.", r.ErrorMessage)
        Assert.False(r.Buchungen.Columns.Contains("SOLL"))
        ' a system Vars.Check refuses for bookings: its message, no rows
        TestDb.Exec(gecko, "UPDATE Mandant SET FELD2='GemoWin' WHERE MODUL='PEKO'")
        r = New BuchungenFIBU(Path.Combine(d, "fibu.csb"), gecko).GetData("")
        Assert.Equal("Funktion für «GemoWin» nicht verfügbar.", r.ErrorMessage)
        ' A system refused by Vars.Check returns its message with an empty Buchungen table rather
        ' than Nothing.
        Assert.Equal(0, r.Buchungen.Rows.Count)
    End Sub

    ' ---------- Vars ----------
    <Fact>
    Public Sub Vars_OutsideSystemSettings()
        Dim gecko = GeckoDb()
        TestDb.Exec(gecko, "UPDATE Mandant SET FELD2='Nest' WHERE MODUL='PEKO'")
        ' The PEKO parameters are loaded from the database, so FELD2 Nest sets the system.
        Dim params = New Global.gecko.Lib.Karteien.Mandant.CurrentParameter(Global.gecko.Lib.Karteien.Mandant.GruppeCd.PEKO, gecko)
        Assert.Equal(Vars.Code.Nest, Vars.GetUmsystem(False, params))
        ' For NEST, contact imports are refused while parcel imports pass.
        Assert.Equal("Funktion für «NEST» nicht verfügbar.", Vars.Check(Vars.KindOfImport.Kontakte, params))
        Assert.Equal("", Vars.Check(Vars.KindOfImport.Parzellen, params))
        ' without Fachapplikation: [BAKO] pFirmaExtData of the current config file
        Dim cfg = Config("BAKO", "pFirmaExtData", "GemoWinVX", "BAKO", "pConnectExtSubjekt", "/data/ew.txt")
        ' Sets the config as current. The later calls then read [BAKO] from it, since the system
        ' was cleared in parameters.
        Assert.Equal("", Global.gecko.Lib.WinClient.SetCurrentConfigFile("test", cfg))
        params.Fachapplikation = ""
        ' With Fachapplikation empty, pFirmaExtData GemoWinVX resolves to the GemoWin code.
        Assert.Equal(Vars.Code.GemoWin, Vars.GetUmsystem(False, params))
        Assert.Equal("Funktion für «GemoWin» nicht verfügbar.", Vars.Check(Vars.KindOfImport.Parzellen, params))
        ' The config holds pConnectExtSubjekt but no object file entry. Kontakte therefore reports
        ' a file definition and Parzellen does not.
        Assert.True(Vars.HasFileDefinition(Vars.KindOfImport.Kontakte))
        Assert.False(Vars.HasFileDefinition(Vars.KindOfImport.Parzellen))
    End Sub

    ' ---------- NEST rules: expired address, death date, duplicate subject, missing NEST config ----------
    <Fact>
    Public Sub NestRules_ExpiredDeceasedDuplicate()
        Dim gecko = GeckoDb()
        Dim nest = NestData()
        ' 102 gets a death date, and 103 is added whose only address has a validity end in the
        ' past.
        TestDb.Exec(nest, "UPDATE Schnittstelle.VR_Subjekt_talrodor SET Todesdatum='2024-02-01' WHERE ID_Subjekt=102")
        TestDb.Exec(nest, "INSERT INTO Schnittstelle.VR_Subjekt_talrodor (ID_Subjekt, Subjektart_Cd, Name, Vorname) VALUES (103, 1, 'Alt', 'Otto')")
        TestDb.Exec(nest, "INSERT INTO Schnittstelle.VR_Adresse_talrodor (ID_Subjekt, LaufNr_Adresse, AdressArt_Cd, Strasse, PLZ, Ort, AdrGueltigBis) VALUES (103, 1, 1, 'Weg', '6000', 'Luzern', '2020-01-01')")
        Dim cfg = Config("SYSTEM", "pConnect", gecko, "BAKO", "pConnectNEST", nest)
        Assert.Equal("", New Nest(True, "").Start(cfg))
        ' 103 is left out because its only address has expired.
        Assert.Equal(0, Rows(gecko, "SELECT ID FROM Adresse WHERE ADRNREXT='103'").Rows.Count)
        Dim tot = Rows(gecko, "SELECT TODESDATUM, VERSAND FROM Adresse WHERE ADRNREXT='102'")
        ' The death date is stored in day.month.year order, and VERSAND 0 marks the deceased
        ' address.
        Assert.Equal("01.02.2024", tot.Rows(0)("TODESDATUM").ToString)
        Assert.Equal("0", tot.Rows(0)("VERSAND").ToString)
        ' A second address with ADRNREXT 101 makes the match ambiguous, so the run stops with this
        ' message.
        TestDb.Exec(gecko, "INSERT INTO Adresse (ID, ADRNREXT) VALUES ('X1', '101')")
        Assert.Equal("Subjekt 101 doppelt vorhanden.", New Nest(True, "").Start(cfg))
        ' With no [BAKO] entry at all, Nest names pConnectExtData in its message.
        Assert.Equal("pConnectExtData->Connection not defined.", New Nest(True, "").Start(Config("SYSTEM", "pConnect", gecko)))
    End Sub

    ' ---------- NEST base-table layout (Mandant BAKO FLAG1=1) ----------
    <Fact>
    Public Sub NestTables_SubjectsParcelOwner()
        Dim gecko = GeckoDb()
        ' FLAG1 on the BAKO row makes Nest read the base tables. Only Nest.sql is loaded, so the
        ' sample views stay empty.
        TestDb.Exec(gecko, "UPDATE Mandant SET FLAG1='1' WHERE MODUL='BAKO'")
        Dim nest = OutsideDb("stubs/Nest/Nest.sql")
        ' 201 is a person with an address and an AHV number. 202, of SubjektArt 2, is named only
        ' by a company name and owns object 9001 alone.
        TestDb.Exec(nest, "INSERT INTO Basis.Subjekt (ID_Subjekt, SubjektArt, Name, Vorname, Anrede) VALUES (201, 1, 'Muster', 'Hans', 1)")
        TestDb.Exec(nest, "INSERT INTO Basis.Subjekt (ID_Subjekt, SubjektArt, Name) VALUES (202, 2, 'Bau AG')")
        TestDb.Exec(nest, "INSERT INTO Basis.Ort (ID_Ort, Postleitzahl, Ortsname, Kanton) VALUES (1, '6000', 'Luzern', 'LU')")
        TestDb.Exec(nest, "INSERT INTO Basis.Adresse (ID_Subjekt, LaufNr_Adresse, AdressArt, Strasse, HausNr, ID_Ort) VALUES (201, 1, 1, 'Dorfstrasse', '1', 1)")
        TestDb.Exec(nest, "INSERT INTO Basis.Adresse (ID_Subjekt, LaufNr_Adresse, AdressArt, Strasse, ID_Ort) VALUES (202, 1, 1, 'Industrie', 1)")
        TestDb.Exec(nest, "INSERT INTO Einwohner.AHVNUMMER (ID_Subjekt, LaufNr_AHVNummer, RegisterNr) VALUES (201, 1, '75612345678')")
        ' Object 9001 has KatasterNr 123, which becomes the gecko parcel ID.
        TestDb.Exec(nest, "INSERT INTO Objekt.Grundstueck (ID_Objekt, KatasterNr, KatasterBereich, GesamtFlaeche) VALUES (9001, 123, 1, 500)")
        TestDb.Exec(nest, "INSERT INTO Objekt.Objekt (ID_Objekt, ObjektTyp) VALUES (9001, 10)")
        TestDb.Exec(nest, "INSERT INTO Objekt.VR_ObjektStandort (ID_Objekt, Strassenname, HausNr, Ortsname) VALUES (9001, 'Dorfstrasse', '1', 'Luzern')")
        TestDb.Exec(nest, "INSERT INTO Objekt.Eigentum (ID_Objekt, LaufNr_Eigentum, ID_Subjekt, AnteilZaehler, AnteilNenner, EigentumsArt) VALUES (9001, 1, 202, 1, 1, 1)")
        Assert.Equal("", New Nest(True, "").Start(Config("SYSTEM", "pConnect", gecko, "BAKO", "pConnectNEST", nest)))
        Dim adr = Rows(gecko, "SELECT ID, ADRNREXT, BEZ1, AHVNR FROM Adresse ORDER BY ADRNREXT")
        Assert.Equal({"201", "202"}, adr.Rows.Cast(Of DataRow).Select(Function(r) r("ADRNREXT").ToString).ToArray)
        Assert.Equal("756.12.345.678", adr.Rows(0)("AHVNR").ToString)
        ' Row 1 is 202, the sole owner recorded in Objekt.Eigentum.
        Assert.Equal(adr.Rows(1)("ID").ToString, Rows(gecko, "SELECT ID2 FROM Besitzer WHERE ID='123'").Rows(0)(0).ToString)
    End Sub

End Class
