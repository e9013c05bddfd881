Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Sozialhilfe
''' <summary>
''' Groups the shared helpers for persons attached to a social-assistance dossier (table
''' sh_Personen) with the nested types used to read and write them: Item for one row, Items and
''' ItemsCollection for lists, and oLeistungen and the Zahlungen types for payment data combined
''' from sh_Personen and FibuBuchung.
''' </summary>
Public Class Person

    ''' <summary>
    ''' Used by the TableExists guards, Delete and Item.Save. The other queries in this class name
    ''' sh_Personen directly, so renaming the table means changing both.
    ''' </summary>
    Private Const cTableName As String = "sh_Personen"


    ''' <summary>
    ''' The numeric values match the ids offered by LoadBeziehung. Add stores one of them, converted
    ''' to text, in Item.Verwandtschaftsgrad: -1, 1, 2, 3, 5, 7 or 8.
    ''' </summary>
    Public Enum BeziehungCd
        WeissNicht = -1
        Ehepartner = 1
        Lebenspartner = 2                       '[Verwandschaftsgrad="Lebenspartner"]
        Kind = 3
        Stiefkind = 4
        Geschwister = 5                         '[Verwandschaftsgrad="Bruder" oder "Schwester]
        Stiefbruder = 6
        Enkel = 7                               '[Verwandschaftsgrad="Enkel" oder "Enkelin]
        Eltern = 8
        Stiefvater = 9
        Schwiegervater = 10
        Schwiegersohn = 11
        Schwager = 12
        Grossvater = 13
        GrossvaterEhepartner = 14
        AndereVerwandte = 15
        NichtVerwandtePerson = 16
        AndereNichtVerwandtePerson = 17
        EingetragenePartnerschaft = 18
    End Enum

    ''' <summary>
    ''' Tabellendefinition für die Tabelle sh_Personen
    ''' </summary>
    Public Structure PersonType
        Dim dummy As String
        Public Const Antragsteller As String = "AP"
        Public Const MitgliedUE As String = "UE"
        Public Const MitgliedHH As String = "HH"
        ''' <summary>
        ''' NextPersonenNr returns 0 for this code as well as for Antragsteller, so persons of these
        ''' two types are not given a running number.
        ''' </summary>
        Public Const Unterstützungseinheit As String = "XX"
    End Structure

    ''' <summary>
    ''' Filled by GetLeistungen. The Dossier fields come from the person's sh_Personen row and the
    ''' Fibu fields from FibuBuchung bookings. Date cannot be empty, so each Date field has a
    ''' HatDatum flag, and the Date is only meaningful when that flag is True.
    ''' </summary>
    Public Structure oLeistungen
        Public DatumLetzteZahlungDossier As String
        Public ZahlungenSeitJahresbeginnDossier As Double
        Public BetragZugesprochen As Double
        Public DatumErsteZahlung As Date
        Public ErsteZahlungHatDatum As Boolean

        Public ZahlungenSeitJahresbeginnFibu As Double
        Public DatumLetzteZahlungFibu As Date
        Public LetzteZahlungFibuHatDatum As Boolean

        Public HasZahlungenImDezember As Boolean
    End Structure

    ''' <summary>
    ''' Builds the choice list for the relationship field. The first entry has an empty key and the
    ''' text "..." as a no-selection placeholder. Ids 1 to 18 match the BeziehungCd values, and -1
    ''' (WeissNicht) is added last rather than first.
    ''' </summary>
    Public Shared Function LoadBeziehung() As ArrayList
        Dim coll As ArrayList = New ArrayList
        coll.Add(New Runtime.myItems("", "...", ""))
        coll.Add(New Runtime.myItems(1, "Mein Ehemann / meine Ehefrau", ""))
        coll.Add(New Runtime.myItems(2, "Mein Partner / meine Partnerin", ""))
        coll.Add(New Runtime.myItems(3, "Eigenes Kind (Sohn / Tochter) inkl. Adoptivkind", ""))
        coll.Add(New Runtime.myItems(4, "Stief- / Pflegekind / Kind des Partners", ""))
        coll.Add(New Runtime.myItems(5, "Mein Bruder / meine Schwester", ""))
        coll.Add(New Runtime.myItems(6, "Mein Stiefbruder / meine Stiefschwester / Adoptivgeschwister", ""))
        coll.Add(New Runtime.myItems(7, "Mein Enkel / meine Enkelin", ""))
        coll.Add(New Runtime.myItems(8, "Mein Vater / meine Mutter", ""))
        coll.Add(New Runtime.myItems(9, "Mein Stiefvater / meine Stiefmutter", ""))
        coll.Add(New Runtime.myItems(10, "Mein Schwiegervater / meine Schwiegermutter", ""))
        coll.Add(New Runtime.myItems(11, "Mein Schwiegersohn / meine Schwiegertochter", ""))
        coll.Add(New Runtime.myItems(12, "Mein Schwager / meine Schwägerin", ""))
        coll.Add(New Runtime.myItems(13, "Mein Grossvater / meine Grossmutter", ""))
        coll.Add(New Runtime.myItems(14, "Grossvater / Grossmutter meines Ehepartners / meines Partners", ""))
        coll.Add(New Runtime.myItems(15, "Andere verwandte oder verschwägerte Person (Onkel, Tante, Neffe, Nichte etc.)", ""))
        coll.Add(New Runtime.myItems(16, "Wenn antragstellende Person fremdplatzierte Person: nicht verwandte Person", ""))
        coll.Add(New Runtime.myItems(17, "Andere, mit mir nicht verwandte Person", ""))
        coll.Add(New Runtime.myItems(18, "In eingetragener Partnerschaft lebend", ""))
        coll.Add(New Runtime.myItems(-1, "Weiss nicht", ""))
        Return coll
    End Function

    ''' <summary>
    ''' Non-integer input, including an empty string, gives False without reaching CInt. Codes 1 to
    ''' 10, 20 and 23 give True. For example, "5" is True, "11" is False and "20" is True. The
    ''' export getters of Item use this to blank work-related fields.
    ''' </summary>
    Public Shared Function IstErwerbstätig(pErwerbsSituation As String) As Boolean
        If Not Check.IsInteger(pErwerbsSituation) Then Return False
        Dim ret As Boolean = False
        If CInt(pErwerbsSituation) > 0 And CInt(pErwerbsSituation) <= 10 Then
            ret = True
        ElseIf CInt(pErwerbsSituation) = 20 Then           ' Erwerbsunfähig
            ret = True
        ElseIf CInt(pErwerbsSituation) = 23 Then           ' Wohnsitz im Ausland
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Only codes 2 and 3 count as part time. Item.TeilzeitGrund uses this on the stored
    ''' Beschäftigungsgrad to decide whether to blank the reason on export.
    ''' </summary>
    Public Shared Function IstTeilzeitbeschäftigt(pBeschäftigungsgrad As String) As Boolean
        If Not Check.IsInteger(pBeschäftigungsgrad) Then Return False
        Dim ret As Boolean = False
        If CInt(pBeschäftigungsgrad) = 2 Or CInt(pBeschäftigungsgrad) = 3 Then ret = True
        Return ret
    End Function


    ''' <summary>
    ''' The True set is 9, 10, 11, 12 and 21. The first branch covers 1 to 10 but accepts only 9 and
    ''' 10, so "5" gives False. Non-integer input gives False. Stempelbeginn, Ausgesteuert and
    ''' AusgesteuertAbDatum use this on export.
    ''' </summary>
    Public Shared Function IstAufArbeitssuche(pErwerbsSituation As String) As Boolean
        If Not Check.IsInteger(pErwerbsSituation) Then Return False
        Dim ret As Boolean = False
        If CInt(pErwerbsSituation) > 0 And CInt(pErwerbsSituation) <= 10 Then
            If CInt(pErwerbsSituation) = 9 Or CInt(pErwerbsSituation) = 10 Then
                ret = True
            End If
        ElseIf CInt(pErwerbsSituation) = 11 Or CInt(pErwerbsSituation) = 12 Or
               CInt(pErwerbsSituation) = 21 Then
            ret = True
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Compares calendar years only, so the day of birth is ignored. With Basisjahr "2025", anyone
    ''' born at any time in 2010 gives 15 and therefore True, while a difference of exactly 14 gives
    ''' False. An empty Basisjahr falls back to gFormat.AktuellesJahr(); a Nothing argument would
    ''' fail on .Length.
    ''' </summary>
    Public Shared ReadOnly Property IstÄlter14(pBasisjahr As String, ByVal pGeburtsdatum As Date) As Boolean
        Get
            Dim ret As Boolean = False

            If pBasisjahr.Length = 0 Then pBasisjahr = gFormat.AktuellesJahr()
            If Not Check.IsInteger(pBasisjahr) Then Return False

            Dim jahr As Integer = Integer.Parse(pBasisjahr) - pGeburtsdatum.Year
            If (jahr > 14) Then ret = True

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Uses the same year-only arithmetic as IstÄlter14. It returns 0 when the base year is not an
    ''' integer, and a negative number when the birth year is later than the base year.
    ''' </summary>
    Public Shared ReadOnly Property AlterJahre(pBasisjahr As String, ByVal pGeburtsdatum As Date) As Integer
        Get
            Dim ret As Integer = 0

            If pBasisjahr.Length = 0 Then pBasisjahr = gFormat.AktuellesJahr()
            If Not Check.IsInteger(pBasisjahr) Then Return 0

            Dim jahr As Integer = Integer.Parse(pBasisjahr)
            ret = jahr - pGeburtsdatum.Year

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Bestimmt die Antagsteller Person eines Dossiers.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <returns>Adress-ID der Antragsteller Person</returns>
    Public Shared Function AntragstellendePerson(pDossierID As String, connectString As String) As String
        If Not Db.TableExists(cTableName, connectString, Nothing) Then Return ""
        Dim coll As ArrayList
        Dim sql As String
        Dim ret As String = ""

        sql = "SELECT sh_Personen.ADRESSID"
        sql &= " FROM sh_Personen"
        sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
        sql &= " AND sh_Personen.PERSON_TYP='AP'"
        coll = Db.LoadDataArray(sql, connectString)

        If coll IsNot Nothing Then
            If coll.Count = 0 Then
            Else
                ret = Check.IsVar(coll.Item(0))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Works like AntragstellendePerson but for PERSON_TYP 'UE'. Auswechseln pairs the two lookups
    ''' to swap these persons.
    ''' </summary>
    Public Shared Function AnspruchsberechtigtePerson(pDossierID As String, connectString As String) As String
        If Not Db.TableExists(cTableName, connectString, Nothing) Then Return ""
        Dim coll As ArrayList
        Dim sql As String
        Dim ret As String = ""

        sql = "SELECT sh_Personen.ADRESSID"
        sql &= " FROM sh_Personen"
        sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
        sql &= " AND sh_Personen.PERSON_TYP='UE'"
        coll = Db.LoadDataArray(sql, connectString)

        If coll IsNot Nothing Then
            If coll.Count = 0 Then
            Else
                ret = Check.IsVar(coll.Item(0))
            End If
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Bestimmt die Antagsteller Person eines Dossiers.
    ''' </summary>
    ''' <returns>Adress-ID der Antragsteller Person</returns>
    Public Shared Function AntragstellendePerson(pFallBereichID As String, pFallID As String, pFallZNR As String, connectString As String) As String
        If Not Db.TableExists(cTableName, connectString, Nothing) Then Return ""
        Dim coll As ArrayList
        Dim sql As String
        Dim ret As String = ""

        sql = "SELECT sh_Personen.ADRESSID"
        sql &= " FROM sh_Personen,sh_Dossier"
        sql &= " WHERE (sh_Personen.ID=sh_Dossier.ID)"
        sql &= " AND sh_Dossier.BEREICH='" & pFallBereichID & "'"
        sql &= " AND sh_Dossier.FALLID='" & pFallID & "'"
        sql &= " AND sh_Dossier.ZNR='" & pFallZNR & "'"
        sql &= " AND sh_Personen.PERSON_TYP='AP'"
        coll = Db.LoadDataArray(sql, connectString)

        If coll IsNot Nothing Then
            If coll.Count = 0 Then
            Else
                ret = Check.IsVar(coll.Item(0))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Bestimmt die Anzahl Person eines Dossier.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pTypOfPerson">AP = Antragsteller UE = Unterstützungeeinheit</param>
    ''' <returns>Anzahl Personen</returns>
    Public Shared Function AnzahlPersonen(pDossierID As String, pTypOfPerson As String, connectString As String) As Integer
        Dim sql As String
        Dim ret As Integer = 0

        sql = "SELECT LC FROM sh_Personen"
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " AND PERSON_TYP='" & pTypOfPerson & "'"
        sql &= " AND LC<>'J'"

        Dim coll As ArrayList = Db.LoadDataArray(sql, connectString)
        If coll IsNot Nothing Then
            ret = coll.Count
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Fügt einen Antragsteller hinzu.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pPersonID">Adress-ID</param>
    ''' <param name="pPersonTyp">Person des Dossiers (AP = Antragsteller UE = Unterstützungseinheit</param>
    ''' <param name="pKontaktGruppe">G = ..., K = ..., E = ..., T = ... </param>
    ''' <returns>Dimension 0 enthält die Fehlermeldung, Dimension 1 enthält die DB Fehlermeldung.</returns>
    Public Shared Function Add(pDossierID As String, pPersonID As String, pPersonTyp As String, pKontaktGruppe As String, userLogin As String, connectString As String, Optional iPersonenNr As Integer = -1) As String()
        Dim dos As Dossier.Item
        Dim ret() As String = {"", ""}
        Dim rc As String
        Dim beziehung As Integer
        Dim neuItem As Item
        Dim verwandtschaft As String

        ' The dossier must exist: it supplies the numbers copied onto the row and its AP person is
        ' the reference for relationship lookups.
        dos = Dossier.GetItem(pDossierID, connectString)
        If dos Is Nothing Then
            ret(0) = "Dossier konnte nicht ermittelt werden."
            Return ret
        End If
        ' -1 is the marker for "compute the number". Any other value passed in, including 0, is
        ' used unchanged.
        If iPersonenNr = -1 Then iPersonenNr = NextPersonenNr(pDossierID, pPersonID, pPersonTyp, connectString)

        ' Starts as WeissNicht. Groups other than G, K, E and T, and T relatives who are not
        ' siblings or grandchildren, keep -1.
        beziehung = -1
        If pKontaktGruppe = "G" Then
            ' For group G, a degree of "Lebenspartner" gives Lebenspartner (2); any other degree
            ' gives Ehepartner (1).
            verwandtschaft = gecko.lib.Karteien.AdressGruppen.GetVerwandtschaftsgrad(dos.AP.PersonID, pPersonID, connectString)
            If verwandtschaft = "Lebenspartner" Then beziehung = 2 Else beziehung = 1
        ElseIf pKontaktGruppe = "K" Then
            beziehung = 3
        ElseIf pKontaktGruppe = "E" Then
            beziehung = 8
        ElseIf pKontaktGruppe = "T" Then            'andere verwandte Person
            verwandtschaft = gecko.lib.Karteien.AdressGruppen.GetVerwandtschaftsgrad(dos.AP.PersonID, pPersonID, connectString)
            If verwandtschaft = "Bruder" Or verwandtschaft = "Schwester" Then
                beziehung = 5
            ElseIf verwandtschaft = "Enkel" Or verwandtschaft = "Enkelin" Then
                beziehung = 7
            End If

        End If

        neuItem = New Item
        neuItem.DossierID = pDossierID
        neuItem.DossierNr = dos.DossierNr
        neuItem.VersionNr = dos.VersionNr
        neuItem.PersonID = pPersonID
        neuItem.PersonTYP = pPersonTyp
        neuItem.PersonNr = iPersonenNr
        neuItem.FallBereich = dos.FallBereich
        neuItem.FallID = dos.FallID
        neuItem.FallZNR = dos.FallZNR
        ' Stored as the enum number in text form, for example "3" for group K.
        neuItem.Verwandtschaftsgrad = beziehung.ToString
        ' Item.Save inserts or updates depending on whether a row with this dossier ID and address
        ' ID exists. It returns "" on success.
        rc = neuItem.Save(userLogin, connectString)

        If rc.Length <> 0 Then
            ret(0) = "Datensatz konnte nicht gespeichert werden."
            ret(1) = rc
            Return ret
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Liefert die nächste Personen-Nummer
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pAdressID">Definiert die Person</param>
    ''' <param name="pPersonTyp">Person des Dossiers (AP = Antragsteller UE = Unterstützungseinheit)</param>
    ''' <remarks>
    ''' Wenn die Anzahl Personen ungleich von der grössten Personen-Nummer sind, 
    ''' wird die nächst grössere Person-Nummer gesucht.
    ''' </remarks>
    Public Shared ReadOnly Property NextPersonenNr(pDossierID As String, pAdressID As String, pPersonTyp As String, connectString As String) As Integer
        Get
            Dim nextNr As Integer = 0
            If pPersonTyp = PersonType.Antragsteller Then Return nextNr
            If pPersonTyp = PersonType.Unterstützungseinheit Then Return nextNr
            Dim anzPers As Integer
            Dim available() As Integer
            Dim sql As String
            Dim coll As ArrayList

            anzPers = AnzahlPersonen(pDossierID, pPersonTyp, connectString)
            ' Only the zero case uses the count. The numbering below works from the PERSON_NR list
            ' alone.
            If anzPers = 0 Then Return 1

            nextNr = 1
            sql = "SELECT sh_Personen.PERSON_NR"
            sql &= " FROM sh_Personen"
            sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
            sql &= " AND sh_Personen.PERSON_TYP='" & pPersonTyp & "'"
            sql &= " ORDER BY sh_Personen.PERSON_NR Asc"

            coll = Db.LoadDataArray(sql, connectString)
            If coll IsNot Nothing Then
                If coll.Count = 0 Then
                Else
                    'collect available person numbers
                    ReDim available(coll.Count - 1)
                    For i As Integer = 0 To coll.Count - 1
                        If Check.IsInteger(coll.Item(i)) Then
                            available(i) = CType(coll.Item(i), Integer)
                            nextNr = CType(coll.Item(i), Integer)
                        End If
                    Next
                    ' Equality means the numbers are dense from 1, for example three rows numbered
                    ' 1,2,3, so the next free number follows the highest.
                    If nextNr = coll.Count Then
                        nextNr += 1
                    Else
                        ' Scans for the first break in the sequence. For 1,3,5, i=1 holds 3
                        ' instead of 2, so the result is 2.
                        For i As Integer = 0 To available.Length - 1
                            Dim nrCheck As Integer
                            nrCheck = i + 1
                            If nrCheck <> available(i) Then
                                nextNr = available(i) - 1
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            Return nextNr
        End Get
    End Property

    ''' <summary>
    ''' Löscht den Antragsteller.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pPersonID">Adress-ID</param>
    ''' <returns>Dimension 0 enthält die Fehlermeldung, Dimension 1 enthält die DB Fehlermeldung.</returns>
    Public Shared Function Delete(pDossierID As String, pPersonID As String, connectString As String) As String()
        Dim ret() As String = {"", ""}
        Dim rc, sql As String
        Dim tbl() As String
        Dim i, ntbl As Integer
        ' Or evaluates both sides. An empty dossier or person id is rejected before any statement
        ' is built.
        If pDossierID.Length = 0 Or pPersonID.Length = 0 Then
            ret(0) = "Schlüsselwerte nicht bekannt."
            Return ret
        End If

        ReDim tbl(1)
        tbl(0) = "sh_Einkommen"
        tbl(1) = cTableName

        ntbl = tbl.Length - 1
        For i = 0 To ntbl
            sql = "DELETE FROM " & tbl(i)
            sql &= " WHERE ID='" & pDossierID & "'"
            sql &= " And ADRESSID='" & pPersonID & "'"
            rc = Db.DbsExecuteNoneQuery(sql, connectString)
            If rc.Length <> 0 Then
                ret(0) = "Person konnte nicht gelöscht werden."
                ret(1) = rc
                Return ret
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Stellt fest, ob eine Person im Dossier bereit eingetragen worden ist.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pPersonID">Adress-ID</param>
    ''' <returns>True = Person vorhanden False = Person nicht vorhanden</returns>
    Public Shared Function IstEingetragen(pDossierID As String, pPersonID As String, connectString As String) As Boolean
        If Not Db.TableExists(cTableName, connectString, Nothing) Then Return False
        Dim coll As ArrayList
        Dim sql As String
        Dim ret As Boolean = False

        sql = "SELECT sh_Personen.LC"
        sql &= " FROM sh_Personen"
        sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
        sql &= " AND sh_Personen.ADRESSID='" & pPersonID & "'"
        coll = Db.LoadDataArray(sql, connectString)

        If coll IsNot Nothing Then
            If coll.Count = 0 Then
            Else
                ret = True
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Wechselt die Anspruchsberechtigte Person zur Antragsteller Person.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <returns>Leer, falls kein Fehler, sonst eine Fehlermeldung.</returns>
    ''' <remarks>
    ''' Die bestehenden Daten der bisherigen Antragsteller Person werden überschrieben.
    ''' </remarks>
    Public Shared Function Auswechseln(pDossierID As String, connectString As String) As String
        Dim sql, rc As String
        Dim pID, uID As String

        pID = Person.AntragstellendePerson(pDossierID, connectString)
        uID = Person.AnspruchsberechtigtePerson(pDossierID, connectString)
        If pID.Length = 0 Or uID.Length = 0 Then
            Return "Antrag stellende oder anspruchsberechtigte Person konnte nicht ermittelt werden."
        End If
        If pID = uID Then
            Return "Antrag stellende und anspruchsberechtigte Person sind identisch. Vorgang abgebrochen."
        End If

        ' The UE row is deleted before the update because Item.Save keys rows by ID and ADRESSID.
        ' Updating first would briefly leave two rows of the dossier with the same address. If
        ' this delete fails, the AP row is left untouched.
        sql = "DELETE FROM sh_Personen"
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " AND ADRESSID='" & uID & "'"
        sql &= " AND PERSON_TYP='UE'"
        rc = Db.DbsExecuteNoneQuery(sql, connectString)
        If rc.Length <> 0 Then Return rc

        sql = "UPDATE sh_Personen"
        sql &= " SET ADRESSID='" & uID & "'"
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " AND ADRESSID='" & pID & "'"
        sql &= " AND PERSON_TYP='AP'"
        ' If this update fails, the UE row deleted above stays deleted, and the error text is
        ' returned.
        rc = Db.DbsExecuteNoneQuery(sql, connectString)

        Return rc
    End Function

    ''' <summary>
    ''' Bestimmt die Adress-ID aufgrund der Person-Nr.
    ''' </summary>
    ''' <param name="pFallBereichID">Definiert das Fall Dossier</param>
    ''' <param name="pFallID">Definiert das Fall Dossier</param>
    ''' <param name="pFallZNR">Definiert das Fall Dossier</param>
    ''' <param name="pPersonNr">Laufnummer der Person im Dossier</param>
    ''' <returns>Adress-ID der Person</returns>
    Public Shared Function AdressID(pFallBereichID As String, pFallID As String, pFallZNR As String, pPersonNr As Integer, connectString As String) As String
        Dim coll As ArrayList
        Dim sql As String
        Dim ret As String = ""

        sql = "SELECT sh_Personen.ADRESSID"
        sql &= " FROM sh_Personen,sh_Dossier"
        sql &= " WHERE (sh_Personen.ID=sh_Dossier.ID)"
        sql &= " AND sh_Dossier.BEREICH='" & pFallBereichID & "'"
        sql &= " AND sh_Dossier.FALLID='" & pFallID & "'"
        sql &= " AND sh_Dossier.ZNR='" & pFallZNR & "'"
        sql &= " AND sh_Personen.PERSON_NR=" & pPersonNr.ToString
        coll = Db.LoadDataArray(sql, connectString)

        If coll IsNot Nothing Then
            If coll.Count = 0 Then
            Else
                ret = Check.IsVar(coll.Item(0))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Ergänzt die Leistungsdaten.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Fall Dossier</param>
    ''' <param name="pPersonID">Definiert die Person</param>
    ''' <param name="pIsImport">True: Import von Fibukon activ</param>
    ''' <param name="pHatZahlungImDezember">True: Letzte Zahlung im Okt / Nov / Dez</param>
    ''' <param name="pBetragTotalAuszahlungen">Betrag total ausbezahlt seit 01.01 des Jahres des Pfandes</param>
    ''' <returns>DB Fehlermeldung</returns>
    Public Shared Function UpdateLeistungen(pDossierID As String, pPersonID As String, pBetragZugesprochen As Double, pErsteZahlungAm As String,
                                            connectString As String, Optional pIsImport As Boolean = False, Optional pHatZahlungImDezember As Boolean = False,
                                            Optional pLetzteZahlungAm As String = "", Optional pBetragTotalAuszahlungen As Double = 0D) As String
        Dim s1 As String

        s1 = CStr("0")
        If pHatZahlungImDezember Then s1 = "1"
        ' Normalises parseable dates to dd.MM.yyyy before they are put into the SQL text.
        ' Non-dates are left as given and are skipped for the first-payment column.
        If Check.IsDate(pErsteZahlungAm) Then pErsteZahlungAm = CType(pErsteZahlungAm, Date).ToString("dd.MM.yyyy")
        If Check.IsDate(pLetzteZahlungAm) Then pLetzteZahlungAm = CType(pLetzteZahlungAm, Date).ToString("dd.MM.yyyy")

        Dim sql, rc As String
        sql = "UPDATE sh_Personen"
        sql &= " SET BEZUG_STICHTAG='" & s1 & "'"
        If pBetragZugesprochen > 0 Then sql &= ", BETRAG_ZUGESPROCHEN=" & pBetragZugesprochen.ToString
        If Check.IsDate(pErsteZahlungAm) Then sql += ", DAT_ERSTE_ZAHLUNG='" & pErsteZahlungAm & "'"
        If pIsImport Then
            ' On import without a December payment, the last-payment date is written even when it
            ' is empty or not a date, so an empty pLetzteZahlungAm clears the column to ''.
            If Not pHatZahlungImDezember Then
                sql += ", DAT_LETZTE_ZAHLUNG='" & pLetzteZahlungAm & "'"
            End If
            If pBetragTotalAuszahlungen > 0 Then sql &= ", BETRAG_TOT_AUSZAHLUNGEN=" & pBetragTotalAuszahlungen.ToString
        End If
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " AND ADRESSID='" & pPersonID & "'"
        rc = Db.DbsExecuteNoneQuery(sql, connectString)
        Return rc
    End Function


    ''' <summary>
    ''' Ersetzt die Leistungsdaten mmit Nullwerten. 
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Fall Dossier</param>
    ''' <param name="pPersonID">Definiert die Person</param>
    ''' <returns>DB Fehlermeldung</returns>
    Public Shared Function ResetLeistungen(pDossierID As String, pPersonID As String, connectString As String) As String
        Dim ret As String
        Dim sql As String
        sql = "UPDATE sh_Personen"
        sql &= " SET BETRAG_ZUGESPROCHEN=0"
        sql &= ", DAT_ERSTE_ZAHLUNG='-'"
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " AND ADRESSID='" & pPersonID & "'"
        ret = Db.DbsExecuteNoneQuery(sql, connectString)
        Return ret
    End Function

    ''' <summary>
    ''' Combines the person's stored benefit values with FIBU bookings. The sh_Personen row gives
    ''' amount, first and last payment and the yearly total. The bookings of the survey year then
    ''' override the last-payment date and give the FIBU total. A missing first-payment date is
    ''' filled from the earliest booking of any year, and the December flag comes from
    ''' Buchhaltung.HatZahlungImDezember.
    ''' </summary>
    Public Shared Function GetLeistungen(pDossierID As String,
                                         pAdressID As String,
                                         pFallBereichID As String,
                                         pFallID As String,
                                         pFallZNR As String,
                                         pErhebungsjahr As String,
                                         pAreaID As String,
                                         connectString As String) As Person.oLeistungen

        Dim recDossier As DataRow
        Dim recFibu As ZahlungenResult
        Dim ret As New oLeistungen
        Dim sql As String

        ' Explicit start values, so a missing sh_Personen row and an empty booking set both give
        ' zero amounts and all HatDatum flags False.
        ret.BetragZugesprochen = 0
        ret.ErsteZahlungHatDatum = False
        ret.DatumLetzteZahlungDossier = ""
        ret.ZahlungenSeitJahresbeginnDossier = 0
        ret.ZahlungenSeitJahresbeginnFibu = 0
        ret.LetzteZahlungFibuHatDatum = False
        ret.HasZahlungenImDezember = False

        sql = ""
        sql = "SELECT BETRAG_ZUGESPROCHEN, DAT_ERSTE_ZAHLUNG"
        sql &= ", BETRAG_TOT_AUSZAHLUNGEN, BEZUG_STICHTAG"
        sql &= ", DAT_LETZTE_ZAHLUNG"
        sql &= " FROM sh_Personen"
        sql &= " WHERE ID='" & pDossierID & "'"
        sql &= " And ADRESSID='" & pAdressID & "'"
        sql &= " And LC<>'J'"
        ' Only active rows (LC not 'J') are read. If no row is returned, the dossier part is
        ' skipped and the start values stand.
        recDossier = Db.GetDataRow(sql, connectString, Db.ConnectionType.Missing)
        If recDossier IsNot Nothing Then
            Dim s2 As String = Check.IsVar(recDossier("BETRAG_ZUGESPROCHEN"))
            If Check.IsNumeric(s2) Then
                ret.BetragZugesprochen = CType(s2, Double)
            End If

            s2 = Check.IsVar(recDossier("DAT_ERSTE_ZAHLUNG"))
            If Check.IsDate(s2) Then
                ret.ErsteZahlungHatDatum = True
                ret.DatumErsteZahlung = Convert.ToDateTime(s2)
            End If
            ret.DatumLetzteZahlungDossier = Check.IsVar(recDossier("DAT_LETZTE_ZAHLUNG"))
            s2 = Check.IsVar(recDossier("BETRAG_TOT_AUSZAHLUNGEN"))
            If Check.IsNumeric(s2) Then
                ret.ZahlungenSeitJahresbeginnDossier = CType(s2, Double)
            End If
            ' The dossier's last-payment date is used as the first value of the FIBU last-payment
            ' fields. It stays in place when the bookings of the survey year have no date.
            If Check.IsDate(ret.DatumLetzteZahlungDossier) Then
                ret.LetzteZahlungFibuHatDatum = True
                ret.DatumLetzteZahlungFibu = Convert.ToDateTime(ret.DatumLetzteZahlungDossier)
            End If
        End If

        ' Called with pErhebungsjahr as the year filter. With a non-empty year only
        ' LetzteZahlungAm and Total are filled. With an empty year the whole history is read.
        recFibu = ZahlungenFIBU(pFallBereichID,
                                pFallID,
                                pFallZNR,
                                pErhebungsjahr,
                                pAreaID, connectString,
                                pAdressID)
        If Check.IsDate(recFibu.LetzteZahlungAm) Then
            ret.LetzteZahlungFibuHatDatum = True
            ret.DatumLetzteZahlungFibu = Convert.ToDateTime(recFibu.LetzteZahlungAm)
        End If
        ' Adds to 0, so the result equals the FIBU total. For example, bookings of 500 and 700 in
        ' the survey year give 1200.
        ret.ZahlungenSeitJahresbeginnFibu = ret.ZahlungenSeitJahresbeginnFibu + recFibu.Total

        ' GetFromBuchungen = True makes ErsteZahlung skip its sh_Personen read and search the
        ' earliest booking of this address across all years.
        If ret.ErsteZahlungHatDatum = False Then
            Dim req As ErsteZahlungRequest
            Dim result As ErsteZahlungResult

            req = New ErsteZahlungRequest
            req.DossierID = pDossierID
            req.GetFromBuchungen = True
            req.AdressID = pAdressID
            req.FallBereichID = pFallBereichID
            req.FallID = pFallID
            req.FallZNR = pFallZNR
            result = Person.ErsteZahlung(req, pAreaID, connectString)
            If result.HatDatum Then
                ret.ErsteZahlungHatDatum = True
                ret.DatumErsteZahlung = result.Datum
                ' When a first booking is found, its amount replaces any BETRAG_ZUGESPROCHEN read
                ' from the dossier row above.
                ret.BetragZugesprochen = result.Betrag
            End If
        End If

        Dim pHasZahlungenImDezember As Boolean = False
        pHasZahlungenImDezember = Buchhaltung.HatZahlungImDezember(pFallBereichID, pFallID, pFallZNR, pAdressID, pErhebungsjahr, pAreaID, connectString, True)

        ret.HasZahlungenImDezember = pHasZahlungenImDezember
        Return ret

    End Function

    ''' <summary>
    ''' Result of ZahlungenFIBU. Empty date strings mean that no booking was found, or, for the
    ''' first payment, that a year filter was used.
    ''' </summary>
    Friend Class ZahlungenResult
        Friend ErsteZahlungAm As String
        Friend ErsteZahlungBetrag As Double
        Friend LetzteZahlungAm As String
        Friend Total As Double

        Public Sub New()
            MyBase.New()
            ErsteZahlungAm = ""
            ErsteZahlungBetrag = 0.0
            LetzteZahlungAm = ""
            Total = 0.0
        End Sub

    End Class

    ''' <summary>
    ''' Input for ErsteZahlung. The case key and AdressID are used for the booking search unless
    ''' GetFromBuchungen is False and an AP row supplies its own values.
    ''' </summary>
    Public Class ErsteZahlungRequest
        Public GetFromBuchungen As Boolean
        Public DossierID As String
        Public AdressID As String
        Public FallBereichID As String
        Public FallID As String
        Public FallZNR As String

        Public Sub New()
            GetFromBuchungen = False
            DossierID = ""
            AdressID = ""
            FallBereichID = ""
            FallID = ""
            FallZNR = ""
        End Sub

    End Class

    ''' <summary>
    ''' Datum keeps its default value while HatDatum is False, so callers must test HatDatum first.
    ''' </summary>
    Public Class ErsteZahlungResult
        Public HatDatum As Boolean
        Public Datum As Date
        Public Betrag As Double

        Public Sub New()
            MyBase.New()
            HatDatum = False
            Betrag = 0.0
        End Sub

    End Class

    ''' <summary>
    ''' Returns an empty result for an empty DossierID. Without GetFromBuchungen it reads the
    ''' dossier's active AP rows, taking their address and case key, and stops at the first row with
    ''' a valid DAT_ERSTE_ZAHLUNG. If no date was found and an address is known, the earliest
    ''' booking of all years supplies the date and amount.
    ''' </summary>
    Public Shared Function ErsteZahlung(req As ErsteZahlungRequest, areaID As String, connectString As String) As ErsteZahlungResult
        Dim ret As New ErsteZahlungResult
        Dim rc As String
        Dim coll As DataTable
        Dim zahlungAdressID, bereichID, fallID, fallZnr As String

        If req.DossierID.Length = 0 Then
            Return ret
        End If

        zahlungAdressID = req.AdressID
        bereichID = req.FallBereichID
        fallID = req.FallID
        fallZnr = req.FallZNR

        If req.GetFromBuchungen Then
            ret.HatDatum = False
        Else
            Dim sql As String = "SELECT sh_Personen.DAT_ERSTE_ZAHLUNG"
            sql &= ", sh_Personen.BETRAG_ZUGESPROCHEN"
            sql &= ", sh_Personen.ADRESSID"
            sql &= ", sh_Dossier.BEREICH"
            sql &= ", sh_Dossier.FALLID"
            sql &= ", sh_Dossier.ZNR"
            sql &= " FROM sh_Personen"
            sql &= " LEFT JOIN sh_Dossier ON sh_Personen.ID=sh_Dossier.ID"
            sql &= " WHERE sh_Personen.ID='" & req.DossierID & "'"
            sql &= " And sh_Personen.PERSON_TYP='AP'"
            sql &= " And sh_Personen.LC<>'J'"
            coll = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
            If coll IsNot Nothing Then
                For Each row As DataRow In coll.Rows
                    ' Each AP row overwrites the address and case key taken from the request, so
                    ' the booking search below uses the applicant's values, not the request's.
                    zahlungAdressID = Check.IsVar(row("ADRESSID"))
                    bereichID = Check.IsVar(row("BEREICH"))
                    fallID = Check.IsVar(row("FALLID"))
                    fallZnr = Check.IsVar(row("ZNR"))

                    rc = Check.IsVar(row("DAT_ERSTE_ZAHLUNG"))
                    If Check.IsDate(rc) Then
                        ret.HatDatum = True
                        ret.Datum = CType(rc, Date)
                        rc = Check.IsVar(row("BETRAG_ZUGESPROCHEN"))
                        If Check.IsNumeric(rc) Then
                            ret.Betrag = Convert.ToDouble(rc)
                        End If
                        Exit For
                    End If
                Next
            End If
        End If

        ' With an empty address no booking search is made and the result stays without a date.
        If ret.HatDatum = False And zahlungAdressID.Length <> 0 Then
            'Suche das Datum in Buchungen
            Dim res As Person.ZahlungenResult
            ' The empty year makes ZahlungenFIBU record the first booking in DATSORT order as
            ' ErsteZahlungAm.
            res = Person.ZahlungenFIBU(bereichID, fallID, fallZnr, "", areaID, connectString, zahlungAdressID)
            If res.ErsteZahlungAm.Length <> 0 Then
                ret.HatDatum = True
                ret.Datum = CType(res.ErsteZahlungAm, Date)
                ret.Betrag = res.ErsteZahlungBetrag
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Reads the SZ bookings of one case and area, excluding LC = 'J', optionally narrowed to one
    ''' address and one year, in DATSORT order. It returns the first booking (only without a year
    ''' filter), the last booking date and the sum of amounts. Non-numeric amounts count as 0 but
    ''' still move the last date. For example, rows of 500 and 700 with no year give first = 500,
    ''' last = the second row's date and Total = 1200.
    ''' </summary>
    Private Shared Function ZahlungenFIBU(bereichID As String,
                                          fallID As String,
                                          fallZNR As String,
                                          jahr As String,
                                          areaID As String,
                                          connectString As String,
                                          Optional pAdressID As String = "") As ZahlungenResult

        Dim ret As New ZahlungenResult
        Dim coll As DataTable
        Dim sql As String
        Dim datumText As String
        Dim datumNr As Integer
        Dim zahlungsBetrag As Double
        Dim rc As String

        sql = "SELECT BETRAG, BUCHDT"
        sql &= ", JAHR"
        sql &= " FROM FibuBuchung"
        sql &= " WHERE TYP='SZ'"
        sql &= " AND GEBEREICH='" & bereichID & "'"
        sql &= " AND GENR='" & fallID & "'"
        sql &= " AND GEZNR='" & fallZNR & "'"
        If pAdressID.Length <> 0 Then
            sql &= " AND ADRESSID='" & pAdressID & "'"
        End If
        If jahr.Length <> 0 Then
            sql &= " AND JAHR='" & jahr & "'"
        End If
        sql &= " AND AREAID='" & areaID & "'"
        sql &= " AND LC<>'J'"
        sql &= " ORDER BY DATSORT Asc"

        coll = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)

        If coll IsNot Nothing Then
            datumNr = 0
            For Each row As DataRow In coll.Rows
                datumText = Check.IsVar(row("BUCHDT"))
                zahlungsBetrag = 0
                rc = Check.IsVar(row("BETRAG"))
                If Check.IsNumeric(rc) Then
                    zahlungsBetrag = CType(rc, Double)
                End If

                ' With a year filter the first booking of that year is not reported, so
                ' ErsteZahlungAm stays "".
                If datumNr = 0 And jahr.Length = 0 Then
                    ret.ErsteZahlungAm = datumText
                    ret.ErsteZahlungBetrag = zahlungsBetrag
                End If
                ' Each row overwrites this, so after the ascending loop it holds the date of the
                ' latest booking.
                ret.LetzteZahlungAm = datumText                 'letzte Zahlung bis heute
                ret.Total = ret.Total + zahlungsBetrag

                datumNr += 1
            Next
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Liefert true, falls die Personen-Nummer bereits für den Personen-Typ existiert.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pAdressID">Adress-ID des Personen</param>
    ''' <param name="pPersonenType">Personen-Typ</param>
    ''' <param name="pPersonenNr">Personen-Nr</param>
    Public Shared ReadOnly Property PersonenNrIsExisting(pDossierID As String, pAdressID As String, pPersonenType As String, pPersonenNr As String, connectString As String) As Boolean
        Get
            Dim coll As ArrayList
            Dim sql As String
            Dim ret As Boolean = False

            sql = "SELECT sh_Personen.PERSON_NR"
            sql &= " FROM sh_Personen"
            sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
            sql &= " AND sh_Personen.PERSON_NR=" & pPersonenNr
            sql &= " AND sh_Personen.PERSON_TYP='" & pPersonenType & "'"

            coll = Db.LoadDataArray(sql, connectString)

            If coll IsNot Nothing Then
                If coll.Count <> 0 Then
                    ret = True
                End If
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Setzt die neue Personen-Nr.
    ''' </summary>
    ''' <param name="pDossierID">Definiert das Dossier</param>
    ''' <param name="pAdressID">Adress-ID des Personen</param>
    ''' <param name="pPersonenType">Personen-Typ</param>
    ''' <param name="pPersonenNr">Personen-Nr</param>
    Public Shared Function SetNewPersonenNr(pDossierID As String, pAdressID As String, pPersonenType As String, pPersonenNr As String, connectString As String) As String
        Dim sql, rc As String

        sql = "UPDATE sh_Personen"
        sql &= " SET PERSON_NR=" & pPersonenNr
        sql &= " WHERE sh_Personen.ID='" & pDossierID & "'"
        sql &= " AND sh_Personen.PERSON_TYP='" & pPersonenType & "'"
        sql &= " AND sh_Personen.ADRESSID='" & pAdressID & "'"

        rc = Db.DbsExecuteNoneQuery(sql, connectString)
        Return rc
    End Function

    ''' <summary>
    ''' Copies one year's SZ bookings of an address into the following year. Each booking with a
    ''' non-zero amount and a valid date is saved again one year later, with the same accounts and
    ''' dossier and the year replaced in its text. The first failed save returns its error text, and
    ''' copies already saved remain. Returns "" otherwise.
    ''' </summary>
    Public Shared Function ZahlungenFibuCopy(bereichID As String,
                                             fallID As String,
                                             fallZNR As String,
                                             adressID As String,
                                             fromJahr As String,
                                             userLogin As String,
                                             areaID As String,
                                             connectString As String) As String

        Dim ret As New ZahlungenResult
        Dim coll As DataTable
        Dim datumText As String
        Dim zahlungsBetrag As Double
        Dim sql As String
        Dim rc As String
        Dim datum As Date
        Dim bucht As Finanzbuchhaltung.Buchung.Item
        Dim neuDatum As Date
        Dim neuBuchText As String

        sql = "SELECT BETRAG"
        sql &= ", KONTO"
        sql &= ", HKTO"
        sql &= ", BUCHDT"
        sql &= ", BUCHTXT"
        sql &= ", DOSSIER_ID"
        sql &= ", ADRESSID"
        sql &= " FROM FibuBuchung"
        sql &= " WHERE TYP='SZ'"
        sql &= " AND GEBEREICH='" & bereichID & "'"
        sql &= " AND GENR='" & fallID & "'"
        sql &= " AND GEZNR='" & fallZNR & "'"
        sql &= " AND ADRESSID='" & adressID & "'"
        sql &= " AND JAHR='" & fromJahr & "'"
        sql &= " AND AREAID='" & areaID & "'"
        sql &= " AND LC<>'J'"
        sql &= " ORDER BY DATSORT Asc"

        coll = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)

        If coll IsNot Nothing Then
            For Each row As DataRow In coll.Rows
                zahlungsBetrag = 0
                rc = Check.IsVar(row("BETRAG"))
                If Check.IsNumeric(rc) Then zahlungsBetrag = CType(rc, Double)
                datumText = Check.IsVar(row("BUCHDT"))
                If zahlungsBetrag <> 0 And Check.IsDate(datumText) Then
                    datum = Convert.ToDateTime(datumText)
                    ' AddYears keeps the day and month, except that the 29th of February becomes
                    ' the 28th in a non-leap year.
                    neuDatum = datum.AddYears(1)
                    neuBuchText = Check.IsVar(row("BUCHTXT"))
                    ' Every occurrence of the year text is replaced. For example, fromJahr "2024"
                    ' turns "Unterstützung 2024" into "Unterstützung 2025".
                    neuBuchText = neuBuchText.Replace(fromJahr, neuDatum.Year.ToString)

                    bucht = New Finanzbuchhaltung.Buchung.Item
                    bucht.AreaID = areaID
                    ' The empty BuchungsID and BelegNr mean each copy is saved as a new booking
                    ' rather than updating the source.
                    bucht.BuchungsID = ""
                    bucht.BuchungsTYP = "SZ"
                    bucht.BuchungsDatum = neuDatum.ToString("dd.MM.yyyy")
                    bucht.Betrag = zahlungsBetrag
                    bucht.BuchungsText = neuBuchText
                    bucht.KontoSoll = Check.IsVar(row("KONTO"))
                    bucht.KontoHaben = Check.IsVar(row("HKTO"))
                    bucht.BelegNr = ""
                    bucht.DossierID = Check.IsVar(row("DOSSIER_ID"))
                    bucht.AdressID = Check.IsVar(row("ADRESSID"))
                    bucht.FallBereichID = bereichID
                    bucht.FallID = fallID
                    bucht.FallZNR = fallZNR
                    rc = bucht.Save(userLogin, connectString, True)
                    If rc.Length <> 0 Then
                        Return rc
                    End If
                End If
            Next
        End If
        Return ""
    End Function


    ''' <summary>
    ''' One person of a dossier. It is filled from an Items.Read row that joins sh_Personen with
    ''' sh_Dossier, Adresse, the branch view and country names. Save writes back only the dossier
    ''' and person keys and the work, education and relationship columns. Several getters with an
    ''' export flag, and some without one, overwrite their backing field, so reading them changes
    ''' later reads and what Save stores.
    ''' </summary>
    Public Class Item

        Private _dossierID As String = ""
        Private _dossierNr As String = ""
        Private _dossierJahr As String = ""
        Private _versionNr As String = ""
        Private _fallBereichID As String = ""
        Private _fallID As String = ""
        Private _fallZNR As String = ""
        Private _personID As String = ""
        Private _personTYP As String = ""
        Private _personNR As Integer = 0
        Private _personName As String = ""
        Private _vorname As String = ""
        Private _nachname As String = ""
        Private _versichertenNr As String = ""
        Private _adrStrasseName As String = ""
        Private _adrStrasseNr As String = ""
        Private _adrPLZ As String = ""
        Private _adrOrt As String = ""
        Private _hasGeburtsdatum As Boolean = False
        Private _geburtsDatum As Date
        Private _geschlecht As String = ""
        Private _zivilstand As String = ""
        Private _nationalitätID As String = ""
        Private _nationalitätBEZ As String = ""
        Private _aufenthaltsstatus As String = ""
        Private _wohnhaftInSchweizSeit As String = ""
        Private _verwandtschaftsGrad As String = ""
        Private _seperateUnterstützung As Boolean = False
        Private _wohnhaftInGemeinde2Jahre As Boolean = False
        Private _bürgerortGemeindeID As String = ""
        Private _wohnhaftInGemeindeSeit As String = ""
        Private _zuzugInGemeindeAusGemeinde As String = ""
        Private _zuzugInGemeindeAusLandID As String = ""
        Private _zuzugInGemeindeAusLandBEZ As String = ""
        Private _wohnhaftImKanton2Jahre As Boolean = False
        Private _wohnhaftImKantonSeit As String = ""
        Private _zuzugInKantonAusKantonOrLand As String = ""

        ''' <summary>
        ''' Starts as "0", and CollectData also resets non-integer values to "0". "0" and "-1" are
        ''' the values that the export getter of Erwerbssituation turns into "".
        ''' </summary>
        Private _erwerbsSituation As String = "0"
        Private _arbeitszeitProWoche As Single = 0.0
        Private _arbeitszeitProWocheText As String = ""
        Private _arbeitszeitUnregelmässig As Boolean = False
        Private _arbeitszeitUnregelmässigCd As String = ""
        Private _beschäftigungsGrad As String = ""
        Private _teilzeitGrund As String = ""
        Private _stempelBeginn As String = ""
        Private _ausgesteuert As String = ""
        Private _ausgesteuertAb As String = ""
        Private _berufErlernt As String = ""
        Private _berufAktuell As String = ""
        Private _brancheId As String = ""
        Private _brancheAlphaCode2008 As String = ""
        Private _arbeitslosIn3Jahren As String = ""
        Private _ausbildung As String = ""
        Private _ausbildungVorAbschlussAbgebrochen As Boolean = False
        Private _ausbildungAbgebrochen As String = ""
        Private _invalititätsGrad As String = ""
        Private _hilfslosigkeitsGrad As String = ""

        ''' <summary>
        ''' Without initialisers these are Nothing for an Item made with the empty constructor. They
        ''' are filled only by CollectData from MDATUM and BENUTZER.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        ''' <summary>
        ''' An empty nationality counts as Swiss. "CHE" and "CH" match in any letter case.
        ''' </summary>
        Private ReadOnly Property IstSchweizer() As Boolean
            Get
                If _nationalitätID.Length = 0 Then Return True
                If _nationalitätID.ToUpper = "CHE" Then Return True
                If _nationalitätID.ToUpper = "CH" Then Return True
                Return False
            End Get
        End Property

        Public Property DossierID As String
            Set(value As String)
                _dossierID = value
            End Set
            Get
                Return _dossierID
            End Get
        End Property

        Public Property DossierNr As String
            Set(value As String)
                _dossierNr = value
            End Set
            Get
                Return _dossierNr
            End Get
        End Property

        ''' <summary>
        ''' Read-only; set only by CollectData from sh_Dossier.JAHR, so it stays "" for Items built
        ''' in code.
        ''' </summary>
        Public ReadOnly Property DossierJahr As String
            Get
                Return _dossierJahr
            End Get
        End Property

        Public Property VersionNr As String
            Set(value As String)
                _versionNr = value
            End Set
            Get
                Return _versionNr
            End Get
        End Property

        Public Property FallBereich As String
            Set(value As String)
                _fallBereichID = value
            End Set
            Get
                Return _fallBereichID
            End Get
        End Property

        Public Property FallID As String
            Set(value As String)
                _fallID = value
            End Set
            Get
                Return _fallID
            End Get
        End Property

        Public Property FallZNR As String
            Set(value As String)
                _fallZNR = value
            End Set
            Get
                Return _fallZNR
            End Get
        End Property

        Public Property PersonID As String
            Set(value As String)
                _personID = value
            End Set
            Get
                Return _personID
            End Get
        End Property

        Public Property PersonTYP As String
            Set(value As String)
                _personTYP = value
            End Set
            Get
                Return _personTYP
            End Get
        End Property

        Public Property PersonNr As Integer
            Set(value As Integer)
                _personNR = value
            End Set
            Get
                Return _personNR
            End Get
        End Property

        Public Property PersonName As String
            Set(value As String)
                _personName = value
            End Set
            Get
                Return _personName
            End Get
        End Property

        Public Property Vorname As String
            Set(value As String)
                _vorname = value
            End Set
            Get
                Return _vorname
            End Get
        End Property

        Public Property Nachname As String
            Set(value As String)
                _nachname = value
            End Set
            Get
                Return _nachname
            End Get
        End Property

        Public Property VersichertenNr As String
            Set(value As String)
                _versichertenNr = value
            End Set
            Get
                Return _versichertenNr
            End Get
        End Property

        Public Property WohnsitzStrasseName As String
            Set(value As String)
                _adrStrasseName = value
            End Set
            Get
                Return _adrStrasseName
            End Get
        End Property

        Public Property WohnsitzStrasseNr As String
            Set(value As String)
                _adrStrasseNr = value
            End Set
            Get
                Return _adrStrasseNr
            End Get
        End Property

        Public Property WohnsitzPLZ As String
            Set(value As String)
                _adrPLZ = value
            End Set
            Get
                Return _adrPLZ
            End Get
        End Property

        Public Property WohnsitzOrt As String
            Set(value As String)
                _adrOrt = value
            End Set
            Get
                Return _adrOrt
            End Get
        End Property

        ''' <summary>
        ''' For street S, number N, postcode P and town O this gives "S N, P O". Without a number it
        ''' gives "S, P O", and without a street it gives "P O".
        ''' </summary>
        Public ReadOnly Property WohnsitzZivil As String
            Get
                Dim s As String = ""
                If _adrStrasseNr.Length = 0 Then
                    s = _adrStrasseName
                Else
                    s = _adrStrasseName & " " & _adrStrasseNr
                End If
                If s.Length <> 0 Then s = s & ", "
                s = s & _adrPLZ & " " & _adrOrt
                Return s
            End Get
        End Property

        Public Property HasGeburtsdatum As Boolean
            Set(value As Boolean)
                _hasGeburtsdatum = value
            End Set
            Get
                Return _hasGeburtsdatum
            End Get
        End Property

        Public Property Geburtsdatum As Date
            Set(value As Date)
                _geburtsDatum = value
            End Set
            Get
                Return _geburtsDatum
            End Get
        End Property

        ''' <summary>
        ''' Without a birth date this returns the year of the default Date, 1; HasGeburtsdatum tells
        ''' whether it is real.
        ''' </summary>
        Public ReadOnly Property Geburtsjahr As Integer
            Get
                Return _geburtsDatum.Year
            End Get
        End Property

        ''' <summary>
        ''' Year-only difference, strictly greater than 25. A non-integer pDossierJahr uses the
        ''' current year, and no birth date gives False.
        ''' </summary>
        Public ReadOnly Property ÄlterAls25Jahre(pDossierJahr As String) As Boolean
            Get
                Dim jahr As Integer = System.DateTime.Today.Year
                If Check.IsInteger(pDossierJahr) Then jahr = CInt(pDossierJahr)
                Dim ret As Boolean = False
                Dim i As Integer
                If _hasGeburtsdatum Then
                    i = jahr - _geburtsDatum.Year
                    If i > 25 Then ret = True
                End If
                Return ret
            End Get
        End Property

        Public Property Geschlecht As String
            Set(value As String)
                _geschlecht = value
            End Set
            Get
                Return _geschlecht
            End Get
        End Property

        ''' <summary>
        ''' On export a non-integer civil status is returned as "-1". The stored value is left as it
        ''' was.
        ''' </summary>
        Public Property Zivilstand(Optional pForExort As Boolean = False) As String
            Set(value As String)
                _zivilstand = value
            End Set
            Get
                If pForExort Then
                    If Not Check.IsInteger(_zivilstand) Then
                        Return "-1"
                    End If
                End If
                Return _zivilstand
            End Get
        End Property

        ''' <summary>
        ''' On export an empty ID counts as Swiss through IstSchweizer, so "CHE" is stored in the
        ''' field and returned. Later reads and NationalitätName then see "CHE".
        ''' </summary>
        Public Property Nationalität(Optional pForExort As Boolean = False) As String
            Set(value As String)
                _nationalitätID = value
            End Set
            Get
                If pForExort Then
                    If _nationalitätID.Length = 0 Then
                        If IstSchweizer Then
                            _nationalitätID = "CHE"
                        Else
                            If _wohnhaftInSchweizSeit = 1.ToString Then
                                _nationalitätID = "CHE"
                            ElseIf _wohnhaftInSchweizSeit.Length = 0 Then
                            End If
                        End If
                    End If
                End If
                Return _nationalitätID
            End Get
        End Property

        ''' <summary>
        ''' Falls back to "Schweiz" only when no designation was loaded and the ID is exactly "CHE"
        ''' in upper case.
        ''' </summary>
        Public ReadOnly Property NationalitätName As String
            Get
                If _nationalitätBEZ.Length = 0 And _nationalitätID = "CHE" Then
                    Return "Schweiz"
                End If
                Return _nationalitätBEZ
            End Get
        End Property

        Public Property Aufenthaltsstatus As String
            Set(value As String)
                _aufenthaltsstatus = value
            End Set
            Get
                ' Each read clears the status when the person counts as Swiss, including when the
                ' nationality is empty.
                If IstSchweizer Then _aufenthaltsstatus = ""
                Return _aufenthaltsstatus
            End Get
        End Property


        ''' <summary>
        ''' On export a non-Swiss person's value is replaced by "9999" in the field itself, so it
        ''' also changes later reads.
        ''' </summary>
        Public Property BürgerGemeindeID(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _bürgerortGemeindeID = value
            End Set
            Get
                If pForExport Then
                    If Not IstSchweizer Then
                        _bürgerortGemeindeID = CStr("9999")
                    End If
                End If
                Return _bürgerortGemeindeID
            End Get
        End Property

        Public Property WohnhaftInGemeinde2Jahre As Boolean
            Set(value As Boolean)
                _wohnhaftInGemeinde2Jahre = value
            End Set
            Get
                Return _wohnhaftInGemeinde2Jahre
            End Get
        End Property

        Public Property WohnhaftInGemeindeSeit As String
            Set(value As String)
                _wohnhaftInGemeindeSeit = value
            End Set
            Get
                Return _wohnhaftInGemeindeSeit
            End Get
        End Property

        ''' <summary>
        ''' Gives "1" when the two-year flag is set or no valid date is stored. Otherwise it gives
        ''' the four-digit year of IN_GEMEINDE_SEIT.
        ''' </summary>
        Public ReadOnly Property WohnhaftInGemeindeSeitJahr As String
            Get
                Dim ret As String = "1"
                If Not _wohnhaftInGemeinde2Jahre Then
                    If Check.IsDate(_wohnhaftInGemeindeSeit) Then
                        ret = CType(_wohnhaftInGemeindeSeit, Date).ToString("yyyy")
                    End If
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Gives the day and month as "dd.MM", or "" under the same conditions where the year
        ''' property gives "1".
        ''' </summary>
        Public ReadOnly Property WohnhaftInGemeindeSeitTagMonat As String
            Get
                Dim ret As String = ""
                If Not _wohnhaftInGemeinde2Jahre Then
                    If Check.IsDate(_wohnhaftInGemeindeSeit) Then
                        ret = CType(_wohnhaftInGemeindeSeit, Date).ToString("dd.MM")
                    End If
                End If
                Return ret
            End Get
        End Property

        Public Property ZuzugInGemeindeAusGemeinde As String
            Set(value As String)
                _zuzugInGemeindeAusGemeinde = value
            End Set
            Get
                ' Once the two-year flag is set, each read clears the origin municipality in the
                ' field.
                If _wohnhaftInGemeinde2Jahre Then _zuzugInGemeindeAusGemeinde = ""
                Return _zuzugInGemeindeAusGemeinde
            End Get
        End Property

        ''' <summary>
        ''' Gives "" when the two-year flag is set. Otherwise it gives "9999" when a country code is
        ''' present, or the municipality id when it is not.
        ''' </summary>
        Public ReadOnly Property ZuzugInGemeindeAusGemeindeCd As String
            Get
                Dim rc As String = ""
                If Not _wohnhaftInGemeinde2Jahre Then
                    If Me.ZuzugInGemeindeAusLandCd.Length = 0 Then
                        rc = _zuzugInGemeindeAusGemeinde
                    Else
                        rc = CStr("9999")
                    End If
                End If
                Return rc
            End Get
        End Property

        Public Property ZuzugInGemeindeAusLandCd As String
            Set(value As String)
                _zuzugInGemeindeAusLandID = value
            End Set
            Get
                Return _zuzugInGemeindeAusLandID
            End Get
        End Property

        Public ReadOnly Property ZuzugInGemeindeAusLandName As String
            Get
                Return _zuzugInGemeindeAusLandBEZ
            End Get
        End Property

        Public Property WohnhaftImKanton2Jahre As Boolean
            Set(value As Boolean)
                _wohnhaftImKanton2Jahre = value
            End Set
            Get
                Return _wohnhaftImKanton2Jahre
            End Get
        End Property

        Public Property WohnhaftImKantonSeit As String
            Set(value As String)
                _wohnhaftImKantonSeit = value
            End Set
            Get
                Return _wohnhaftImKantonSeit
            End Get
        End Property

        Public ReadOnly Property WohnhaftImKantonSeitJahr As String
            Get
                Dim ret As String = "1"
                If Not _wohnhaftImKanton2Jahre Then
                    If Check.IsDate(_wohnhaftImKantonSeit) Then
                        ret = CType(_wohnhaftImKantonSeit, Date).ToString("yyyy")
                    End If
                End If
                Return ret
            End Get
        End Property

        Public ReadOnly Property WohnhaftImKantonSeitTagMonat As String
            Get
                Dim ret As String = ""
                If Not _wohnhaftImKanton2Jahre Then
                    If Check.IsDate(_wohnhaftImKantonSeit) Then
                        ret = CType(_wohnhaftImKantonSeit, Date).ToString("dd.MM")
                    End If
                End If
                Return ret
            End Get
        End Property

        Public Property ZuzugInKantonAusKantonOrLand As String
            Set(value As String)
                _zuzugInKantonAusKantonOrLand = value
            End Set
            Get
                ' Upper-cases the stored code on return without changing the field, and gives ""
                ' when the two-year flag is set.
                If Not _wohnhaftImKanton2Jahre Then
                    Return _zuzugInKantonAusKantonOrLand.ToUpper
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Property WohnhaftInSchweizSeit As String
            Set(value As String)
                _wohnhaftInSchweizSeit = value
            End Set
            Get
                Return _wohnhaftInSchweizSeit
            End Get
        End Property

        ''' <summary>
        ''' Liefert das Jahr, als die antragstellende Person in die Schweiz zugezogen ist.
        ''' </summary>
        ''' <param name="jahrZuzug">Parameter mit Pflichtangabe, das Jahr, als sich die antragstellende Person bei uns angemeldet hat.</param>
        ''' <returns>Das Jahr, als die antragstellende Person in die Schweiz zugezogen ist.</returns>
        Public ReadOnly Property WohnhaftInSchweizSeitJahr(Optional jahrZuzug As Integer = -1) As Integer
            Get
                Dim s As String = ""
                Dim jahrvon As Integer
                Dim gebJahr As Integer

                If _wohnhaftInSchweizSeit.Length = 4 Then
                    s = _wohnhaftInSchweizSeit
                ElseIf Check.IsDate(_wohnhaftInSchweizSeit) Then
                    s = CType(_wohnhaftInSchweizSeit, Date).Year.ToString
                End If
                ' s.Length is used as a Boolean, so any non-zero length counts as True.
                If s.Length Then Return CType(s, Integer)

                'Die Option prüfen da nicht bereits die Datenbank ein Geburtsjahr vorschlägt.
                If (jahrZuzug = -1) Or (jahrZuzug = 0) Then
                    If _hasGeburtsdatum Then
                        Return _geburtsDatum.Year
                    End If
                    Return 1
                End If

                jahrvon = jahrZuzug
                If _hasGeburtsdatum Then
                    gebJahr = _geburtsDatum.Year
                    If gebJahr > jahrZuzug Then
                        jahrvon = gebJahr
                    End If
                End If

                Return jahrvon
            End Get
        End Property

        Public Property Erwerbssituation(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _erwerbsSituation = value
            End Set
            Get
                If pForExport Then
                    ' On export "0" and "-1" are stored as "". IstErwerbstätig then yields False
                    ' for them, which the dependent export getters rely on.
                    If _erwerbsSituation = CStr("0") Or _erwerbsSituation = CStr("-1") Then
                        _erwerbsSituation = ""
                    End If
                End If
                Return _erwerbsSituation
            End Get
        End Property

        ''' <summary>
        ''' Arbeitszeit in Stunden pro Woche bei erwerbstätigen Personen, 
        ''' bei arbeitslosem Personen Frage unter Beschäftigungsgrad
        ''' </summary>
        Public Property ArbeitszeitProWoche As Single
            Set(value As Single)
                _arbeitszeitProWoche = value
            End Set
            Get
                Return _arbeitszeitProWoche
            End Get
        End Property

        Public ReadOnly Property ArbeitszeitProWocheText As String
            Get
                ' Work hours are shown only for employed codes; otherwise "" is returned even if
                ' hours are stored.
                If Not Person.IstErwerbstätig(_erwerbsSituation) Then Return ""
                Return _arbeitszeitProWoche.ToString
            End Get
        End Property

        Public Property ArbeitszeitUnregelmässig As Boolean
            Set(value As Boolean)
                _arbeitszeitUnregelmässig = value
            End Set
            Get
                Return _arbeitszeitUnregelmässig
            End Get
        End Property

        Public ReadOnly Property ArbeitszeitUnregelmässigCd As String
            Get
                Dim s As String = ""
                If Not Person.IstErwerbstätig(_erwerbsSituation) Then Return s
                ' "1" means irregular and "2" regular, for employed persons; others get "". Save
                ' encodes the same flag as "1" or "0".
                If _arbeitszeitUnregelmässig Then s = CStr("1") Else s = CStr("2")
                Return s
            End Get
        End Property

        Public Property Beschäftigungsgrad(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _beschäftigungsGrad = value
            End Set
            Get
                If pForExport Then
                    ' The clearing is stored. Because TeilzeitGrund checks this field, reading
                    ' this export value first also blanks the part-time reason of a non-employed
                    ' person.
                    If Not Person.IstErwerbstätig(_erwerbsSituation) Then
                        _beschäftigungsGrad = ""
                    End If
                End If
                Return _beschäftigungsGrad
            End Get
        End Property

        Public Property TeilzeitGrund(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _teilzeitGrund = value
            End Set
            Get
                If pForExport Then
                    ' The check uses the stored Beschäftigungsgrad, so the result depends on
                    ' whether Beschäftigungsgrad(True) was read before.
                    If Not Person.IstTeilzeitbeschäftigt(_beschäftigungsGrad) Then
                        _teilzeitGrund = ""
                    End If
                End If
                Return _teilzeitGrund
            End Get
        End Property

        Public Property Stempelbeginn(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _stempelBeginn = value
            End Set
            Get
                If pForExport Then
                    If Not Person.IstAufArbeitssuche(_erwerbsSituation) Then
                        _stempelBeginn = ""
                    End If
                End If
                Return _stempelBeginn
            End Get
        End Property

        Public Property Ausgesteuert(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _ausgesteuert = value
            End Set
            Get
                ' On export a person not looking for work has the value cleared in the field. An
                ' empty value is then returned as "2" without being stored.
                If pForExport Then
                    If Not Person.IstAufArbeitssuche(_erwerbsSituation) Then
                        _ausgesteuert = ""
                    End If
                    If _ausgesteuert.Length = 0 Then
                        Return CType(2, String)
                    Else
                        Return _ausgesteuert
                    End If
                End If
                Return _ausgesteuert
            End Get
        End Property

        Public Property AusgesteuertAbDatum(Optional pForExport As Boolean = False) As String
            Set(value As String)
                _ausgesteuertAb = value
            End Set
            Get
                ' For job seekers the date is kept only when Ausgesteuert is "1"; for others it is
                ' left as it is. On export a parseable date is returned as "MM.yyyy" and anything
                ' else as "".
                If pForExport Then
                    If Person.IstAufArbeitssuche(_erwerbsSituation) Then
                        If _ausgesteuert <> CStr("1") Then _ausgesteuertAb = ""                 'ausgesteuert = ja
                    End If
                    If _ausgesteuertAb.Length Then
                        If Check.IsDate(_ausgesteuertAb) Then
                            Return Convert.ToDateTime(_ausgesteuertAb).ToString("MM.yyyy")
                        End If
                    End If
                    Return ""
                End If
                Return _ausgesteuertAb
            End Get
        End Property

        Public Property BerufErlernt As String
            Set(value As String)
                _berufErlernt = value
            End Set
            Get
                Return _berufErlernt
            End Get
        End Property

        Public ReadOnly Property BerufErlerntExportCd As String
            Get
                ' An empty value is replaced by "0" in the field itself. This also makes
                ' BerufErlernt return "0" afterwards.
                If _berufErlernt.Length = 0 Then _berufErlernt = CStr("0")
                Return _berufErlernt
            End Get
        End Property

        Public Property BerufAktuell As String
            Set(value As String)
                _berufAktuell = value
            End Set
            Get
                Return _berufAktuell
            End Get
        End Property

        Public ReadOnly Property BerufAktuellExportCd As String
            Get
                ' The stored "0" then makes BrancheAlphaCode return "" on later reads.
                If _berufAktuell.Length = 0 Then _berufAktuell = CStr("0")
                Return _berufAktuell
            End Get
        End Property

        Public Property BrancheID As String
            Set(value As String)
                _brancheId = value
            End Set
            Get
                Return _brancheId
            End Get
        End Property

        Public Property BrancheAlphaCode As String
            Set(value As String)
                _brancheAlphaCode2008 = value
            End Set
            Get
                ' The code is cleared in the field when the current occupation is an integer of 0
                ' or less. An empty occupation is not an integer and leaves it in place.
                If Check.IsInteger(_berufAktuell) Then
                    If CInt(_berufAktuell) <= 0 Then
                        _brancheAlphaCode2008 = ""
                    End If
                End If
                Return _brancheAlphaCode2008
            End Get
        End Property

        Public Property ArbeitslosIn3Jahren As String
            Set(value As String)
                _arbeitslosIn3Jahren = value
            End Set
            Get
                Return _arbeitslosIn3Jahren
            End Get
        End Property

        Public Property Ausbildung(Optional forExport As Boolean = False) As String
            Set(value As String)
                _ausbildung = value
            End Set
            Get
                ' On export "" and "-1" become "8" in the returned value only. The field is not
                ' changed.
                If forExport Then
                    If _ausbildung.Length = 0 Or _ausbildung = CType(-1, String) Then
                        Return CType(8, String)
                    Else
                        Return _ausbildung
                    End If
                End If
                Return _ausbildung
            End Get
        End Property

        Public Property AusbildungVorAbschlussAbgebrochen As Boolean
            Set(value As Boolean)
                _ausbildungVorAbschlussAbgebrochen = value
            End Set
            Get
                Return _ausbildungVorAbschlussAbgebrochen
            End Get
        End Property

        Public Property AusbildungAbgebrochen As String
            Set(value As String)
                _ausbildungAbgebrochen = value
            End Set
            Get
                Return _ausbildungAbgebrochen
            End Get
        End Property

        Public Property Verwandtschaftsgrad As String
            Set(value As String)
                _verwandtschaftsGrad = value
            End Set
            Get
                Return _verwandtschaftsGrad
            End Get
        End Property

        Public Property SeperateUnterstützung As Boolean
            Set(value As Boolean)
                _seperateUnterstützung = value
            End Set
            Get
                Return _seperateUnterstützung
            End Get
        End Property

        Public ReadOnly Property SeperateUnterstützungCd As String
            Get
                ' Export coding is "1" for separate support and "2" otherwise. Save stores the
                ' same flag as "1" or "0".
                If _seperateUnterstützung Then Return CType("1", String)
                Return CType("2", String)
            End Get
        End Property

        Public Property InvalititätsGrad As String
            Set(value As String)
                _invalititätsGrad = value
            End Set
            Get
                Return _invalititätsGrad
            End Get
        End Property

        Public Property HilfslosigkeitsGrad As String
            Set(value As String)
                _hilfslosigkeitsGrad = value
            End Set
            Get
                Return _hilfslosigkeitsGrad
            End Get
        End Property

        Public ReadOnly Property MutiertAm As String
            Get
                Return _mutiertAm
            End Get
        End Property

        Public ReadOnly Property MutiertDurch As String
            Get
                Return _mutiertDurch
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The row must contain every column CollectData reads, as produced by Items.Read; a
        ''' missing column makes the DataRow indexer throw.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)
            MyBase.New()
            CollectData(dr)
        End Sub

        Private Sub CollectData(ByVal dr As DataRow)
            Dim collected As Allgemein.CollectGeburtsDatumResult
            Dim parts() As String
            _dossierID = Check.IsVar(dr("ID"))
            _dossierNr = Check.IsVar(dr("DOSSIERNR"))
            _versionNr = Check.IsVar(dr("VERSION"))
            _dossierJahr = Check.IsVar(dr("JAHR"))
            _fallBereichID = Check.IsVar(dr("BEREICH"))
            _fallID = Check.IsVar(dr("FALLID"))
            _fallZNR = Check.IsVar(dr("ZNR"))
            _personID = Check.IsVar(dr("ADRESSID"))
            _personTYP = Check.IsVar(dr("PERSON_TYP"))

            ' A non-integer PERSON_NR leaves the number at 0.
            If Check.IsInteger(dr("PERSON_NR")) Then _personNR = CType(dr("PERSON_NR"), Integer)
            _nachname = Check.IsVar(dr("NACHNAME"))
            _vorname = Check.IsVar(dr("RUFNAME"))
            ' Without a surname the combined Adresse.BEZ1 text is used as the display name;
            ' otherwise first name and surname are joined.
            If _nachname.Length = 0 Then
                _personName = Check.IsVar(dr("VorUndNachname"))
            Else
                _personName = _vorname & " " & _nachname
            End If
            _versichertenNr = Check.IsVar(dr("VERSICHERTENNR"))

            ' ResolveStrasse must return at least two parts: the street name and the house number.
            parts = gecko.Lib.Karteien.Adresse.ResolveStrasse(Check.IsVar(dr("STRASSE")))
            _adrStrasseName = parts(0)
            _adrStrasseNr = parts(1)
            _adrPLZ = Check.IsVar(dr("PLZ"))
            _adrOrt = Check.IsVar(dr("ORT"))

            collected = Allgemein.CollectGeburtsdatum(Check.IsVar(dr("GEBDATUM")))
            _hasGeburtsdatum = collected.HasGeburtsdatum
            If _hasGeburtsdatum Then _geburtsDatum = collected.Geburtsdatum

            _geschlecht = Check.IsVar(dr("GESCHLECHT"))
            _zivilstand = Check.IsVar(dr("ZIVILSTAND"))
            _nationalitätID = Check.IsVar(dr("NATION"))
            _nationalitätBEZ = Check.IsVar(dr("NATION_BEZ"))
            _aufenthaltsstatus = Check.IsVar(dr("AUFENTHALTSSTATUS"))
            _bürgerortGemeindeID = Check.IsVar(dr("BUERGER_GEMEINDE_ID"))
            _wohnhaftInSchweizSeit = Check.IsVar(dr("IN_CH_SEIT"))
            ' The municipality flag is set when IN_GEMEINDE is "1" or when the arrival date is at
            ' least two years before today. For example, an arrival two years and one day ago sets
            ' it even without the "1". Nothing here sets it back to False.
            If Check.IsVar(dr("IN_GEMEINDE")) = "1" Then _wohnhaftInGemeinde2Jahre = True

            _wohnhaftInGemeindeSeit = Check.IsVar(dr("IN_GEMEINDE_SEIT"))
            If Check.IsDate(_wohnhaftInGemeindeSeit) Then
                If CType(_wohnhaftInGemeindeSeit, Date).AddYears(2) <= Date.Today Then _wohnhaftInGemeinde2Jahre = True
            End If
            _zuzugInGemeindeAusGemeinde = Check.IsVar(dr("ZUZUG_GEM_GEMEINDE_ID"))
            _zuzugInGemeindeAusLandID = Check.IsVar(dr("ZUZUG_GEM_GEMEINDE_LAND"))
            _zuzugInGemeindeAusLandBEZ = Check.IsVar(dr("GEMEINDE_LAND_BEZ"))
            If Check.IsVar(dr("IM_KANTON")) = "1" Then _wohnhaftImKanton2Jahre = True
            _wohnhaftImKantonSeit = Check.IsVar(dr("IM_KANTON_SEIT"))
            ' Applies the same two-year rule to the canton.
            If Check.IsDate(_wohnhaftImKantonSeit) Then
                If CType(_wohnhaftImKantonSeit, Date).AddYears(2) <= Date.Today Then _wohnhaftImKanton2Jahre = True
            End If
            _zuzugInKantonAusKantonOrLand = Check.IsVar(dr("ZUZUG_KANT_KANTON"))

            _erwerbsSituation = Check.IsVar(dr("ERWERBSSITUATION"))
            ' Non-integer codes become "0" so that IstErwerbstätig and the export getters see a
            ' number.
            If Not Check.IsInteger(_erwerbsSituation) Then _erwerbsSituation = CStr("0")
            If Check.IsSingle(dr("ARBEITSZEIT")) Then _arbeitszeitProWoche = CType(dr("ARBEITSZEIT"), Single)

            If Check.IsVar(dr("ARBEIT_UNREGELMAESSIG")) = CStr("1") Then _arbeitszeitUnregelmässig = True
            _beschäftigungsGrad = Check.IsVar(dr("BESCHAEFTIGUNGSGRAD"))
            _teilzeitGrund = Check.IsVar(dr("TEILZEITGRUND"))
            _stempelBeginn = Check.IsVar(dr("STEMPELBEGINN"))
            _ausgesteuert = Check.IsVar(dr("AUSGESTEUERT"))
            _ausgesteuertAb = Check.IsVar(dr("AUSGESTEUERT_AB"))

            _berufErlernt = Check.IsVar(dr("BERUF_ERLERNT"))
            _berufAktuell = Check.IsVar(dr("BERUF_AKTUELL"))
            _brancheId = Check.IsVar(dr("BRANCHE"))
            _brancheAlphaCode2008 = Check.IsVar(dr("BRANCHE_ALPHACODE2008"))
            _arbeitslosIn3Jahren = Check.IsVar(dr("ARBEITSLOS3J"))
            _ausbildung = Check.IsVar(dr("AUSBILDUNG"))

            If Check.IsVar(dr("AUSBILD_ABG")) = CStr("1") Then _ausbildungVorAbschlussAbgebrochen = True
            _ausbildungAbgebrochen = Check.IsVar(dr("AUSBILD_ABGEBR"))

            _verwandtschaftsGrad = Check.IsVar(dr("VERWANDTSCHAFTSGRAD"))
            If Check.IsVar(dr("B_SEPERATE_UNTERSTUETZUNG")) = CStr("1") Then _seperateUnterstützung = True

            _invalititätsGrad = Check.IsVar(dr("INVALIDITAETSGRAD"))
            _hilfslosigkeitsGrad = Check.IsVar(dr("HILFLOSIGKEITSGRAD"))

            _mutiertAm = Check.IsVar(dr("MDATUM"))
            _mutiertDurch = Check.IsVar(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Validates the dossier ID, number, version, address and type, returning a message for the
        ''' first one that is empty. It then updates the row keyed by ID and ADRESSID if it exists,
        ''' or inserts it, and returns the Db text, which is "" on success. Only the 23 listed
        ''' columns are written; benefit amounts, disability grades and address data are left as
        ''' they are.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            Dim ret As String
            Dim sKey() As String
            Dim sValue() As String

            If _dossierID.Length = 0 Then Return "DOSSIER ID nicht definiert"
            If _dossierNr.Length = 0 Then Return "DOSSIERNR nicht definiert"
            If _versionNr.Length = 0 Then Return "VERSION nicht definiert"

            If _personID.Length = 0 Then Return "ADRESSID nicht definiert"
            If _personTYP.Length = 0 Then Return "PERSON_TYP nicht definiert"

            ReDim sKey(1)
            sKey(0) = DefTbl.ID
            sKey(1) = DefTbl.ADRESSID
            ReDim sValue(1)
            sValue(0) = _dossierID
            sValue(1) = _personID

            ' nCol is the upper bound, so the arrays have 23 slots (0 to 22). Adding a column
            ' means raising it and filling both arrays at the same index.
            Dim nCol As Integer = CType(22, Integer)

            Dim colName() As String = New String(nCol) {}
            Dim colValue() As String = New String(nCol) {}
            colName(0) = DefTbl.ID
            colName(1) = DefTbl.DOSSIERNR
            colName(2) = DefTbl.VERSION
            colName(3) = DefTbl.ADRESSID
            colName(4) = DefTbl.PERSON_TYP
            colName(5) = DefTbl.PERSON_NR

            colName(6) = "ERWERBSSITUATION"
            colName(7) = "ARBEITSZEIT"
            colName(8) = "ARBEIT_UNREGELMAESSIG"
            colName(9) = "BESCHAEFTIGUNGSGRAD"
            colName(10) = "TEILZEITGRUND"
            colName(11) = "STEMPELBEGINN"
            colName(12) = "AUSGESTEUERT"
            colName(13) = "AUSGESTEUERT_AB"

            colName(14) = "BERUF_ERLERNT"
            colName(15) = "BERUF_AKTUELL"

            colName(16) = "BRANCHE"
            colName(17) = "ARBEITSLOS3J"
            colName(18) = "AUSBILDUNG"
            colName(19) = "AUSBILD_ABG"
            colName(20) = "AUSBILD_ABGEBR"
            colName(21) = "VERWANDTSCHAFTSGRAD"
            colName(22) = DefTbl.B_SEPERATE_UNTERSTUETZUNG

            colValue(0) = _dossierID
            colValue(1) = _dossierNr
            colValue(2) = _versionNr
            colValue(3) = _personID
            colValue(4) = _personTYP
            colValue(5) = _personNR.ToString()
            colValue(6) = _erwerbsSituation
            colValue(7) = _arbeitszeitProWoche.ToString
            ' Booleans are stored as "1" or "0". This is the same value CollectData tests with =
            ' "1" when reading.
            colValue(8) = CStr("0")
            If _arbeitszeitUnregelmässig = True Then
                colValue(8) = CStr("1")
            End If
            colValue(9) = _beschäftigungsGrad
            colValue(10) = _teilzeitGrund
            colValue(11) = _stempelBeginn
            colValue(12) = _ausgesteuert
            colValue(13) = _ausgesteuertAb

            colValue(14) = _berufErlernt
            colValue(15) = _berufAktuell
            colValue(16) = _brancheId
            colValue(17) = _arbeitslosIn3Jahren
            colValue(18) = _ausbildung
            colValue(19) = CStr("0")
            If _ausbildungVorAbschlussAbgebrochen = True Then colValue(19) = CStr("1")              'True
            colValue(20) = _ausbildungAbgebrochen

            colValue(21) = _verwandtschaftsGrad
            colValue(22) = CStr("0")
            If _seperateUnterstützung = True Then colValue(22) = CStr("1")                          'True

            ret = ""
            ' Whether a row exists decides between update and insert, so the ID and ADRESSID pair
            ' acts as the row's identity.
            If Db.RecIsAdded(cTableName, sKey, sValue, connectString, Nothing) Then
                ret = Db.RecEdit(cTableName, colName, colValue, sKey, sValue, benutzerID, connectString, False)
            Else
                ret = Db.RecAdd(cTableName, colName, colValue, benutzerID, connectString, False)
            End If

            Return ret
        End Function

    End Class


    ''' <summary>
    ''' Loads persons into a typed list through a single joined query.
    ''' </summary>
    Public Class Items

        Private _Items As ItemsCollection

        Public Sub New()
            MyBase.New()
            _Items = New ItemsCollection
        End Sub

        ''' <summary>
        ''' Appends to List without clearing it, so a second call adds the rows again. The filter
        ''' and sort text are inserted as given and can refer to the aliases sh_Personen,
        ''' sh_Dossier, Adresse, sh_v_branche, L2 and L3. An empty filter loads every person.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, connectString As String)
            Dim sql As String
            Dim dt As DataTable
            sql = "SELECT sh_Personen.*"
            sql &= ", sh_Dossier.BEREICH, sh_Dossier.FALLID, sh_Dossier.ZNR, sh_Dossier.JAHR"

            sql &= ", sh_v_branche.ALPHA_CODE AS BRANCHE_ALPHACODE2008"

            sql &= ", Adresse.VERSICHERTENNR"
            sql &= ", Adresse.GEBDATUM"
            sql &= ", Adresse.ZIVILSTAND"
            sql &= ", Adresse.NATION"                           'v_land.ALPHA_CODE
            sql &= ", Adresse.AUFENTHALTSSTATUS"
            sql &= ", Adresse.IN_CH_SEIT"
            sql &= ", Adresse.GESCHLECHT"
            sql &= ", Adresse.STRASSE"
            sql &= ", Adresse.PLZ"
            sql &= ", Adresse.ORT"
            sql &= ", Adresse.NACHNAME"
            sql &= ", Adresse.RUFNAME"
            sql &= ", Adresse.BEZ1 AS VorUndNachname"

            sql &= ", Adresse.IN_GEMEINDE"
            sql &= ", Adresse.BUERGER_GEMEINDE_ID"              'v_gemeinde.GEM_NR
            sql &= ", Adresse.IN_GEMEINDE_SEIT"
            sql &= ", Adresse.ZUZUG_GEM_GEMEINDE_ID"            'v_gemeinde.GEM_NR
            sql &= ", Adresse.ZUZUG_GEM_GEMEINDE_LAND"          'v_land.ALPHA_CODE"

            sql &= ", Adresse.IM_KANTON"
            sql &= ", Adresse.IM_KANTON_SEIT"
            sql &= ", Adresse.ZUZUG_KANT_KANTON"                'v_kant.KANTON

            sql += ", L2.BEZ AS NATION_BEZ"
            sql += ", L3.BEZ AS GEMEINDE_LAND_BEZ"

            ' The inner joins leave out persons whose dossier or Adresse row is missing. The
            ' branch and both country joins are left joins, so missing codes give empty
            ' designations instead of dropping the person.
            sql &= " FROM ((((sh_Personen"
            sql &= " INNER JOIN sh_Dossier ON (sh_Personen.ID=sh_Dossier.ID))"
            sql &= " INNER JOIN Adresse ON (sh_Personen.ADRESSID=Adresse.ID))"

            sql &= " LEFT JOIN sh_v_branche ON (sh_Personen.BRANCHE=sh_v_branche.ID))"

            sql &= " LEFT JOIN v_land"
            sql &= " AS L2 ON (Adresse.NATION=L2.ALPHA_CODE))"

            sql &= " LEFT JOIN v_land"
            sql &= " AS L3 ON (Adresse.ZUZUG_GEM_GEMEINDE_LAND=L3.ALPHA_CODE)"

            If filterExpression.Length <> 0 Then
                sql &= " WHERE " & filterExpression
            End If
            If sortExpression.Length <> 0 Then
                sql &= " ORDER BY " & sortExpression
            Else
                ' Without a sort expression, persons are ordered by type, then running number,
                ' then surname.
                sql &= " ORDER BY sh_Personen.PERSON_TYP, sh_Personen.PERSON_NR, Adresse.NACHNAME"
            End If

            dt = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                Dim personItem As Item
                For Each row As DataRow In dt.Rows
                    personItem = New Item(row)
                    Me.List.Add(personItem)
                Next
            End If
        End Sub

        Public Property List() As ItemsCollection
            Get
                Return _Items
            End Get
            Set(value As ItemsCollection)
                _Items = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase: the indexer casts the stored object to Item, and Add is
    ''' limited to this assembly.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return CType(List(index), Item)
            End Get
            Set(value As Item)
                List(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function

    End Class

    ''' <summary>
    ''' Column names of sh_Personen used by Save. The private Dummy field meets the rule that a
    ''' structure needs at least one instance variable.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String

        Public Const ID = CType("ID", String)
        Public Const DOSSIERNR = CType("DOSSIERNR", String)
        Public Const VERSION = "VERSION"
        Public Const ADRESSID As String = "ADRESSID"
        Public Const PERSON_NR As String = "PERSON_NR"
        Public Const PERSON_TYP As String = "PERSON_TYP"

        Public Const ZVR_PLZ_ID As String = "ZVR_PLZ_ID"
        Public Const UST_PLZ_ID As String = "UST_PLZ_ID"
        Public Const AUF_PLZ_ID As String = "AUF_PLZ_ID"
        Public Const DAT_ERSTE_ZAHLUNG As String = "DAT_ERSTE_ZAHLUNG"
        Public Const BETRAG_ZUGESPROCHEN As String = "BETRAG_ZUGESPROCHEN"
        Public Const DAT_LETZTE_ZAHLUNG As String = "DAT_LETZTE_ZAHLUNG"

        Public Const BEZUG_STICHTAG As String = "BEZUG_STICHTAG"
        Public Const BETRAG_TOT_AUSZAHLUNGEN As String = "BETRAG_TOT_AUSZAHLUNGEN"

        Public Const B_SEPERATE_UNTERSTUETZUNG As String = "B_SEPERATE_UNTERSTUETZUNG"
        Public Const INVALIDITAETSGRAD As String = "INVALIDITAETSGRAD"
        Public Const HILFLOSIGKEITSGRAD As String = "HILFLOSIGKEITSGRAD"
        Public Const BETRAG_MIETANTEIL As String = "BETRAG_MIETANTEIL"
    End Structure


End Class
End Namespace
