Imports gecko.[lib].Data
Imports gecko.[lib].Runtime

Namespace Sozialhilfe

    Public Class Dossier

#Region " Konstanten "

        Private Const cTableName As String = "sh_Dossier"

        Public Const DefVersionAnfang As String = "0"

        'weil ALBV nicht erfasst wird. THIS VALUE IS CONVERTED DURING EXPORT
        '-> siehe Item.Beendigungsgrund
        Public Const BeendigungsGrund_Kontaktabbruch As String = "24"

        'Beendigungsgrund unbekannt (nur AUSSERKANTONALE & ALBV)
        Public Const BeendigungsGrund_Unbekannt As String = "25"
#End Region

#Region " DossierID "

        ''' <summary>
        ''' Returns the IDs of every sh_Dossier row of one Fall (Bereich, FallID, ZNR), newest JAHR
        ''' first. Rows with LC 'J' are included. When nothing matches, the result is a one-element
        ''' array holding an empty string rather than an empty array. Callers such as Wiederaufnahme
        ''' and Reaktivieren therefore test the length of element 0 or skip empty entries instead of
        ''' checking the array length.
        ''' </summary>
        Public Shared ReadOnly Property DossierID(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal connectString As String) As String()
            Get
                Dim SqlStr As String = ""
                Dim If1 As ArrayList
                ' This single empty entry is what callers receive when there is no match or when
                ' the data call hands back Nothing.
                Dim InfoArr As String() = {""}
                Dim i As Integer

                SqlStr = "SELECT ID"
                SqlStr &= " FROM sh_Dossier"
                SqlStr &= " WHERE BEREICH='" & pFallBereichID & "'"
                SqlStr &= " AND FALLID='" & pFallID & "'"
                SqlStr &= " AND ZNR='" & pFallZNR & "'"
                ' Descending year order puts the most recent dossier at index 0. Wiederaufnahme
                ' relies on this to choose the dossier it copies from.
                SqlStr &= " ORDER BY JAHR Desc"

                If1 = Db.LoadDataArray(SqlStr, connectString)

                If Not (If1 Is Nothing) Then
                    If If1.Count <> 0 Then
                        ' The array is resized to exactly the number of returned values, replacing
                        ' the placeholder. For example, three rows give indices 0 to 2.
                        ReDim InfoArr(If1.Count - 1)
                        For i = 0 To If1.Count - 1
                            InfoArr(i) = Check.IsVar(If1.Item(i))
                        Next
                    End If
                End If
                Return InfoArr
            End Get
        End Property

        ''' <summary>
        ''' Looks up one dossier ID of a Fall, ignoring rows whose LC is 'J'. When pJahr is not
        ''' empty, the lookup is limited to that year. With several matches the newest year wins,
        ''' because only item 0 of the descending list is taken. With no match the result is an
        ''' empty string.
        ''' </summary>
        Public Shared ReadOnly Property DossierID_Stichtag(ByVal pFallBereichID As String,
                                                           ByVal pFallID As String,
                                                           ByVal pFallZNR As String,
                                                           ByVal pJahr As String,
                                                           ByVal connectString As String) As String
            Get
                Dim SqlStr As String = ""
                Dim If1 As ArrayList
                Dim InfoStr As String = ""

                SqlStr = "SELECT ID"
                SqlStr &= " FROM sh_Dossier"
                SqlStr &= " WHERE BEREICH='" & pFallBereichID & "'"
                SqlStr &= " AND FALLID='" & pFallID & "'"
                SqlStr &= " AND ZNR='" & pFallZNR & "'"

                ' An empty pJahr drops the year condition, so the call then returns the latest
                ' live dossier of the Fall instead of the one for a given year.
                If pJahr.Length <> 0 Then SqlStr &= " AND JAHR='" & pJahr & "'"
                ' Rows whose LC is 'J' are excluded. Kopieren and Klassieren write LC 'N' on every
                ' row they create, so their copies pass this filter.
                SqlStr &= " AND LC<>'J'"

                SqlStr &= " ORDER BY JAHR Desc"

                If1 = Db.LoadDataArray(SqlStr, connectString)

                If Not (If1 Is Nothing) Then
                    If If1.Count <> 0 Then InfoStr = Check.IsVar(If1.Item(0))
                End If

                Return InfoStr
            End Get
        End Property

        ''' <summary>
        ''' Returns {ID, VERSION} of the earliest-year dossier of a Fall, ignoring rows with LC 'J'.
        ''' Both entries stay empty when no row is found. When pExcludeVersionAZ is set, rows with
        ''' VERSION 0 are left out before the earliest one is taken.
        ''' </summary>
        Public Shared ReadOnly Property DossierID_StichtagFirst(ByVal pFallBereichID As String,
                                                                ByVal pFallID As String,
                                                                ByVal pFallZNR As String,
                                                                ByVal pExcludeVersionAZ As Boolean,
                                                                ByVal connectString As String) As String()
            Get
                Dim MySql As String = ""
                Dim MyData As DataRow
                Dim InfoArr As String() = {"", ""} ' ID dossier, Version
                Dim DossierID As String = ""
                Dim Version As String = ""

                MySql = "SELECT ID, VERSION"
                MySql &= " FROM sh_Dossier"
                MySql &= " WHERE BEREICH='" & pFallBereichID & "'"
                MySql &= " AND FALLID='" & pFallID & "'"
                MySql &= " AND ZNR='" & pFallZNR & "'"
                ' VERSION is compared unquoted, as a number, just as Klassieren and Kopieren write
                ' it unquoted.
                If pExcludeVersionAZ Then MySql &= " AND VERSION<>0"
                MySql &= " AND LC<>'J'"
                ' Ascending order puts the oldest year first, the opposite of DossierID and
                ' DossierID_Stichtag.
                MySql &= " ORDER BY JAHR Asc"

                MyData = Db.GetDataRow(MySql, connectString, Db.ConnectionType.Missing)

                ' A Nothing row leaves both array entries empty, so callers tell found from not
                ' found by the length of InfoArr(0).
                If Not (MyData Is Nothing) Then
                    DossierID = Check.IsVar(MyData("ID"))
                    Version = Check.IsVar(MyData("VERSION"))
                    InfoArr(0) = DossierID
                    InfoArr(1) = Version
                End If

                Return InfoArr
            End Get
        End Property

#End Region

#Region " Checks "

        ''' <summary>
        ''' Decides from the latest payment date whether the dossier is due for closing. The flag is
        ''' set only when Buchhaltung.LetzteZahlungAm yields a valid date more than 180 days before
        ''' today. Any exception is swallowed and the result keeps whatever had been set up to that
        ''' point, so a failing lookup reads as no need to close.
        ''' </summary>
        Public Shared Function CheckAbschluss(ByVal pDossierID As String, ByVal areaID As String, ByVal connectString As String) As CheckAbschlussResult
            Dim MyResult As New CheckAbschlussResult

            'init result
            MyResult.SollteAbgeschlossenWerden = False
            MyResult.LetzteZahlungAm = ""

            Dim LetzteZahlung As String

            Try
                LetzteZahlung = Buchhaltung.LetzteZahlungAm(pDossierID, areaID, connectString)
                ' A non-date answer, such as empty text, leaves LetzteZahlungAm empty and the flag
                ' False.
                If Check.IsDate(LetzteZahlung) Then
                    MyResult.LetzteZahlungAm = LetzteZahlung
                    Dim FeldDat As Date = CType(LetzteZahlung, Date)
                    'Check1: Dossier sollte in Vergangenheit abgeschlossen werden
                    If FeldDat < Today Then
                        ' Whole days are counted. A payment 181 days ago gives DiffTage 181 and
                        ' sets the flag; a payment exactly 180 days ago does not.
                        Dim DiffTage As Integer = Today.Subtract(FeldDat).Days
                        'Check2: > 180 Tage
                        If DiffTage > 180 Then MyResult.SollteAbgeschlossenWerden = True
                    End If
                End If

            Catch ex As Exception
            End Try
            Return MyResult

        End Function

        ''' <summary>
        ''' Reports a dossier as closed when the joined Pendenz row of its Fall carries a non-empty
        ''' DATUM2. This is the same column Reaktivieren overwrites and Items.Read exposes as
        ''' DatumAbschluss. Unknown IDs, rows with LC 'J' and an empty DATUM2 all yield False.
        ''' </summary>
        Public Shared ReadOnly Property IstAbgeschlossen(ByVal pDossierID As String, ByVal connectString As String) As Boolean
            Get
                Dim SqlStr As String
                Dim If1 As ArrayList
                Dim AbschlussDatum As String
                Dim InfoBool As Boolean = False

                SqlStr = ""
                SqlStr = "SELECT Pendenz.DATUM2"
                SqlStr &= " FROM sh_Dossier,Pendenz"
                ' The join links the dossier to its Fall record. Pendenz.ID holds the FallID, not
                ' the dossier ID, and Bereich and ZNR must match as well.
                SqlStr &= " WHERE (sh_Dossier.BEREICH=Pendenz.BEREICH) And (sh_Dossier.FALLID=Pendenz.ID) And (sh_Dossier.ZNR=Pendenz.ZNR)"
                SqlStr &= " AND sh_Dossier.ID='" & pDossierID & "'"
                SqlStr &= " AND sh_Dossier.LC<>'J'"

                If1 = Db.LoadDataArray(SqlStr, connectString)

                If Not (If1 Is Nothing) Then
                    If If1.Count <> 0 Then
                        AbschlussDatum = Check.IsVar(If1.Item(0))
                        ' Only the first returned value is checked. Any non-empty text counts,
                        ' without validating it as a date.
                        If AbschlussDatum.Length <> 0 Then InfoBool = True
                    End If
                End If
                Return InfoBool
            End Get
        End Property

        ''' <summary>
        ''' Tells whether a live dossier with the given DossierNr already exists for a year.
        ''' Vortragen calls it before Klassieren, so a dossier is carried into a given year at most
        ''' once.
        ''' </summary>
        Public Shared ReadOnly Property HatStichtag(ByVal pDossierNr As String, ByVal pJahr As String, ByVal connectString As String) As Boolean
            Get
                Dim SqlStr As String
                Dim If1 As ArrayList
                Dim InfoBool As Boolean = False

                SqlStr = ""
                SqlStr = "SELECT LC"
                SqlStr &= " FROM sh_Dossier"
                ' DOSSIERNR is compared unquoted, as a number, so pDossierNr must be numeric text
                ' for the statement to be complete.
                SqlStr &= " WHERE DOSSIERNR=" & pDossierNr
                SqlStr &= " AND JAHR='" & pJahr & "'"
                SqlStr &= " AND LC<>'J'"

                If1 = Db.LoadDataArray(SqlStr, connectString)

                If Not (If1 Is Nothing) Then
                    If If1.Count <> 0 Then InfoBool = True
                End If
                Return InfoBool
            End Get
        End Property

#End Region

#Region " Updates "

        ''' <summary>
        ''' Writes the SKOS 2005 flag of one dossier as '1' or '0'. Item.CollectData treats only '0'
        ''' as false, so any other stored value reads as true. The returned text from the execute
        ''' call is treated by Add as an error when it is not empty.
        ''' </summary>
        Public Shared Function UpdateCodeBudgetSkos(ByVal pDossierID As String, ByVal pIsSkos2005 As Boolean, ByVal connectString As String) As String
            Dim MySql As String
            Dim MyCd As String = "0"
            If pIsSkos2005 Then MyCd = "1"

            MySql = "UPDATE sh_Dossier"
            MySql &= " SET B_BER_SKOS_2005='" & MyCd & "'"
            MySql &= " WHERE ID='" & pDossierID & "'"
            Return Db.DbsExecuteNoneQuery(MySql, connectString)
        End Function

        ''' <summary>
        ''' Stores pDatum unchanged as DDATEXP text, without a date check. Kopieren and Klassieren
        ''' set the same column to '-' on every copy they create.
        ''' </summary>
        Public Shared Function UpdateExportDatum(ByVal pDossierID As String, ByVal pDatum As String, ByVal connectString As String) As String
            Dim MySQL As String = ""
            Dim MyError As String

            MySQL = "UPDATE sh_Dossier"
            MySQL &= " SET DDATEXP='" & pDatum & "'"
            MySQL &= " WHERE ID='" & pDossierID & "'"

            MyError = Db.DbsExecuteNoneQuery(MySQL, connectString)

            Return MyError
        End Function

#End Region

#Region " Vortragen "

        ''' <summary>
        ''' Carries dossiers of the previous year into pFolgeJahr. It loads all dossiers whose JAHR
        ''' and VERSION equal pFolgeJahr minus one and whose Fall status is N or J, optionally for
        ''' one Gemeinde. For each dossier it decides whether a follow-up is needed and creates it
        ''' with Klassieren under a new ID. It stops at the first failure and returns that message
        ''' and its detail; an empty string means every needed copy succeeded.
        ''' </summary>
        Public Shared Function Vortragen(ByVal pFolgeJahr As String, ByVal pGemeindeID As String, ByVal areaID As String, ByVal connectString As String) As String

            Dim req As String = ""
            Dim Items As Items
            Dim Item As Item
            Dim Arr() As String
            Dim MustDossierNeu As Boolean
            Dim AbgeschlossenMonat As Integer
            Dim RetValue As String = ""
            Dim Version As String

            ' pFolgeJahr must be an integer year; for example "2030" gives Version "2029".
            ' Non-numeric input makes CInt throw, and nothing in this method catches it.
            Version = CStr(CInt(pFolgeJahr) - 1)

            ' Items.Read appends this filter after its own WHERE clause. Columns must therefore be
            ' qualified with sh_Dossier or Pendenz, as in the joined query there.
            req = "sh_Dossier.JAHR='" & Version.ToString & "'"
            ' Both N and J Fälle are scanned. Abschliessen writes 'J' and Reaktivieren writes 'N',
            ' so open and closed Fälle are both considered, and the date rules below decide.
            req &= " AND Pendenz.STATUS IN ('N','J')"

            ' Einschränkung auf Gemeinde
            If pGemeindeID.Length <> 0 Then req &= " AND sh_Dossier.GEMEINDE_ID=" & pGemeindeID

            ' nur Versionen
            req &= " AND sh_Dossier.VERSION=" & Version

            ' Dossiers laden
            Items = New Items
            ' Items.Read creates one Item per joined row. A dossier without an AP row in
            ' sh_Personen, or without its Adresse or Pendenz row, is not loaded and therefore not
            ' carried forward.
            Items.Read(req, "", connectString)

            If Not (Items Is Nothing) Then
                If Items.List.Count <> 0 Then

                    For Each Item In Items.List
                        ' The default is to carry the dossier forward; the two branches below only
                        ' remove cases.
                        MustDossierNeu = True
                        ' An empty DatumAbschluss means the Pendenz DATUM2 of the Fall is empty,
                        ' that is, the Fall has no closing date.
                        If Item.DatumAbschluss.Length() = 0 Then
                            ' Fall ist a) nicht abgeschlossen und
                            If Item.FallBereich = "WSH" Then
                                ' Open WSH dossiers with Leistungsart 3 or 4 are not carried
                                ' forward; Leistungsart labels these as one-off payments with and
                                ' without budget. Every other open dossier is carried forward.
                                If Item.Leistungsart = "3" Or Item.Leistungsart = "4" Then MustDossierNeu = False
                            End If
                        Else
                            ' Fall ist b) abgeschlossen und
                            MustDossierNeu = False
                            ' A closed Fall is carried forward only if it closed in the first half
                            ' of pFolgeJahr. For example, a closing in month 4 of pFolgeJahr gives
                            ' a new dossier, while month 9, or any date in an earlier year, gives
                            ' none. DatumAbschluss must convert to Date here, otherwise CType
                            ' throws.
                            If CType(Item.DatumAbschluss, Date).Year = CInt(pFolgeJahr) Then
                                AbgeschlossenMonat = CType(Item.DatumAbschluss, Date).Month
                                If AbgeschlossenMonat >= 1 And AbgeschlossenMonat <= 6 Then MustDossierNeu = True
                            End If
                        End If

                        ' Dossier Neu anlegen
                        If MustDossierNeu Then
                            ' Dossiers that already have a live row for pFolgeJahr under the same
                            ' DossierNr are skipped, so repeated runs create no duplicates. This
                            ' works because Klassieren keeps the DOSSIERNR of the source.
                            If Not HatStichtag(Item.DossierNr, pFolgeJahr, connectString) Then
                                ' One new ID per copy. Klassieren writes it into all five tables,
                                ' so the new dossier's rows stay linked by that value.
                                Dim DossierID_Neu As String = Db.GetNewID
                                Arr = Klassieren(Item.DossierID, DossierID_Neu, pFolgeJahr, "SYSTEM", connectString)
                                If Arr(0).Length <> 0 Then
                                    ' Message and detail are concatenated without a separator, and
                                    ' Exit For leaves the remaining dossiers unprocessed.
                                    RetValue = Arr(0) & Arr(1) : Exit For
                                End If
                            End If
                        End If
                    Next

                End If
            End If

            Return RetValue

        End Function

#End Region

#Region " Klassierung abschliessen "

        ' Dossier in der Sozialhilfe abschliessen und im gleichen Jahr ein neues Dossier erstellen
        '
        ' (Diese Funktion wird nur aus der Sozialhilfe aufgerufen!
        ' Es wird davon ausgegangen, dass das letzte LK-Dossier (Fall-ZNR) vorher bereits abgeschlossen wurde.
        Public Shared Function AbschliessenUndVortragen(ByVal pFallBereichID As String,
                                                         ByVal pFallID As String,
                                                         ByVal pFallZNR As String,
                                                         ByVal pDossierID As String,
                                                         ByVal pLetzteZahlungAm As String,
                                                         ByVal pBeendigungsgrund As String,
                                                         ByVal pUserLogin As String,
                                                         ByVal connectString As String) As AbschliessenResult

            ' Closes the current dossier with a closing date six months after the last payment,
            ' then copies it into a new ZNR of the same Fall. The steps run in order: obtain a new
            ' dossier ID and number, split the Fall with Registerkontrolle.Geschäft.Teilen to get
            ' the new ZNR, call Abschliessen, then call Kopieren. Any failure returns at once with
            ' ErrMessage set. Earlier steps are not undone, so a Kopieren failure leaves the old
            ' dossier closed and the new ZNR without a dossier.
            Dim MyResult As New AbschliessenResult

            ' All four result strings start empty. Callers test ErrMessage.Length, and FallZNR_Neu
            ' and DossierID_Neu are filled only after full success.
            MyResult.ErrMessage = ""
            MyResult.ErrMessageMore = ""
            MyResult.FallZNR_Neu = ""
            MyResult.DossierID_Neu = ""

            Dim ReqZNR As Registerkontrolle.Geschäft.TeilenResult
            Dim Arr() As String
            Dim DossierID_Neu As String
            Dim DossierNr_Neu As String = ""
            Dim datumAbschluss As String
            Dim LetzteZahlungAm As String
            Dim FallNeu As String = ""

            DossierID_Neu = Db.GetNewID
            ' An empty DOSSIERNR result stops the method before anything is written. The new
            ' dossier ID above is drawn without table arguments.
            DossierNr_Neu = Db.GetNewID(cTableName, "DOSSIERNR", connectString, 6)

            If DossierNr_Neu.Length = 0 Then
                MyResult.ErrMessage = "Neue Dossier-Nr. konnte nicht korrekt ermittelt werden."
                Return MyResult
            End If

            ' Teilen runs before the closing, so a failure to obtain the new ZNR leaves the
            ' dossier untouched.
            ReqZNR = Registerkontrolle.Geschäft.Teilen(pFallBereichID, pFallID, pUserLogin, connectString)

            If ReqZNR.ErrMsg.Length <> 0 Then
                MyResult.ErrMessage = ReqZNR.ErrMsg
                Return MyResult
            End If

            FallNeu = ReqZNR.NewZNR
            ' pLetzteZahlungAm must convert to Date, because the closing date is derived from it
            ' with AddMonths(6). AddMonths clamps to the end of the month, so a last payment on
            ' the 31st closes on the 30th when the sixth month has only 30 days. The result is
            ' formatted dd.MM.yyyy and also supplies the version year of the copy.
            LetzteZahlungAm = pLetzteZahlungAm

            'Abschlussdatum = letzte Zahlung + 6 Monate
            datumAbschluss = CType(pLetzteZahlungAm, Date).AddMonths(6).ToString("dd.MM.yyyy")

            ' SH-Dossier abschliessen
            Arr = Abschliessen(New Dossier.AbschliessenRequest With {.DossierID = pDossierID,
                                                    .FallBereichID = pFallBereichID,
                                                    .FallID = pFallID,
                                                    .FallZNR = pFallZNR,
                                                    .DatumAbschluss = datumAbschluss,
                                                    .Beendigungsgrund = pBeendigungsgrund,
                                                    .LetzteZahlungAm = LetzteZahlungAm},
                                pUserLogin, connectString)

            ' Abschliessen returns {message, detail}; a non-empty message aborts before the copy
            ' is made.
            If Arr(0).Length <> 0 Then
                MyResult.ErrMessage = Arr(0)
                MyResult.ErrMessageMore = Arr(1)
                Return MyResult
            End If

            ' SH-Dossier kopieren
            Arr = Kopieren(pDossierID, DossierID_Neu, DossierNr_Neu, pFallBereichID, pFallID, "", FallNeu, datumAbschluss,
                           pUserLogin, connectString)

            ' Kopieren receives an empty new FallID, so the copy keeps pFallID and only gets the
            ' ZNR FallNeu. Its year comes from datumAbschluss, so a closing date that falls into
            ' the next year places the copy in that year.
            If Arr(0).Length <> 0 Then
                MyResult.ErrMessage = Arr(0)
                MyResult.ErrMessageMore = Arr(1)
                Return MyResult
            End If

            ' These two fields are filled only after both the closing and the copy succeeded.
            MyResult.FallZNR_Neu = FallNeu
            MyResult.DossierID_Neu = DossierID_Neu

            Return MyResult

        End Function

#End Region

#Region "Wiederaufnahme"

        ' Dossier als wiederaufgenommen erfassen
        ' ( via Projekt Sozialhilfe )
        Public Shared Function Wiederaufnahme(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pCreateNewFallID As Boolean,
                                              ByVal pUserLogin As String, ByVal connectString As String) As WiederaufnahmeResult
            ' Reopens a Fall by copying its newest dossier into a new dossier, in one of two ways.
            ' With pCreateNewFallID, the copy goes under a new FallID, the Geschäft is copied with
            ' Registerkontrolle.Geschäft.Kopieren, and the ZNR stays "00". Otherwise it goes under
            ' a new ZNR of the same Fall from Registerkontrolle.Geschäft.Teilen. The copy uses the
            ' current year and gets ANTRAGSART '2' from Kopieren. Errors end the method with
            ' ErrMessage set, and earlier steps stay in place.
            Dim MyResult As New WiederaufnahmeResult
            MyResult.ErrMessage = ""
            MyResult.ErrMessageMore = ""

            Dim Arr() As String
            Dim DossierID_From As String = ""
            Dim DossierID_To As String
            Dim DossierNr_To As String
            Dim AcaFallID As String
            ' This ZNR is used for the copy when a new FallID is created; the Teilen branch
            ' overwrites it.
            Dim AcaFallZNR As String = "00"
            Dim Header As Registerkontrolle.HeaderItem
            Dim RequestTeilen As Registerkontrolle.Geschäft.TeilenResult
            Dim Arr2() As String = {"", ""}

            'init tmp vars
            AcaFallID = ""

            ' Index 0 is the newest dossier of the Fall, because DossierID sorts by JAHR
            ' descending. An empty first entry means no dossier exists for the Fall.
            Arr = Dossier.DossierID(pFallBereichID, pFallID, pFallZNR, connectString)

            ' Letzte Dossier-Nr. laden
            If Arr(0).Length = 0 Then
                MyResult.ErrMessage = "Zuletzt verwendete Dossier-Nr konnte nicht korrekt ermittelt werden. Aktion abgebrochen."
                Return MyResult
            Else
                DossierID_From = Arr(0)
            End If

            ' The new dossier ID and DOSSIERNR are drawn before any change, so a failure here ends
            ' the method with nothing written.
            DossierID_To = Db.GetNewID
            DossierNr_To = Db.GetNewID(cTableName, "DOSSIERNR", connectString, 6)
            If DossierNr_To.Length = 0 Then
                MyResult.ErrMessage = "Neue Dossier-Nr. konnte nicht korrekt ermittelt werden. Aktion abgebrochen."
                Return MyResult
            End If

            ' Ggf. neue Fall-ID anlegen
            If pCreateNewFallID Then

                Header = New Registerkontrolle.HeaderItem
                ' The Bereich header supplies IDFORMAT for the new FallID; without the header no
                ' FallID is generated and the method stops.
                If Not Header.Open(pFallBereichID, connectString) Then
                    MyResult.ErrMessage = "Neue Geschäfts-Nr. konnte nicht ermittelt werden. Aktion abgebrochen."
                    Return MyResult
                Else
                    ' The new FallID is built with the header's IDFORMAT and then used as the
                    ' target of the Geschäft copy and of the dossier copy.
                    AcaFallID = Db.GetNewFallID("PEKO", connectString, pFallBereichID, Header.IDFORMAT)

                    'init arr2
                    Arr2 = New String() {"", ""}

                    ' Returns {message, detail}; a non-empty message stops the method before any
                    ' dossier row is copied.
                    Arr2 = Registerkontrolle.Geschäft.Kopieren(pFallBereichID, pFallID, pFallZNR, AcaFallID, pUserLogin, connectString)
                    If Arr2(0).Length <> 0 Then
                        MyResult.ErrMessage = Arr2(0)
                        MyResult.ErrMessageMore = Arr2(1)
                        Return MyResult
                    End If
                End If
            Else
                ' Without a new FallID the Fall is split instead. AcaFallID stays empty, which
                ' makes Kopieren keep the old FALLID.
                RequestTeilen = Registerkontrolle.Geschäft.Teilen(pFallBereichID, pFallID, pUserLogin, connectString)
                If RequestTeilen.ErrMsg.Length <> 0 Then
                    MyResult.ErrMessage = RequestTeilen.ErrMsg
                    Return MyResult
                Else
                    AcaFallZNR = RequestTeilen.NewZNR
                End If
            End If

            ' Kopieren uses only the four-digit year of pVersionJahr, and falls back to today's
            ' date when Check.IsDate rejects the text passed here.
            Arr = Kopieren(DossierID_From, DossierID_To, DossierNr_To, pFallBereichID, pFallID, AcaFallID, AcaFallZNR, Today.Year.ToString,
                           pUserLogin, connectString)
            If Arr(0).Length <> 0 Then
                MyResult.ErrMessage = Arr(0)
                MyResult.ErrMessageMore = Arr(1)
                Return MyResult
            End If

            ' Both message fields are still empty at this point, which signals success to the
            ' caller.
            Return MyResult

        End Function

#End Region

#Region " Abschliessen / Reaktivieren (Kontrolle) "

        ''' <summary>
        ''' Closes one dossier. It validates the request and normalises both dates to dd.MM.yyyy. It
        ''' then writes Beendigungsgrund and closing date to sh_Dossier and the last payment date to
        ''' the AP and UE rows of sh_Personen. Next it sets the closing date and status 'J' of the
        ''' Fall through Registerkontrolle.Geschäft, and finally saves a PEKO Termin for the
        ''' header's FOLGE2 step. Returns {message, detail}; the first failing step returns, and the
        ''' steps before it stay written.
        ''' </summary>
        Public Shared Function Abschliessen(ByVal req As AbschliessenRequest,
                                            ByVal pUserLogin As String, ByVal connectString As String) As String()

            'result object
            Dim result() As String = {"", ""}
            Dim sql, bereichid, fallid, fallznr, datumabschluss, lczahlung As String
            Dim MyError As String
            Dim dat As Date
            Dim arr() As String
            Dim ar As Integer

            bereichid = req.FallBereichID
            fallid = req.FallID
            fallznr = req.FallZNR

            datumabschluss = req.DatumAbschluss
            lczahlung = req.LetzteZahlungAm

            ' The three Fall keys and the dossier ID must all be non-empty. One empty value aborts
            ' before any read or write.
            arr = New String() {bereichid, fallid, fallznr, req.DossierID}

            For ar = 0 To arr.Length - 1
                If arr(ar).Length = 0 Then result(0) = "Unbekannter Feldinhalt. Aktion abgebrochen." : Return result
            Next

            ' Datum muss gültig sein
            If Not Check.IsDate(datumabschluss) Then
                ' A closing date that Check.IsDate rejects aborts the method. An invalid
                ' last-payment date, by contrast, is only dropped further down.
                result(0) = "Abschlussdatum nicht korrekt. Aktion abgebrochen." : Return result
            End If

            ' Datum muss im erlaubten Zeitraum sein
            dat = CType(datumabschluss, Date) : ar = dat.Year
            ' The year of the closing date must also pass Check.IsDateYear, so a valid date in a
            ' rejected year still aborts.
            If Not Check.IsDateYear(ar.ToString) Then
                result(0) = "Abschlussdatum nicht korrekt. Aktion abgebrochen." : Return result
            End If

            dat = CType(datumabschluss, Date)
            ' The date is normalised to day.month.four-digit-year text. This exact string is
            ' written to sh_Dossier, passed to UpdateDatum and stored on the Termin.
            datumabschluss = dat.ToString("dd.MM.yyyy")

            ' The last payment date is optional. Invalid text, or a year that Check.IsDateYear
            ' rejects, turns it into an empty string, which skips the sh_Personen update instead
            ' of failing.
            If Not Check.IsDate(lczahlung) Then
                lczahlung = ""
            Else
                dat = CType(lczahlung, Date) : ar = dat.Year
                If Not Check.IsDateYear(ar.ToString) Then
                    lczahlung = ""
                Else
                    dat = CType(lczahlung, Date)
                    lczahlung = dat.ToString("dd.MM.yyyy")
                End If
            End If

            ' Geschäftstyp/FolgeNr laden
            Dim Header As Registerkontrolle.HeaderItem
            Header = New Registerkontrolle.HeaderItem
            ' The header is read before any write, so a missing header aborts without side
            ' effects. Its FOLGE2, FOLGE2_ID and FOLGE2_BEZ values are needed for the Termin at
            ' the end.
            If Not Header.Open(bereichid, connectString) Then
                result(0) = "Header zu Bereich '" & bereichid & "' konnte nicht gelesen werden." : Return result
            End If

            ' ------------------------------------
            ' -- Sozialhilfe
            ' ------------------------------------

            ' Fall abschliessen
            sql = "UPDATE sh_Dossier"
            ' Beendigungsgrund is written exactly as passed, without checking it against
            ' BeendigungsgrundID.
            sql &= " SET BEENDIGUNGSGRUND='" & req.Beendigungsgrund & "'"
            sql &= ", DAT_ABGESCHLOSSEN='" & datumabschluss & "'"
            sql &= " WHERE ID='" & req.DossierID & "'"
            MyError = Db.DbsExecuteNoneQuery(sql, connectString)
            If MyError.Length <> 0 Then
                result(0) = "Beendigungsgrund oder Abschlussdatum in Tabelle sh_Dossier konnte nicht aktualisiert werden."
                result(1) = MyError : Return result
            End If

            ' Datum letzte Zahlung eintragen
            If lczahlung.Length <> 0 Then
                sql = "UPDATE sh_Personen"
                sql &= " SET DAT_LETZTE_ZAHLUNG='" & lczahlung & "'"
                sql &= " WHERE ID='" & req.DossierID & "'"
                ' Both AP and UE rows of the dossier get the same last payment date; other person
                ' types are not touched.
                sql &= " AND PERSON_TYP IN ('AP','UE')"
                MyError = Db.DbsExecuteNoneQuery(sql, connectString)
                If MyError.Length <> 0 Then
                    result(0) = "Datum letzte Zahlung in Tabelle sh_Personen konnte nicht aktualisiert werden."
                    result(1) = MyError : Return result
                End If
            End If

            ' ------------------------------------
            ' -- Kontrolle / Kontroll-Aufgaben
            ' ------------------------------------

            ' Abschlussdatum eintragen (immer)
            MyError = Registerkontrolle.Geschäft.UpdateDatum(bereichid, fallid, fallznr, 2, datumabschluss, connectString)
            ' This runs whether or not a last payment date was given, using the normalised closing
            ' date text.
            If MyError.Length <> 0 Then
                result(0) = "Abschlussdatum für Dossier konnte nicht korrekt aktualisiert werden."
                result(1) = MyError : Return result
            End If

            ' Status J (immer)
            MyError = Registerkontrolle.Geschäft.SetStatus(fallid, fallznr, bereichid, "J", connectString)
            ' 'J' is the value Reaktivieren later replaces with 'N'; Vortragen's filter accepts
            ' both.
            If MyError.Length <> 0 Then
                result(0) = "Status für Dossier konnte nicht korrekt aktualisiert werden."
                result(1) = MyError : Return result
            End If

            ' Builds the control task for the closing step from the header's FOLGE2 number, ID and
            ' label, dated with the closing date. Reaktivieren deletes the PEKO Termin with the
            ' same FOLGE2_ID when it resets the statistics.
            Dim TerminItem As New Aufgaben.Termin.Item("PEKO")
            TerminItem.FALLID = fallid
            TerminItem.ZNR = fallznr
            TerminItem.Bereich = bereichid
            TerminItem.FolgeNr = Header.FOLGE2
            TerminItem.ID = Header.FOLGE2_ID
            TerminItem.Bezeichnung = Header.FOLGE2_BEZ
            TerminItem.Datum = datumabschluss

            MyError = TerminItem.Save(pUserLogin, connectString)
            If MyError.Length <> 0 Then
                result(0) = "Abschlussdatum (Aufgabenkontrolle) konnte nicht korrekt aktualisiert werden."
                result(1) = MyError : Return result
            End If

            Return result

        End Function

        ''' <summary>
        ''' Reopens a closed Fall. It validates the keys and loads the Bereich header. With
        ''' pResetAbschlussStatistik it first clears the closing reason and date of every dossier of
        ''' the Fall, the last payment of their AP and UE persons, and Pendenz DATUM2. It then
        ''' always sets status 'N', and with the reset it also deletes the PEKO Termin of FOLGE2
        ''' afterwards. Returns the first error text, or an empty string.
        ''' </summary>
        Public Shared Function Reaktivieren(ByVal pFallID As String,
                                            ByVal pFallZNR As String,
                                            ByVal pFallBereichID As String,
                                            ByVal pResetAbschlussStatistik As Boolean,
                                            ByVal connectString As String) As String
            Dim Arr() As String
            Dim i As Integer

            ' Check Übergabewerte
            Arr = New String() {pFallID, pFallZNR, pFallBereichID}
            ' Each of the three keys must be non-empty; the first empty one aborts.
            For i = 0 To Arr.Length - 1
                If Arr(i).Length = 0 Then
                    Return "Unbekannter Feldinhalt. Aktion abgebrochen."
                End If
            Next

            ' ------------------------------------
            ' -- Kontrolle / Bereich laden
            ' ------------------------------------

            Dim Bereich As Registerkontrolle.HeaderItem
            ' The header is loaded even when no reset is requested, and a missing header aborts in
            ' every case. Its FOLGE2_ID is used only by the Termin delete at the end.
            Bereich = New Registerkontrolle.HeaderItem

            ' Geschäftsdaten ermitteln
            If Not Bereich.Open(pFallBereichID, connectString) Then
                Return "Header zu Bereich '" & pFallBereichID & "' konnte nicht gelesen werden."
            End If

            Dim MySql As String = ""
            Dim DosIDsArray() As String
            Dim MyError As String = ""

            ' ------------------------------------
            ' -- Sozialhilfe
            ' ------------------------------------

            ' Falls Statistik-Infos wie Abschlussdaten, letzte Zahlung etc.
            ' aus früherem Abschluss bestehen, diese löschen
            If pResetAbschlussStatistik Then

                ' Reset der Kennzahlen im Dossier
                MySql = "UPDATE sh_Dossier"
                ' '-' is written as the cleared value, the same marker Kopieren writes on new
                ' copies, rather than an empty string.
                MySql &= " SET BEENDIGUNGSGRUND='-'"
                MySql &= ", DAT_ABGESCHLOSSEN='-'"
                ' Unlike Abschliessen, which updates one dossier ID, this statement updates every
                ' dossier row of the Fall across all years.
                MySql &= " WHERE BEREICH='" & pFallBereichID & "'"
                MySql &= " And FALLID='" & pFallID & "'"
                MySql &= " And ZNR='" & pFallZNR & "'"
                MyError = Db.DbsExecuteNoneQuery(MySql, connectString)
                If MyError.Length <> 0 Then Return MyError

                ' Collects all dossier IDs of the Fall, including LC 'J' rows. The placeholder
                ' empty entry returned when nothing matches is skipped by the length check below.
                DosIDsArray = Dossier.DossierID(pFallBereichID, pFallID, pFallZNR, connectString)

                ' Reset allenfalls bereits wieder erfasste letzte Zahlung
                For i = 0 To DosIDsArray.Length - 1
                    If DosIDsArray(i).Length <> 0 Then
                        MySql = "UPDATE sh_Personen"
                        MySql &= " SET DAT_LETZTE_ZAHLUNG='-'"
                        MySql &= " WHERE ID='" & DosIDsArray(i) & "'"
                        MySql &= " AND PERSON_TYP IN ('AP','UE')"
                        MyError = Db.DbsExecuteNoneQuery(MySql, connectString)
                        If MyError.Length <> 0 Then Return MyError
                    End If
                Next

                ' ------------------------------------
                ' -- Kontrolle / Kontroll-Aufgaben
                ' ------------------------------------

                ' Reset Abschlussdatum im Dossier
                MySql = "UPDATE Pendenz"
                ' Writes '-' into the Fall's DATUM2, the column from which IstAbgeschlossen and
                ' Items.Read take the closing date.
                MySql &= " SET DATUM2='-'"
                MySql &= " WHERE BEREICH='" & pFallBereichID & "'"
                MySql &= " And ID='" & pFallID & "'"
                MySql &= " And ZNR='" & pFallZNR & "'"
                MyError = Db.DbsExecuteNoneQuery(MySql, connectString)
                If MyError.Length <> 0 Then Return MyError

            End If

            ' Status 'N'
            MyError = Registerkontrolle.Geschäft.SetStatus(pFallID, pFallZNR, pFallBereichID, "N", connectString)

            ' Status 'N' is set in both modes. Errors in the reset part return before the status
            ' changes.
            If MyError.Length <> 0 Then Return MyError

            ' Reset allenfalls bereits erledigte Kontroll-Aufgabe auf 'offen'
            If pResetAbschlussStatistik Then
                ' Runs only with the reset and after the status change, so a failure here leaves
                ' status 'N' already set.
                MyError = Aufgaben.Termin.Delete("PEKO", pFallID, pFallZNR, pFallBereichID, Bereich.FOLGE2_ID, connectString)
                If MyError.Length <> 0 Then Return MyError
            End If

            Return ""

        End Function

#End Region

#Region " Kopieren / Klassieren "

        ' Übernahme via Projekt Sozialhilfe
        Private Shared Function Kopieren(ByVal pDossierID_From As String, ByVal pDossierID_To As String, ByVal pDossierNr_New As String,
                                         ByVal pFallBereichID As String, ByVal pFallID As String,
                                         ByVal pFallID_New As String,
                                         ByVal pFallZNR_New As String, ByVal pVersionJahr As String,
                                         ByVal benutzerID As String, ByVal connectString As String) As String()

            ' Copies one dossier to a new ID across five tables through the scratch table
            ' TEMPFILE. For each table it selects the source rows into TEMPFILE, rewrites keys and
            ' bookkeeping columns there, inserts the rows back and drops TEMPFILE. Called by
            ' AbschliessenUndVortragen and Wiederaufnahme, it gives the copy a new DOSSIERNR and
            ' ZNR, optionally a new FALLID, and the year of pVersionJahr. Returns {message,
            ' detail}; tables already copied stay when a later one fails.
            Dim InfoArr(1) As String
            Dim MyError As String
            Dim MySql As String
            Dim Tabs() As String
            Dim WorkDate As String
            Dim ti As Integer
            Dim idName As String
            Dim Arr() As String

            InfoArr(0) = ""
            InfoArr(1) = ""

            ' pVersionJahr must be date text; anything else is replaced with today's date. Only
            ' its year is used below, so a closing date in dd.MM.yyyy yields that date's year.
            If Not Check.IsDate(pVersionJahr) Then pVersionJahr = Today.ToString

            ' sh_Dossier is copied first and sh_Massnahme last. All five tables hold the dossier
            ' key in a column named ID, so one value finds the dossier's rows everywhere.
            Tabs = New String() {cTableName, "sh_Personen", "sh_Einkommen", "sh_Bedarf", "sh_Massnahme"}

            ' A leftover TEMPFILE is dropped first, because SELECT INTO creates the table and
            ' fails if it already exists.
            If Db.DbTableExists("TEMPFILE", connectString) Then
                MySql = "DROP TABLE TEMPFILE"
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If
            End If

            For ti = 0 To Tabs.Length - 1

                ' Every table in Tabs uses the column ID for the dossier key, so idName does not
                ' change between tables.
                idName = "ID"

                ' Zieltabelle erstellen
                MySql = "SELECT * INTO TEMPFILE FROM " & Tabs(ti)
                ' Only rows of the source dossier land in TEMPFILE. For sh_Personen this can be
                ' several persons, and all of them are rewritten together.
                Arr = {MySql, " Where ", idName, "='", pDossierID_From, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & Tabs(ti) & " konnte nicht erstellt werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                ' The modification date is taken from today, passed through gFormat.FormatDate
                ' with an empty second argument.
                WorkDate = gFormat.FormatDate(CStr(Today), "")

                ' Neu eintragen
                MySql = "UPDATE TEMPFILE"
                Arr = {MySql, " SET ", idName, "='", pDossierID_To, "'"}
                MySql = String.Concat(Arr)
                ' DOSSIERNR, VERSION, MDATUM, BENUTZER and LC are set on every table, so each of
                ' the five tables must have these columns.
                MySql &= ", DOSSIERNR='" & pDossierNr_New & "'"

                ' Both branches write VERSION as the four-digit year of pVersionJahr, unquoted.
                If pFallBereichID = "WSH" Then
                    MySql &= ", VERSION=" & CType(pVersionJahr, Date).ToString("yyyy")
                Else
                    MySql &= ", VERSION=" & CType(pVersionJahr, Date).ToString("yyyy")
                End If

                MySql &= ", MDATUM='" & WorkDate & "'"
                MySql &= ", BENUTZER='" & benutzerID & "'"
                ' LC 'N' makes the copy pass the LC<>'J' filters used by the lookups in this
                ' class.
                MySql &= ", LC='N'"

                Select Case Tabs(ti)
                    Case cTableName
                        ' The dossier row alone gets a new FALLID when one is given, and always
                        ' gets the new ZNR and a JAHR equal to the version year. Its export,
                        ' closing reason and closing date are reset to '-'. It also gets
                        ' ANTRAGSART '2' (AntragsartCd.Wiederaufnahme) and FRUEHER_UNTERSTUETZT
                        ' '1', which CollectData reads as earlier support.
                        If pFallID_New.Length <> 0 Then MySql &= ", FALLID='" & pFallID_New & "'"
                        MySql &= ", ZNR='" & pFallZNR_New & "'"
                        MySql &= ", JAHR='" & CType(pVersionJahr, Date).ToString("yyyy") & "'"
                        MySql &= ", DDATEXP='-'"
                        MySql &= ", BEENDIGUNGSGRUND='-'"
                        MySql &= ", DAT_ABGESCHLOSSEN='-'"
                        MySql &= ", ANTRAGSART='2'"
                        MySql &= ", FRUEHER_UNTERSTUETZT='1'"
                    Case "sh_Personen"
                        ' Payment dates and amounts start over for every copied person, so the new
                        ' dossier does not carry the previous payments.
                        MySql &= ", DAT_ERSTE_ZAHLUNG='-'"
                        MySql &= ", BETRAG_ZUGESPROCHEN=0"
                        MySql &= ", DAT_LETZTE_ZAHLUNG='-'"
                        MySql &= ", BETRAG_TOT_AUSZAHLUNGEN=0"
                End Select

                ' The UPDATE still selects rows by the source ID, because TEMPFILE holds only
                ' source rows and this same statement changes their ID.
                Arr = {MySql, " WHERE ", idName, "='", pDossierID_From, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteNoneQuery(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & Tabs(ti) & " konnte nicht aktualisiert werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                ' Zieltabelle einlesen
                MySql = "INSERT INTO " & Tabs(ti)
                MySql &= " SELECT * FROM TEMPFILE"
                ' After the update, the TEMPFILE rows carry the target ID, so this filter picks
                ' exactly the rewritten rows.
                Arr = {MySql, " Where ", idName, "='", pDossierID_To, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & Tabs(ti) & " konnte nicht erstellt werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                ' TEMPFILE is dropped per table because the next SELECT INTO recreates it with the
                ' next table's columns.
                MySql = "DROP TABLE TEMPFILE"
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

            Next

            Return InfoArr

        End Function

        Public Shared Function Klassieren(ByVal pDossierID_From As String, ByVal pDossierID_To As String, ByVal pToJahr As String,
                                          ByVal benutzerID As String, ByVal connectString As String) As String()
            ' Copies a dossier to a new ID for year pToJahr and is used by Vortragen to carry
            ' dossiers forward. It uses the same TEMPFILE round trip as Kopieren, but keeps
            ' DOSSIERNR, FALLID, ZNR, closing fields and person payment data. Only ID, MDATUM,
            ' BENUTZER, LC and VERSION change, plus JAHR and DDATEXP on the dossier row. Returns
            ' {message, detail}.
            Dim InfoArr(1) As String
            Dim MyError As String
            Dim MySql As String
            Dim MyArr() As String
            Dim WorkDate As String
            Dim ti As Integer
            Dim idName As String
            Dim Arr() As String

            InfoArr(0) = "" : InfoArr(1) = ""

            If Db.DbTableExists("TEMPFILE", connectString) Then
                MySql = "DROP TABLE TEMPFILE"
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If
            End If

            ' Child tables come before sh_Dossier here, the reverse of Kopieren. A failure midway
            ' leaves child rows under the new ID without a dossier row.
            MyArr = New String() {"sh_Massnahme", "sh_Bedarf", "sh_Einkommen", "sh_Personen", cTableName}

            For ti = 0 To MyArr.Length - 1

                idName = "ID"

                ' Zieltabelle erstellen
                MySql = "SELECT * INTO TEMPFILE FROM " & MyArr(ti)
                Arr = {MySql, " WHERE ", idName, "='", pDossierID_From, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & MyArr(ti) & " konnte nicht erstellt werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                WorkDate = gFormat.FormatDate(CStr(Today), "")

                ' Neu eintragen
                MySql = "UPDATE TEMPFILE"
                Arr = {MySql, " SET ", idName, "='", pDossierID_To, "'"}
                MySql = String.Concat(Arr)
                MySql &= ", MDATUM='" & WorkDate & "'"
                MySql &= ", BENUTZER='" & benutzerID & "'"
                MySql &= ", LC='N'"
                If MyArr(ti) = cTableName Then
                    ' pToJahr goes unquoted into VERSION and quoted into JAHR, so it must be plain
                    ' year digits such as "2030".
                    MySql &= ", VERSION=" & pToJahr
                    MySql &= ", JAHR='" & pToJahr & "'"
                    ' The export date is reset, so the new year's dossier does not inherit the
                    ' source's export date.
                    MySql &= ", DDATEXP='-'"
                Else
                    MySql &= ", VERSION=" & pToJahr
                End If
                Arr = {MySql, " WHERE ", idName, "='", pDossierID_From, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteNoneQuery(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & MyArr(ti) & " konnte nicht aktualisiert werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                ' Zieltabelle einlesen
                MySql = "INSERT INTO " & MyArr(ti)
                MySql &= " SELECT * FROM TEMPFILE"
                Arr = {MySql, " WHERE ", idName, "='", pDossierID_To, "'"}
                MySql = String.Concat(Arr)
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle " & MyArr(ti) & " konnte nicht erstellt werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

                MySql = "DROP TABLE TEMPFILE"
                MyError = Db.DbsExecuteX(MySql, connectString)
                If MyError.Length <> 0 Then
                    InfoArr(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If

            Next

            Return InfoArr

        End Function

#End Region

#Region " Add / Save / Delete"

        Public Shared Function Add(ByVal pDossierJahr As String, ByVal pBereichID As String,
                                   ByVal pFallID As String, ByVal pFallZNR As String, ByVal pAdressIdAntragsteller As String,
                                   ByVal pDossierID As String, ByVal pParams As gecko.Lib.Karteien.Mandant.CurrentParameter,
                                   ByVal userLogin As String, ByVal connectString As String) As String

            ' Creates a dossier with its AP row, attaches the Fall's addresses of types G, K, E
            ' and T as UE persons, and sets the SKOS 2005 flag. An empty pDossierID is replaced by
            ' a new ID. The method returns an empty string both on success and when the
            ' Institutionscode or the new DOSSIERNR is missing, so an empty result does not prove
            ' a dossier was written. Save and SKOS update errors are returned as text.
            If pDossierID.Length = 0 Then pDossierID = Db.GetNewID()

            ' Spezialbuchung 17
            '
            ' Falls übergebene ZVR-Infos Institutionscode und Mandantencode enthalten,
            ' Gemeinde- und Sozialleistungsträger-ID splitten, um in Datenbuchstaben abzulegen.
            Dim myGemeindeIDstring As String = ""
            Dim myMandantCodeString As String = ""
            Dim myArr() As String
            ' The code must have the form Gemeinde/Mandant with exactly one slash. For example
            ' "123/45" gives GemeindeID "123" and SozialleistungsträgerID "45". "123/45/6" splits
            ' into three parts and is rejected, and "/45" leaves the Gemeinde part empty, which
            ' the check below also rejects.
            If pParams.PekoSH_Institutionscode1.Contains("/") Then
                myArr = pParams.PekoSH_Institutionscode1.Split("/"c)
                If myArr.Length = 2 Then
                    myGemeindeIDstring = myArr(0)
                    myMandantCodeString = myArr(1)
                End If
            End If
            ' Spezialbuchung 17: Abbrechen falls Werte nicht korrekt übergeben worden sind
            If myGemeindeIDstring.Length = 0 Or myMandantCodeString.Length = 0 Then
                Return ""
            End If

            Dim Leistungsart As String
            Dim MyError As String

            Dim DossierNr As String

            ' The new DOSSIERNR is requested only after the Institutionscode check has passed. An
            ' empty result ends the method with an empty string.
            DossierNr = Db.GetNewID(cTableName, "DOSSIERNR", connectString, 6)
            If DossierNr.Length = 0 Then
                Return ""
            End If
            ' A year that Check.IsDateYear rejects falls back to the current year. The same text
            ' becomes both VersionNr and DossierJahr.
            If Not Check.IsDateYear(pDossierJahr) Then
                pDossierJahr = Today.Year.ToString
            End If
            ' Leistungsart defaults to '1'. ALBV gets the value of BeendigungsGrund_Unbekannt,
            ' which Leistungsart labels Alimentenbevorschussung, and MBH gets "23", which equals
            ' Leistungsarten.Mutterschaftsbeihilfe.
            Leistungsart = "1"

            If pBereichID = "ALBV" Then
                Leistungsart = Dossier.BeendigungsGrund_Unbekannt
            ElseIf pBereichID = "MBH" Then
                Leistungsart = "23"
            End If

            Dim MyDossier As Dossier.Item
            MyDossier = New Dossier.Item
            MyDossier.DossierID = pDossierID
            MyDossier.DossierNr = DossierNr
            MyDossier.VersionNr = pDossierJahr
            MyDossier.DossierJahr = pDossierJahr

            MyDossier.FallBereich = pBereichID
            MyDossier.FallID = pFallID
            MyDossier.FallZNR = pFallZNR
            MyDossier.GemeindeID = myGemeindeIDstring
            MyDossier.PersonID = pAdressIdAntragsteller
            MyDossier.SozialleistungsträgerID = myMandantCodeString
            MyDossier.Leistungsart = Leistungsart

            ' New dossiers are recorded as AntragsartCd.NeuerFall ('1') without earlier support or
            ' bridging. Kopieren overrides these values on copies.
            MyDossier.AntragsArt = CStr(AntragsartCd.NeuerFall)
            MyDossier.FrühereUnterstützung = False

            MyDossier.Überbrückung = False

            ' Save requires DossierID, DossierNr and PersonID to be non-empty, so an empty
            ' pAdressIdAntragsteller makes Save return its message here.
            MyError = MyDossier.Save(userLogin, connectString)
            If MyError.Length <> 0 Then
                Return MyError
            End If

            ' AP einsetzen
            Dim MySql As String
            Dim arr As String
            Dim aItems As Registerkontrolle.Adressen.Items
            Dim aItem As Registerkontrolle.Adressen.Item
            Dim retArr() As String

            ' The filter targets the Fall's address links in PendenzAdr; the quoted list below
            ' restricts them to the types G, K, E and T.
            MySql = "PendenzAdr.BEREICH='" & pBereichID & "'"
            MySql &= " And PendenzAdr.FALLID='" & pFallID & "'"
            MySql &= " And PendenzAdr.ZNR='" & pFallZNR & "'"
            arr = "('G'"
            arr &= ",'K'"
            arr &= ",'E'"
            arr &= ",'T')"
            MySql &= " And PendenzAdr.TYP In " & arr

            aItems = New Registerkontrolle.Adressen.Items
            aItems.Read1(MySql, "", "", connectString, False)

            If Not (aItems Is Nothing) Then
                For Each aItem In aItems.List
                    ' Each address becomes a UE person of the new dossier with its address group,
                    ' and -1 is passed as the last argument. The loop stops at the first result
                    ' carrying a message; that message is not passed on in Add's return value.
                    retArr = Person.Add(pDossierID, aItem.AdressID, "UE", aItem.AdressGruppe, userLogin, connectString, -1)
                    If retArr(0).Length <> 0 Then Exit For
                Next
            End If

            Dim IsSkos2005 As Boolean = False
            ' Only WSH dossiers get '1'. All others get '0', which CollectData maps to
            ' AnwendungSkosRichtlinien2005 = False.
            If pBereichID = "WSH" Then
                IsSkos2005 = True
            End If

            ' -- Check B_BER_SKOS_2005
            MyError = UpdateCodeBudgetSkos(pDossierID, IsSkos2005, connectString)
            If MyError.Length <> 0 Then
                Return MyError
            End If

            ' Ende
            Return ""

        End Function

#End Region

#Region " Properties "

#Region " Leistungsartenn "

        ''' <summary>
        ''' Builds the Ja/Nein/In Abklärung list from Generell codes 1, 2 and 3. The empty '...'
        ''' entry can be prepended and code 3 left out. These three codes are the only ones that
        ''' EingliederungsmassnahmenIV and KK_PrämienzuschussCd pass through unchanged.
        ''' </summary>
        Public Shared Function LoadGenerell(Optional pIncludeEmptySelection As Boolean = True, Optional pExcludeInAbklärung As Boolean = False) As ArrayList
            Dim MyArrayList As New ArrayList

            If pIncludeEmptySelection Then
                ' The no-choice entry has an empty value and '...' as its label, as in the other
                ' Load lists.
                MyArrayList.Add(New myItems("", "...", ""))
            End If

            MyArrayList.Add(New myItems(CInt(Generell.Ja), "Ja", ""))
            MyArrayList.Add(New myItems(CInt(Generell.Nein), "Nein", ""))

            If Not pExcludeInAbklärung Then
                MyArrayList.Add(New myItems(CInt(Generell.Abklärung), "In Abklärung", ""))
            End If

            Return MyArrayList

        End Function

        ''' <summary>
        ''' Returns the Leistungsart choices for a register group. WSH gets codes 1 to 5. ALBV gets
        ''' one entry with code 25 and MBH one entry with code 23. Every other group gets codes 22,
        ''' 26, 35, 36 and 37. Labels come from the Leistungsart property.
        ''' </summary>
        Public Shared Function LoadLeistungsarten(ByVal pRegisterGruppe As String) As ArrayList
            Dim MyArrayList As New ArrayList
            If pRegisterGruppe = "WSH" Then
                ' Codes are passed as their string constants, so the values in this list are the
                ' texts '1' to '5', labelled through Leistungsart.
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.FallOhneZiel, Leistungsart(Dossier.Leistungsarten.FallOhneZiel), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.FallMitZiel, Leistungsart(Dossier.Leistungsarten.FallMitZiel), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.ZahlungMitBudget, Leistungsart(Dossier.Leistungsarten.ZahlungMitBudget), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.ZahlungOhneBudget, Leistungsart(Dossier.Leistungsarten.ZahlungOhneBudget), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.BevorschussungALV, Leistungsart(Dossier.Leistungsarten.BevorschussungALV), ""))
            ElseIf pRegisterGruppe = "ALBV" Then
                MyArrayList.Add(New myItems(Dossier.BeendigungsGrund_Unbekannt, Leistungsart(Dossier.BeendigungsGrund_Unbekannt), ""))
            ElseIf pRegisterGruppe = "MBH" Then
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.Mutterschaftsbeihilfe, Leistungsart(Dossier.Leistungsarten.Mutterschaftsbeihilfe), ""))
            Else ' ZH
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.UnterhaltFamilieMitKind, Leistungsart(Dossier.Leistungsarten.UnterhaltFamilieMitKind), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.Wohnkostenzuschüsse, Leistungsart(Dossier.Leistungsarten.Wohnkostenzuschüsse), ""))

                MyArrayList.Add(New myItems(Dossier.Leistungsarten.BeihilfeAHV, Leistungsart(Dossier.Leistungsarten.BeihilfeAHV), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.BeihilfeIV, Leistungsart(Dossier.Leistungsarten.BeihilfeIV), ""))
                MyArrayList.Add(New myItems(Dossier.Leistungsarten.BeihilfeTod, Leistungsart(Dossier.Leistungsarten.BeihilfeTod), ""))
            End If
            Return MyArrayList
        End Function

        ''' <summary>
        ''' Maps a Leistungsart code to its display label by string comparison. Codes not listed,
        ''' such as 32 to 34, give an empty string. Labels for the WSH, ALBV and MBH codes begin
        ''' with their number; the others do not.
        ''' </summary>
        Public Shared ReadOnly Property Leistungsart(ByVal pLeistungsartID As String) As String
            Get
                Dim InfoStr As String = ""
                If pLeistungsartID = Dossier.Leistungsarten.FallOhneZiel Then
                    InfoStr = "1: Regulärer Fall ohne Zielvereinbarung"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.FallMitZiel Then
                    InfoStr = "2: Regulärer Fall mit Zielvereinbarung"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.ZahlungMitBudget Then
                    InfoStr = "3: Einmalige Zahlung mit Budget"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.ZahlungOhneBudget Then
                    InfoStr = "4: Einmalige Zahlung ohne Budget"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.BevorschussungALV Then
                    InfoStr = "5: Bevorschussung ALV"
                ElseIf pLeistungsartID = Dossier.BeendigungsGrund_Unbekannt Then
                    InfoStr = "25: Alimentenbevorschussung"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.Mutterschaftsbeihilfe Then
                    InfoStr = "23: Eltern-/Mutterschaftsbeihilfen"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.UnterhaltFamilieMitKind Then
                    InfoStr = "Unterhaltszuschüsse Familie mit Kindern"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.Wohnkostenzuschüsse Then
                    InfoStr = "Wohnkostenzuschüsse"

                ElseIf pLeistungsartID = Dossier.Leistungsarten.BeihilfeAHV Then
                    InfoStr = "kantonale Beihilfen zur Altersrente"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.BeihilfeIV Then
                    InfoStr = "kantonale Beihilfen zur Invalidenrente"
                ElseIf pLeistungsartID = Dossier.Leistungsarten.BeihilfeTod Then
                    InfoStr = "kantonale Beihilfen zur Hinterlassenenrente"
                End If
                Return InfoStr
            End Get
        End Property
#End Region

#Region " Antragsarten "

        ''' <summary>
        ''' Builds the Antragsart choices: the empty entry, NeuerFall and Wiederaufnahme, then
        ''' LaufenderFall only outside the ALBV and MUBE filters, and finally WeissNicht. The
        ''' WeissNicht label is written here because Antragsart returns an empty string for -1.
        ''' </summary>
        Public Shared Function LoadAntragsart(ByVal pFilter As FilterMix) As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            ' Values are added as integers but labelled through their string form, which is the
            ' form Antragsart compares.
            Items.Add(New myItems(CInt(Dossier.AntragsartCd.NeuerFall), Antragsart(CStr(Dossier.AntragsartCd.NeuerFall)), ""))
            Items.Add(New myItems(CInt(Dossier.AntragsartCd.Wiederaufnahme), Antragsart(CStr(Dossier.AntragsartCd.Wiederaufnahme)), ""))
            ' The Then branch is empty; for ALBV and MUBE the LaufenderFall entry is simply not
            ' added.
            If pFilter = Dossier.FilterMix.ALBV Or pFilter = Dossier.FilterMix.MUBE Then
            Else
                Items.Add(New myItems(CInt(Dossier.AntragsartCd.LaufenderFall), Antragsart(CStr(Dossier.AntragsartCd.LaufenderFall)), ""))
            End If
            Items.Add(New myItems(CInt(Dossier.AntragsartCd.WeissNicht), "-1: Weiss nicht", ""))
            Return Items
        End Function

        ''' <summary>
        ''' Returns the label for '1', '2' and '3', the texts CStr produces for AntragsartCd. Any
        ''' other text, including '-1' or a zero-padded '01', yields an empty string.
        ''' </summary>
        Public Shared ReadOnly Property Antragsart(ByVal pAntragsartID As String) As String
            Get
                Dim InfoStr As String = ""
                If pAntragsartID = CStr(Dossier.AntragsartCd.NeuerFall) Then
                    InfoStr = "01: Neuer Fall"
                ElseIf pAntragsartID = CStr(Dossier.AntragsartCd.Wiederaufnahme) Then
                    InfoStr = "02: Wiederaufnahme nach Unterbrechung (mind. 6 Monate ohne Bezug)"
                ElseIf pAntragsartID = CStr(Dossier.AntragsartCd.LaufenderFall) Then
                    InfoStr = "03: Laufender Fall ohne Unterbrechung"
                End If
                Return InfoStr
            End Get
        End Property

#End Region

#Region " Wohnsituation "

        ''' <summary>
        ''' Lists the Wohnstatus choices in enum order. Item.ResetValue uses these same codes to
        ''' decide which housing fields are exported.
        ''' </summary>
        Public Shared Function LoadWohnstatus() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Eigentum), "Eigentumswohnung / Eigenheim", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Mieter), "Mieter/in", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Untermieter), "Untermieter/in", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Pension), "Pension/Hotel", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Stationär), "Stationäre Einrichtung (z.B. Heim, Klinik)", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Begleitet), "Begleitetes Wohnen", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Gratisunterkunft), "Gratisunterkunft", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Fahrende), "Fahrende", ""))
            Items.Add(New myItems(CInt(Wohnstatus.Ohne), "Ohne feste Unterkunft", ""))
            Items.Add(New myItems(CInt(Wohnstatus.WeissNicht), "Weiss nicht", ""))
            Return Items
        End Function

        ''' <summary>
        ''' Lists room-count choices. The values 1 to 14 are half-room steps from 1 room up to '7
        ''' 1/2 und mehr', so value 6 is labelled '3 1/2 Zimmer'. The stored value is the enum
        ''' number, not the room count.
        ''' </summary>
        Public Shared Function LoadWohnungsgrösse() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer1), "1 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer15), "1 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer2), "2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer25), "2 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer3), "3 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer35), "3 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer4), "4 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer45), "4 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer5), "5 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer55), "5 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer6), "6 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer65), "6 1/2 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer7), "7 Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.Zimmer75), "7 1/2 und mehr Zimmer", ""))
            Items.Add(New myItems(CInt(Wohnungsgrösse.WeissNicht), "Weiss nicht", ""))
            Return Items
        End Function

        ''' <summary>
        ''' Lists who provides care. Item.PflegeDurch returns an empty string whatever was chosen
        ''' while the number of care cases is zero or less.
        ''' </summary>
        Public Shared Function LoadPflegeDurch() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(PflegerID.Haushaltsmitglied), "Haushaltsmitglied", ""))
            Items.Add(New myItems(CInt(PflegerID.Organisation), "Organisation/Institution (Gemeinde, Kirche, Hilfswerk)", ""))
            Items.Add(New myItems(CInt(PflegerID.Andere), "Andere", ""))
            Items.Add(New myItems(CInt(PflegerID.WeissNicht), "Weiss nicht", ""))
            Return Items
        End Function


#End Region

#Region " Erwerbssituation "

        ''' <summary>
        ''' ALBV and MUBE get only the four coarse codes 23, 24, 25 and 19. All other filters get
        ''' the detailed codes grouped under three heading entries. The headings carry an empty
        ''' value, the same as '...', so choosing one stores no code. The number shown in a label is
        ''' only text; the stored value is the enum number.
        ''' </summary>
        Public Shared Function LoadErwerbssituation(ByVal pFilter As FilterMix) As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))

            If pFilter = Dossier.FilterMix.ALBV Or pFilter = Dossier.FilterMix.MUBE Then
                Items.Add(New myItems(CInt(ErwerbssituationID.Erwerbstätig), "23: Erwerbstätig", ""))       'ERWERBSTÄTIG (1er-Code)
                Items.Add(New myItems(CInt(ErwerbssituationID.Erwerbslos), "24: Erwerbslos", ""))           'ERWERBSLOS (1er-Code)
                Items.Add(New myItems(CInt(ErwerbssituationID.Nichterwerbstätig), "25: Nichterwerbstätig", "")) 'NICHTERWERBSTÄTIG (1er-Code)
                Items.Add(New myItems(CInt(ErwerbssituationID.Anderes19), "19: Anderes", ""))               'ANDERES (1er-Code)
            Else

                '1er-Blöcke
                Items.Add(New myItems("", "-------- Erwerbstätig --------", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Selbständig), "01: Selbständig", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Angestellt), "02: Angestellt in der eigenen Firma", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.RegelmässigAngestellt), "03: Regelmässig angestellt", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Vertrag), "04: Zeitlich befristeter Vertrag", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Abruf), "05: Arbeit auf Abruf", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Gelegenheitsarbeit), "06: Gelegenheitsarbeit", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Familienmitglied), "07: Mitarbeitendes Familienmitglied", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Lehre), "08: In der Lehre", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.AndererErwerb), "20: Anderes (erwerbstätig)", ""))
                Items.Add(New myItems("", "-------- Erwerbslos --------", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Arbeitsintegrationsprogramm), "09: Arbeitsintegrationsprogramm", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Beschäftigungsprogramm), "10: Beschäftigungsprogramm für Ausgesteuerte", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.StellensucheAngemeldet), "11: Auf Stellensuche, beim Arbeitsamt angemeldet", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.StellensucheNichtAngemeldet), "12: Auf Stellensuche, nicht beim Arbeitsamt angemeldet", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.AndersErwerbslos), "13: Anderes (erwerbslos)", ""))
                Items.Add(New myItems("", "-------- Nichterwerbstätig --------", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Ausbildung), "13: In Ausbildung (ohne Lehrlinge)", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Haushalt), "14: Haushalt, familiäre Gründe", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Rentner), "15: Rentner/in", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.TempArbeitsunfähig), "16: Vorübergehend arbeitsunfähig", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Dauerinvalidität), "17: Dauerinvalidität", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.KeineChance), "18: Keine Chance auf dem Arbeitsmarkt", ""))
                Items.Add(New myItems(CInt(ErwerbssituationID.Anderes22), "22: Anderes (nichterwerbstätig)", ""))
            End If

            ' WeissNicht (-1) closes both variants of the list.
            Items.Add(New myItems(CInt(ErwerbssituationID.WeissNicht), "-1: Weiss nicht", ""))

            Return Items
        End Function

#End Region

#Region " Beschäftigungsgrad "

        ''' <summary>
        ''' ALBV and MUBE replace the two part-time bands 2 (up to 49%) and 3 (50 to 89%) with the
        ''' single code 6 (up to 89%).
        ''' </summary>
        Public Shared Function LoadBeschäftigungsgrad(ByVal pFilter As FilterMix) As ArrayList
            Dim Items As New ArrayList

            Items.Add(New myItems("", "...", ""))
            ' Vollzeit, and the entries after the branch, are offered to every filter.
            Items.Add(New myItems(CInt(BeschäftigungID.Vollzeit), "01: Vollzeit (90%+)", ""))

            If pFilter = Dossier.FilterMix.ALBV Or pFilter = Dossier.FilterMix.MUBE Then
                'Neuer Code 6
                Items.Add(New myItems(CInt(BeschäftigungID.Teilzeit6), "06: Eine Teilzeitstelle (bis 89%)", ""))
            Else
                'Original 
                Items.Add(New myItems(CInt(BeschäftigungID.Teilzeit1), "02: Eine Teilzeitstelle (bis 49%)", ""))
                Items.Add(New myItems(CInt(BeschäftigungID.Teilzeit2), "03: Eine Teilzeitstelle (50-89%)", ""))

            End If

            Items.Add(New myItems(CInt(BeschäftigungID.MehrereTeilzeit), "04: Mehrere Teilzeitstellen", ""))
            Items.Add(New myItems(CInt(BeschäftigungID.VollUndTeilzeit), "05: Vollzeit- und Teilzeitstelle", ""))
            Items.Add(New myItems(CInt(BeschäftigungID.WeissNicht), "-1: Weiss nicht", ""))

            Return Items
        End Function

#End Region

#Region " Teilzeitgrund "

        ''' <summary>
        ''' Lists part-time reasons with codes 1 to 7, plus -1.
        ''' </summary>
        Public Shared Function LoadTeilzeitGrund() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Ausbildung), "In Ausbildung", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Behindert), "Behindert, Unfall", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Krankheit), "Krankheit", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Haushalt), "Haushalt, fämiliäre Gründe", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.KeineVollzeitstelle), "Keine Vollzeitstelle gefunden", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Nebentätigkeit), "Zusätzliche Nebentätigkeit", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.Anderes), "Anderes", ""))
            Items.Add(New myItems(CInt(TeilzeitGrundID.WeissNicht), "Weiss nicht", ""))
            Return Items
        End Function

#End Region

        ''' <summary>
        ''' Lists how often the person was unemployed in three years. Nie has value 0, and
        ''' WeissNicht (-1) is shown as 'Unbekannt'.
        ''' </summary>
        Public Shared Function LoadArbeitslos3Jahre() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(Arbeitslos3J.Nie), "Nie", ""))
            Items.Add(New myItems(CInt(Arbeitslos3J.Einmal), "Einmal", ""))
            Items.Add(New myItems(CInt(Arbeitslos3J.Mehrmals), "Mehrmals", ""))
            Items.Add(New myItems(CInt(Arbeitslos3J.WeissNicht), "Unbekannt", ""))
            Return Items
        End Function

        ''' <summary>
        ''' Lists education levels with codes 1 to 8 and -1; each label repeats its code as two
        ''' digits.
        ''' </summary>
        Public Shared Function LoadAusbildung() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(Ausbildung.Schulbesuch7), "01: Schulbesuch weniger als 7 Jahre", ""))
            Items.Add(New myItems(CInt(Ausbildung.Schule), "02: Obligatorische Schule", ""))
            Items.Add(New myItems(CInt(Ausbildung.Anlehre), "03: Anlehre", ""))
            Items.Add(New myItems(CInt(Ausbildung.Berufslehre), "04: Berufslehre oder Vollzeitberufsschule", ""))
            Items.Add(New myItems(CInt(Ausbildung.Maturität), "05: Maturitätsschule, Berufsmaturität, Diplommittelschule", ""))
            Items.Add(New myItems(CInt(Ausbildung.Fachausbildung), "06: Höhere Fach- und Berufsausbildung", ""))
            Items.Add(New myItems(CInt(Ausbildung.Universität), "07: Universität, Hochschule, Fachhochschule", ""))
            Items.Add(New myItems(CInt(Ausbildung.NichtFeststellbar), "08: Nicht feststellbar", ""))
            Items.Add(New myItems(CInt(Ausbildung.WeissNicht), "-1: Weiss nicht", ""))
            Return Items
        End Function


#Region " IV - Geschichten "

        ''' <summary>
        ''' Lists invalidity degrees. Two band sets appear side by side, codes 1 to 3 and codes 4 to
        ''' 7, followed by WeissNicht.
        ''' </summary>
        Public Shared Function LoadInvalitätsgrad() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.bis49), "bis 49%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.bis66), "bis 66%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.bis100), "bis 100%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.weniger50), "< 50%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.bis59), "50%-59%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.bis69), "60%-69%", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.Mehr70), "70% und mehr", ""))
            Items.Add(New myItems(CInt(InvaliditätsgradID.WeissNicht), "Weiss nicht", ""))
            Return Items
        End Function

        ''' <summary>
        ''' Lists helplessness degrees. Unbekannt is -1, in the same role WeissNicht has in the
        ''' other enums.
        ''' </summary>
        Public Shared Function LoadHilflosigkeitsgrad() As ArrayList
            Dim Items As New ArrayList
            Items.Add(New myItems("", "...", ""))
            Items.Add(New myItems(CInt(HilflosigkeitsgradID.Leicht), "Leicht", ""))
            Items.Add(New myItems(CInt(HilflosigkeitsgradID.Mittel), "Mittel", ""))
            Items.Add(New myItems(CInt(HilflosigkeitsgradID.Schwer), "Schwer", ""))
            Items.Add(New myItems(CInt(HilflosigkeitsgradID.Unbekannt), "Unbekannt", ""))
            Return Items
        End Function

#End Region

#Region " Beendigungsgrund "

        ''' <summary>
        ''' Lists every BeendigungsgrundID member except WeissNicht, in enum order. Code 25 has no
        ''' enum member, so the list goes from 24 (Kontaktabbruch) straight to 26. Passing True
        ''' omits the empty '...' entry.
        ''' </summary>
        Public Shared Function LoadBeendigungsgrund(Optional ByVal pDoNotSetEmptySelection As Boolean = False) As ArrayList
            Dim Items As New ArrayList
            If Not pDoNotSetEmptySelection Then Items.Add(New myItems("", "...", ""))
            ' Values are the BeendigungsgrundID integers. Abschliessen writes whatever text
            ' arrives in req.Beendigungsgrund into BEENDIGUNGSGRUND.
            Items.Add(New myItems(CInt(BeendigungsgrundID.AufnahmeErwerbstätigkeit), "Aufnahme einer Erwerbstätigkeit", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.BeschäftigungsmassnahmeRAV), "Beschäftigungsmassnahme im Rahmen des RAV", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.BeschäftigungsmassnahmeGDE), "Beschäftigungsmassnahme im Rahmen von Gemeinde/Kanton", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Erwerbseinkommen1), "Erhöhtes Erwerbseinkommen durch höheren Beschäftigungsumfang", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Erwerbseinkommen2), "Erhöhtes Erwerbseinkommen durch Stellenwechsel", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Erwerbseinkommen3), "Erhöhtes Erwerbseinkommen von anderen Haushaltsmitgliedern", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungALG), "Existenzsicherung durch Arbeitslosengeld", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungALH), "Existenzsicherung durch Arbeitslosenhilfe", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungIV), "Existenzsicherung durch Invalidenversicherung", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungIVTaggeld), "Existenzsicherung durch IV-Taggelder", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungAlimente), "Existenzsicherung durch Alimente", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungAlimentenbevorschussung), "Existenzsicherung durch Alimentenbevorschussung", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungEltenbeiträge), "Existenzsicherung durch Eltern- und Mutterschaftsbeihilfe", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungAHV), "Existenzsicherung durch AHV", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungAHVZusatz), "Existenzsicherung durch AHV-Zusatzleistungen", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungWitwenrente), "Existenzsicherung durch Witwenrente", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungWaisenrente), "Existenzsicherung durch Waisenrente", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungTaggelder), "Existenzsicherung durch Taggelder anderer Versicherungen", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.ExistenzsicherungAndere), "Existenzsicherung durch andere bedarfsabhängige Sozialleistungen", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Wohnortwechsel), "Wechsel des Wohnortes", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Eheschliessung), "Existenzsicherung durch Eheschliessung", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Ausbildungsabschluss), "Ausbildungsabschluss", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Todesfall), "Todesfall", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Kontaktabbruch), "Kontaktabbruch", ""))
            'Anmerkung: 25: Sozialhilfebezug unbekannt; Erscheint aber in der Liste nicht wegen: Liste HatKanton = False.
            Items.Add(New myItems(CInt(BeendigungsgrundID.DossierAbgabe), "Dossier an regionalen bzw. kommunalen Sozialdienst abgegeben", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Konkubinatspartner), "Existenzsicherung durch Konkubinatspartner oder anderes Haushaltsmitglied", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.WegfallZulagen), "Reduktion oder Wegfall der Zulagen (EFB, MIZ, IZU)", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Lottogewinn), "Existenzsicherung durch Lottogewinn oder Erbschaft", ""))
            Items.Add(New myItems(CInt(BeendigungsgrundID.Strafvollzug), "Strafvollzug", ""))
            Return Items
        End Function

#End Region

#End Region

#Region " Funktionen, Statistik "

        ''' <summary>
        ''' Returns True when any dossier with LC other than 'J' uses the DOSSIERNR, in any year;
        ''' HatStichtag is the variant limited to one year. pDossierNr is inserted unquoted and must
        ''' be numeric text.
        ''' </summary>
        Public Shared Function IsExisting(ByVal pDossierNr As String, ByVal connectString As String) As Boolean

            Dim SqlStr As String
            Dim If1 As ArrayList
            Dim InfoBool As Boolean = False

            SqlStr = "SELECT LC FROM sh_Dossier"
            SqlStr &= " WHERE DOSSIERNR=" & pDossierNr
            SqlStr &= " AND LC<>'J'"

            If1 = Db.LoadDataArray(SqlStr, connectString)

            If Not (If1 Is Nothing) Then
                If If1.Count <> 0 Then InfoBool = True
            End If
            Return InfoBool

        End Function

        ''' <summary>
        ''' Returns one entry per dossier of the Fall, newest year first. Rows with LC 'J' are
        ''' included, and a Nothing table yields an empty list.
        ''' </summary>
        Public Shared Function LoadErhebungsjahre(ByVal pFallBereichID As String,
                                                  ByVal pFallID As String,
                                                  ByVal pFallZNR As String,
                                                  ByVal connectString As String) As ArrayList

            Dim InfoArr As New ArrayList
            Dim SqlStr As String
            Dim If1 As DataTable
            Dim IfRow As DataRow

            SqlStr = "SELECT ID, JAHR FROM sh_Dossier"
            SqlStr &= " WHERE BEREICH='" & pFallBereichID & "'"
            SqlStr &= " And FALLID='" & pFallID & "'"
            SqlStr &= " And ZNR='" & pFallZNR & "'"
            SqlStr &= " ORDER BY JAHR Desc"

            If1 = Db.GetDataTable(SqlStr, connectString, Db.ConnectionType.Missing)

            If Not If1 Is Nothing Then
                For Each IfRow In If1.Rows
                    ' Each entry pairs the dossier ID as its value with the year JAHR as its text.
                    InfoArr.Add(New myItems(Check.IsVar(IfRow("ID")), Check.IsVar(IfRow("JAHR")), ""))
                Next
            End If

            Return InfoArr

        End Function

        ''' <summary>
        ''' Returns the earliest JAHR among the Fall's dossiers, or empty when there are none. Like
        ''' LoadErhebungsjahre, it does not filter on LC.
        ''' </summary>
        Public Shared Function ErstesErhebungsJahr(ByVal pFallBereichID As String,
                                                   ByVal pFallID As String,
                                                   ByVal pFallZNR As String,
                                                   ByVal connectString As String) As String

            Dim InfoStr As String = ""
            Dim SqlStr As String
            Dim If1 As ArrayList

            SqlStr = "SELECT JAHR FROM sh_Dossier"
            SqlStr &= " WHERE BEREICH='" & pFallBereichID & "'"
            SqlStr &= " And FALLID='" & pFallID & "'"
            SqlStr &= " And ZNR='" & pFallZNR & "'"
            SqlStr &= " ORDER BY JAHR Asc"

            If1 = Db.LoadDataArray(SqlStr, connectString)

            If Not (If1 Is Nothing) Then
                If If1.Count <> 0 Then
                    InfoStr = Check.IsVar(If1.Item(0))
                End If
            End If

            Return InfoStr

        End Function

#End Region

#Region " Get "

        ''' <summary>
        ''' Loads the full Item of the newest-year dossier of a Fall through Items.Read. Returns
        ''' Nothing when no joined row exists, for example when the dossier has no AP row.
        ''' </summary>
        Public Shared Function GetItem(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal connectString As String) As Dossier.Item
            Dim req As String = ""
            req = "sh_Dossier.BEREICH='" & pFallBereichID & "'"
            req &= " AND sh_Dossier.FALLID='" & pFallID & "'"
            req &= " AND sh_Dossier.ZNR='" & pFallZNR & "'"
            Dim MySort As String = "sh_Dossier.JAHR Desc"

            Dim Items As New Items
            ' Sorting by JAHR descending makes List(0) the newest dossier.
            Items.Read(req, MySort, connectString)

            Dim Item As Dossier.Item = Nothing
            If Not (Items Is Nothing) Then
                If Items.List.Count <> 0 Then
                    Item = Items.List.Item(0)
                End If
            End If
            Return Item
        End Function

        ''' <summary>
        ''' Loads the Item of one dossier ID through Items.Read, or Nothing when no joined row
        ''' exists.
        ''' </summary>
        Public Shared Function GetItem(ByVal pDossierID As String, ByVal connectString As String) As Dossier.Item
            Dim req As String = ""
            req = "sh_Dossier.ID='" & pDossierID & "'"

            Dim Items As New Items
            Items.Read(req, "", connectString)

            Dim Item As Dossier.Item = Nothing
            If Not (Items Is Nothing) Then
                If Items.List.Count <> 0 Then
                    Item = Items.List.Item(0)
                End If
            End If
            Return Item
        End Function

#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes one dossier from the four child tables and from sh_Dossier, then its FIBU
        ''' bookings through Finanzbuchhaltung.Buchung.DeleteBuchungSH. An empty ID is refused.
        ''' Returns {message, detail}; the first failure stops the run, and tables already processed
        ''' stay that way.
        ''' </summary>
        Public Shared Function Delete(ByVal pDossierID As String, ByVal areaID As String, ByVal connectString As String) As String()

            Dim InfoArr() As String = {"", ""}
            Dim MySql As String
            Dim MyError As String
            Dim Tabs() As String
            Dim ti As Integer

            If pDossierID.Length = 0 Then
                InfoArr(0) = "Schlüsselwerte nicht bekannt."
                Return InfoArr
            End If

            ' sh_Dossier is deleted last, only after all four child tables succeeded.
            Tabs = New String() {"sh_Massnahme", "sh_Einkommen", "sh_Bedarf", "sh_Personen", cTableName}

            For ti = 0 To Tabs.Length - 1
                ' Each table is keyed by the same ID column, so all rows of the dossier, including
                ' every person, go in one statement per table.
                MySql = "DELETE FROM " & Tabs(ti)
                MySql &= " WHERE ID='" & pDossierID & "'"

                MyError = Db.DbsExecuteNoneQuery(MySql, connectString)

                If MyError.Length <> 0 Then
                    InfoArr(0) = "Dossier in Tabelle " & Tabs(ti) & " konnte nicht gelöscht werden."
                    InfoArr(1) = MyError
                    Return InfoArr
                End If
            Next

            ' FIBU-Buchungen löschen
            MyError = Finanzbuchhaltung.Buchung.DeleteBuchungSH(pDossierID, areaID, connectString)
            If MyError.Length <> 0 Then
                InfoArr(0) = "FIBU Buchungen konnten nicht gelöscht werden."
                InfoArr(1) = MyError
                Return InfoArr
            End If

            ' Ohne Fehler
            Return InfoArr

        End Function

#End Region

#Region " List "

        ''' <summary>
        ''' Lists each Gemeinde used by at least one dossier with LC other than 'J', once per ID and
        ''' label, sorted by label, after a leading '...' entry. GEMEINDE_ID values without a
        ''' matching v_gemeinde row do not appear.
        ''' </summary>
        Public Shared Function GetUsedGemeinden_ToCheck(ByVal connectString As String) As ArrayList
            Dim MyItems As New ArrayList
            Dim MyTbl As DataTable
            Dim MyRow As DataRow

            MyItems.Add(New myItems("", "...", ""))

            Dim Mysql As String = ""

            Mysql = "SELECT sh_Dossier.GEMEINDE_ID, v_gemeinde.BEZ"
            Mysql &= " FROM sh_Dossier,v_gemeinde"
            Mysql &= " WHERE (sh_Dossier.GEMEINDE_ID=v_gemeinde.ID)"
            Mysql &= " AND sh_Dossier.LC<>'J'"
            ' GROUP BY on ID and label removes duplicates coming from many dossiers of the same
            ' Gemeinde.
            Mysql &= " GROUP BY sh_Dossier.GEMEINDE_ID, v_gemeinde.BEZ"
            Mysql &= " ORDER BY v_gemeinde.BEZ"

            MyTbl = Db.GetDataTable(Mysql, connectString, Db.ConnectionType.Missing)

            If Not MyTbl Is Nothing Then
                For Each MyRow In MyTbl.Rows
                    MyItems.Add(New myItems(Check.IsVar(MyRow("GEMEINDE_ID")), Check.IsVar(MyRow("BEZ")), ""))
                Next
            End If

            Return MyItems

        End Function

        ''' <summary>
        ''' Uses the same pattern for the SLT_ID values of dossiers with LC other than 'J', sorted
        ''' by the label from sh_v_sozialleistungstraeger, but without a leading empty entry.
        ''' </summary>
        Public Shared Function GetUsedSozialleistungsträger_UNUSED(ByVal connectString As String) As ArrayList
            Dim MyItems As New ArrayList
            Dim MyTbl As DataTable
            Dim MyRow As DataRow

            Dim Mysql As String = ""

            Mysql = "SELECT sh_Dossier.SLT_ID, sh_v_sozialleistungstraeger.BEZ"
            Mysql &= " FROM sh_Dossier,sh_v_sozialleistungstraeger"
            Mysql &= " WHERE (sh_Dossier.SLT_ID=sh_v_sozialleistungstraeger.ID)"
            Mysql &= " AND sh_Dossier.LC<>'J'"
            Mysql &= " GROUP BY sh_Dossier.SLT_ID, sh_v_sozialleistungstraeger.BEZ"
            Mysql &= " ORDER BY sh_v_sozialleistungstraeger.BEZ"

            MyTbl = Db.GetDataTable(Mysql, connectString, Db.ConnectionType.Missing)

            If Not MyTbl Is Nothing Then
                For Each MyRow In MyTbl.Rows
                    MyItems.Add(New myItems(Check.IsVar(MyRow("SLT_ID")), Check.IsVar(MyRow("BEZ")), ""))
                Next
            End If

            Return MyItems

        End Function

#End Region

        ''' <summary>
        ''' Derives the UE and HH person counts from Person.AnzahlPersonen and adds one to each. A
        ''' non-zero HH count is first increased by the UE count, and HH is never left below UE.
        ''' Example: 2 UE and 1 HH persons give UE 3 and HH 4. Example: 2 UE and 0 HH give 3 and 3.
        ''' </summary>
        Public Shared Function AnzahlPersonen(ByVal pFallBereich As String, ByVal pDossierID As String, ByVal connectString As String) As ResultAnzahlPersonen

            'init result
            Dim PHH, PUE As Integer
            Dim result As ResultAnzahlPersonen
            result = New ResultAnzahlPersonen
            result.PersonenUE = 0
            result.PersonenHH = 0

            'init values
            PUE = Person.AnzahlPersonen(pDossierID, "UE", connectString)
            PHH = Person.AnzahlPersonen(pDossierID, "HH", connectString)
            ' A zero HH count stays zero here and is lifted to the UE count on the next line.
            If PHH <> 0 Then PHH = PHH + PUE
            ' Guarantees HH >= UE; for example 0 HH and 2 UE give HH 2.
            If PHH < PUE Then PHH = PUE

            'final rule: ALBV person from PUE is not be calculated in PHH
            If pFallBereich = "ALBV" Then
                ' For ALBV with no UE persons, both counts become exactly 1 and any HH count is
                ' dropped. For example, 0 UE and 3 HH give 1 and 1, where the non-ALBV branch
                ' gives 1 and 4.
                If PUE = 0 Then
                    PUE = 1 : PHH = 1
                Else
                    PUE = PUE + 1 : PHH = PHH + 1
                End If
            Else
                PUE = PUE + 1 : PHH = PHH + 1
            End If

            'apply values
            result.PersonenUE = PUE
            result.PersonenHH = PHH

            'return
            Return result

        End Function

        ''' <summary>
        ''' Chooses the list variant for a dossier. ALBV applies when the Bereich is ALBV or
        ''' Leistungsart is 25. Otherwise MUBE applies for Bereich MBH or Leistungsart 23. Otherwise
        ''' the Leistungsart picks a WSH variant: 3 gives ReduziertMitBudget, 4 or 5 gives
        ''' ReduziertOhneBudget, and anything else, including empty, gives Vollständig. The ALBV
        ''' test runs first, so Bereich MBH with Leistungsart 25 yields ALBV.
        ''' </summary>
        Public Shared ReadOnly Property GetFilterMix(ByVal pFallBereichID As String, ByVal pLeistungsart As String) As FilterMix
            Get
                If pFallBereichID = "ALBV" Or pLeistungsart = Dossier.BeendigungsGrund_Unbekannt Then
                    Return FilterMix.ALBV
                ElseIf pFallBereichID = "MBH" Or pLeistungsart = "23" Then
                    Return FilterMix.MUBE
                Else
                    If pLeistungsart = CStr(Dossier.Leistungsarten.ZahlungMitBudget) Then
                        Return FilterMix.wsh_ReduziertMitBudget
                    ElseIf pLeistungsart = CStr(Dossier.Leistungsarten.ZahlungOhneBudget) Or pLeistungsart = CStr(Dossier.Leistungsarten.BevorschussungALV) Then
                        Return FilterMix.wsh_ReduziertOhneBudget
                    Else
                        Return FilterMix.wsh_Vollständig
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gibt den Leistungstyp als ganzzahligen Wert zurück.
        ''' </summary>
        ''' <param name="pLeistungsart"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Leistungstyp(ByVal pLeistungsart As String) As Integer
            Get
                ' Convert.ToInt32 turns "3" into 3 and a null string into 0. Text that does not
                ' parse, such as "" or "abc", throws and falls through to 1, the FallOhneZiel
                ' constant converted from its text.
                Try
                    Return Convert.ToInt32(pLeistungsart)
                Catch ex As Exception 'Falls Parameter nicht konvertiert/empfangen werden kann.
                End Try
                Return Dossier.Leistungsarten.FallOhneZiel 'Fallback auf Code 1
            End Get
        End Property

#Region " Properties, Shared "

        ''' <summary>
        ''' Holds one dossier row joined with its AP row in sh_Personen, the Fall's Pendenz row and
        ''' the AP's Adresse, as read by Items.Read through CollectData. Save writes a subset of the
        ''' fields back to sh_Dossier and sh_Personen. Several getters for export or normalisation
        ''' overwrite the stored field, so those values also reach a later Save.
        ''' </summary>
        Public Class Item

            Private _dossierID As String = ""
            Private _dossierNr As String = ""
            ''' <summary>
            ''' Defaults to "0". CollectData and Save replace "0" or empty by the dossier year.
            ''' </summary>
            Private _versionNr As String = "0"

            Private _fallBereichID As String = ""
            Private _fallID As String = ""
            Private _fallZNR As String = ""
            Private _fallBEZ As String = ""
            Private _datumAufnahme As String = ""
            Private _datumAbschluss As String = ""

            Private _dossierJahr As String = ""
            Private _exportiertAm As String = ""

            Private _gemeindeID As String = ""
            Private _sltID As String = ""
            Private _leistungsArt As String = ""
            ''' <summary>
            ''' Stays True unless the row's B_BER_SKOS_2005 is exactly '0'.
            ''' </summary>
            Private _bedarfNachSkos2005 As Boolean = True

            Private _antragsArt As String = ""
            Private _frühereUnterstützung As Boolean = False
            Private _dauerUnterstützung As Integer = 0

            Private _überbrückung As Boolean = False
            Private _beendigungsgrund As String = ""

            ''' <summary>
            ''' Both counts default to 1 and keep that value when the row's column is not an
            ''' integer.
            ''' </summary>
            Private _anzahlPersonenImHaushalt As Integer = 1
            Private _anzahlPersonenInUE As Integer = 1

            Private _ueMonatsErwerbseinkommen As Double = 0.0
            Private _ueMonatsSozialversleistungen As Double = 0.0
            Private _ueMonatsLeistungenBedarf As Double = 0.0
            Private _ueMonatsZusatzeinkommen As Double = 0.0

            Private _vermögensFreibetrag As Boolean = False
            Private _gutenhabenPensionskasse As Boolean = False
            Private _gutenhabenPensionskasseNichtBekannt As Boolean = False
            Private _wohneigentum As Boolean = False

            Private _personID As String = ""
            ''' <summary>
            ''' The person item built in CollectData from the joined address and person columns. It
            ''' stays Nothing for items made with the parameterless constructor.
            ''' </summary>
            Private classPerson As Person.Item

            Private _zvrPLZ_ID As String = ""
            Private _ustPLZ_ID As String = ""
            Private _aufPLZ_ID As String = ""

            Private _wohnSituation As String = ""
            Private _wohnungsGrösse As String = ""
            Private _wohnkostenTotal As Double = 0.0
            Private _wohnkostenMietanteil As Double = 0.0

            Private _pflegePersonenImHH As Integer = 0
            ''' <summary>
            ''' This field, _eingliederungsmassnahmenIV and _kkPrämienZuschussCd default to "0". The
            ''' getters of the latter two read "0" as Generell.Nein.
            ''' </summary>
            Private _pflegeDurch As String = "0"
            Private _eingliederungsmassnahmenIV As String = "0"

            ''' <summary>
            ''' Defaults to True; CollectData changes it only for KK_Grund '1' or '0'.
            ''' </summary>
            Private _kkGrundversichert As Boolean = True
            Private _kkZusatzversichert As Boolean = False
            Private _kkName As String = ""
            Private _kkPrämie As Single = 0
            Private _kkPrämienZuschussCd As String = "0"
            Private _kkPrämieZuschussBetrag As Single = 0

            Private _mutiertAm As String 'please see collectdata
            Private _mutiertDurch As String 'please see collectdata

            Public ReadOnly Property AnwendungSkosRichtlinien2005() As Boolean
                Get
                    Return _bedarfNachSkos2005
                End Get
            End Property

            Public Property DossierID() As String
                Get
                    Return _dossierID
                End Get
                Set(ByVal value As String)
                    _dossierID = value
                End Set
            End Property

            Public Property DossierNr() As String
                Get
                    Return _dossierNr
                End Get
                Set(ByVal value As String)
                    _dossierNr = value
                End Set
            End Property

            Public Property VersionNr() As String
                Get
                    Return _versionNr
                End Get
                Set(ByVal value As String)
                    _versionNr = value
                End Set
            End Property

            Public Property FallBereich() As String
                Get
                    Return _fallBereichID
                End Get
                Set(ByVal value As String)
                    _fallBereichID = value
                End Set
            End Property

            Public Property FallID() As String
                Get
                    Return _fallID
                End Get
                Set(ByVal value As String)
                    _fallID = value
                End Set
            End Property

            Public Property FallZNR() As String
                Get
                    Return _fallZNR
                End Get
                Set(ByVal value As String)
                    _fallZNR = value
                End Set
            End Property

            ''' <summary>
            ''' Read-only; filled from the Pendenz BEZ column, which Items.Read aliases as FALLBEZ.
            ''' </summary>
            Public ReadOnly Property FallName() As String
                Get
                    Return _fallBEZ
                End Get
            End Property

            Public ReadOnly Property DatumAufnahme() As String
                Get
                    Return _datumAufnahme
                End Get
            End Property

            ''' <summary>
            ''' Raw text of Pendenz DATUM2, not converted; Vortragen converts it to a date itself.
            ''' </summary>
            Public ReadOnly Property DatumAbschluss() As String
                Get
                    Return _datumAbschluss
                End Get
            End Property

            Public Property DossierJahr() As String
                Get
                    Return _dossierJahr
                End Get
                Set(ByVal value As String)
                    _dossierJahr = value
                End Set
            End Property

            ''' <summary>
            ''' Add fills this from the first part of the Institutionscode; Save stores it as
            ''' GEMEINDE_ID.
            ''' </summary>
            Public Property GemeindeID() As String
                Get
                    Return _gemeindeID
                End Get
                Set(ByVal value As String)
                    _gemeindeID = value
                End Set
            End Property

            Public Property SozialleistungsträgerID() As String
                Get
                    Return _sltID
                End Get
                Set(ByVal value As String)
                    _sltID = value
                End Set
            End Property

            Public Property Leistungsart() As String
                Get
                    Return _leistungsArt
                End Get
                Set(ByVal value As String)
                    _leistungsArt = value
                End Set
            End Property

            Public Property AntragsArt() As String
                Get
                    Return _antragsArt
                End Get
                Set(ByVal value As String)
                    _antragsArt = value
                End Set
            End Property

            Public Property FrühereUnterstützung() As Boolean
                Get
                    Return _frühereUnterstützung
                End Get
                Set(ByVal value As Boolean)
                    _frühereUnterstützung = value
                End Set
            End Property

            ''' <summary>
            ''' Export code '1' for yes and '2' for no, the same scheme as the other ...Text
            ''' properties of this class.
            ''' </summary>
            Public ReadOnly Property FrühereUnterstützungText() As String
                Get
                    If _frühereUnterstützung Then Return "1"
                    Return "2"
                End Get
            End Property

            Public Property DauerUnterstützung() As Integer
                Get
                    Return _dauerUnterstützung
                End Get
                Set(ByVal value As Integer)
                    _dauerUnterstützung = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the duration only when earlier support is flagged and the duration is
            ''' non-zero. For example, the flag set with 14 gives "14"; the flag unset gives ""
            ''' whatever the duration.
            ''' </summary>
            Public ReadOnly Property DauerUnterstützungText() As String
                Get
                    Dim InfoStr As String = ""
                    If _frühereUnterstützung Then
                        If _dauerUnterstützung <> 0 Then
                            InfoStr = CStr(_dauerUnterstützung)
                        End If
                    End If
                    Return InfoStr
                End Get
            End Property

            ''' <summary>
            ''' Read-only here. The value comes from CollectData and is written by the SQL in
            ''' Abschliessen and Reaktivieren; Save does not include BEENDIGUNGSGRUND. Every code
            ''' other than 25 passes through unchanged.
            ''' </summary>
            Public ReadOnly Property Beendigungsgrund() As String
                Get

                    'Code 25 wird fuer den Export als Kontaktabbruch ausgegeben
                    If _beendigungsgrund = Dossier.BeendigungsGrund_Unbekannt Then
                        Return CStr(Dossier.BeendigungsGrund_Kontaktabbruch)
                    End If

                    Return _beendigungsgrund

                End Get
            End Property

#Region "Income-handling"
            ''' <summary>
            ''' This default property sums the four monthly UE income parts, e.g. 1500 + 300 + 0 + 0
            ''' gives "1800". For export a total of 0 gives ""; otherwise both modes return
            ''' Double.ToString in the current culture.
            ''' </summary>
            Default Public ReadOnly Property UE_MonatseinkommenTotal(ByVal forExport As Boolean) As String
                Get

                    Dim MyValue As Double = 0.0

                    MyValue = _ueMonatsErwerbseinkommen _
                              + _ueMonatsSozialversleistungen _
                              + _ueMonatsLeistungenBedarf _
                              + _ueMonatsZusatzeinkommen

                    'change handling in case of export
                    If forExport Then
                        'must return empty, if value is empty
                        If MyValue = 0 Then Return ""
                        'return value
                        Return MyValue.ToString
                    End If

                    'return default (not for export)
                    Return MyValue.ToString

                End Get
            End Property

            ''' <summary>
            ''' Follows the same pattern for a single part: export turns 0 into "", while editing
            ''' shows "0". The three properties below work the same way.
            ''' </summary>
            Public ReadOnly Property UE_MonatsErwerbseinkommen(ByVal forExport As Boolean) As String
                Get
                    'change handling in case of export
                    If forExport Then
                        'must return empty, if value is empty
                        If _ueMonatsErwerbseinkommen = 0 Then Return ""
                        'return value
                        Return _ueMonatsErwerbseinkommen.ToString
                    End If

                    'return default (not for export)
                    Return _ueMonatsErwerbseinkommen.ToString

                End Get
            End Property

            Public ReadOnly Property UE_MonatsSozialversleistungen(ByVal forExport As Boolean) As String
                Get
                    'change handling in case of export
                    If forExport Then
                        'must return empty, if value is empty
                        If _ueMonatsSozialversleistungen = 0 Then Return ""
                        'return value
                        Return _ueMonatsSozialversleistungen.ToString
                    End If

                    'return default (not for export)
                    Return _ueMonatsSozialversleistungen.ToString

                End Get
            End Property

            Public ReadOnly Property UE_MonatsLeistungenBedarf(ByVal forExport As Boolean) As String
                Get
                    'change handling in case of export
                    If forExport Then
                        'must return empty, if value is empty
                        If _ueMonatsLeistungenBedarf = 0 Then Return ""
                        'return value
                        Return _ueMonatsLeistungenBedarf.ToString
                    End If

                    'return default (not for export)
                    Return _ueMonatsLeistungenBedarf.ToString

                End Get
            End Property

            Public ReadOnly Property UE_MonatsZusatzeinkommen(ByVal forExport As Boolean) As String
                Get
                    'change handling in case of export
                    If forExport Then
                        'must return empty, if value is empty
                        If _ueMonatsZusatzeinkommen = 0 Then Return ""
                        'return value
                        Return _ueMonatsZusatzeinkommen.ToString
                    End If

                    'return default (not for export)
                    Return _ueMonatsZusatzeinkommen.ToString

                End Get
            End Property
#End Region

            Public Property Überbrückung() As Boolean
                Get
                    Return _überbrückung
                End Get
                Set(ByVal value As Boolean)
                    _überbrückung = value
                End Set
            End Property

            ''' <summary>
            ''' Returns a bridging code only for dossiers without a December payment: '1' when
            ''' bridging is set, '2' otherwise. With a December payment the result is empty.
            ''' </summary>
            Public ReadOnly Property ÜberbrückungCd(ByVal pHatZahlungImDezember As Boolean) As String
                Get
                    Dim InfoStr As String = ""
                    If Not pHatZahlungImDezember Then
                        If _überbrückung Then
                            InfoStr = "1"
                        Else
                            InfoStr = "2"
                        End If
                    End If
                    Return InfoStr
                End Get
            End Property

            Public ReadOnly Property VermögensFreibetrag() As Boolean
                Get
                    Return _vermögensFreibetrag
                End Get
            End Property

            Public ReadOnly Property VermögensFreibetragText() As String
                Get
                    If _vermögensFreibetrag Then Return "1"
                    Return "2"
                End Get
            End Property

            Public ReadOnly Property GutenhabenPensionskasse() As Boolean
                Get
                    Return _gutenhabenPensionskasse
                End Get
            End Property

            ''' <summary>
            ''' '1' is checked before '3'. CollectData sets at most one of the two flags from
            ''' GUTHABEN_PK, so '3' appears only for stored value 3, and everything else, including
            ''' empty, gives '2'.
            ''' </summary>
            Public ReadOnly Property GutenhabenPkText() As String
                Get
                    If _gutenhabenPensionskasse Then Return "1"
                    If _gutenhabenPensionskasseNichtBekannt Then Return "3"
                    Return "2"
                End Get
            End Property

            Public ReadOnly Property GutenhabenPensionskasseNichtBekannt() As Boolean
                Get
                    Return _gutenhabenPensionskasseNichtBekannt
                End Get
            End Property

            Public ReadOnly Property Wohneigentum() As Boolean
                Get
                    Return _wohneigentum
                End Get
            End Property

            Public ReadOnly Property WohneigentumText() As String
                Get
                    If _wohneigentum Then Return "1"
                    Return "2"
                End Get
            End Property

            Public Property PersonID() As String
                Get
                    Return _personID
                End Get
                Set(ByVal value As String)
                    _personID = value
                End Set
            End Property

            Public Property PersonenImHaushalt() As Integer
                Get
                    Return _anzahlPersonenImHaushalt
                End Get
                Set(ByVal value As Integer)
                    _anzahlPersonenImHaushalt = value
                End Set
            End Property

            Public Property PersonenInUE() As Integer
                Get
                    Return _anzahlPersonenInUE
                End Get
                Set(ByVal value As Integer)
                    _anzahlPersonenInUE = value
                End Set
            End Property

            Public Property Zvr_PLZ_ID() As String
                Get
                    Return _zvrPLZ_ID
                End Get
                Set(ByVal value As String)
                    _zvrPLZ_ID = value
                End Set
            End Property

            Public Property Ust_PLZ_ID() As String
                Get
                    Return _ustPLZ_ID
                End Get
                Set(ByVal value As String)
                    _ustPLZ_ID = value
                End Set
            End Property

            Public Property Auf_PLZ_ID() As String
                Get
                    Return _aufPLZ_ID
                End Get
                Set(ByVal value As String)
                    _aufPLZ_ID = value
                End Set
            End Property

            Public ReadOnly Property AP() As Person.Item
                Get
                    Return classPerson
                End Get
            End Property

            ''' <summary>
            ''' Decides from the Wohnstatus code in _wohnSituation whether a housing field must be
            ''' blanked for export. Eigentum, Mieter and Untermieter keep all fields; Stationär and
            ''' Gratisunterkunft blank all. Any other integer blanks only the room count, when
            ''' pIsForWohnungsgrösse is set. A non-integer or empty Wohnsituation keeps the initial
            ''' True and blanks everything. Example: Pension (4) keeps Wohnkosten but clears
            ''' Wohnungsgrösse.
            ''' </summary>
            Private Function ResetValue(Optional ByVal pIsForWohnungsgrösse As Boolean = False) As Boolean
                ResetValue = True

                If Check.IsInteger(_wohnSituation) Then
                    Select Case CInt(_wohnSituation)
                        Case CInt(Wohnstatus.Eigentum), _
                             CInt(Wohnstatus.Mieter), _
                             CInt(Wohnstatus.Untermieter)
                            'always allowed
                            ResetValue = False

                        Case CInt(Wohnstatus.Stationär), _
                             CInt(Wohnstatus.Gratisunterkunft)
                            'never allowed
                            ResetValue = True

                        Case Else
                            'not allowed for wohnungsgrösse
                            If pIsForWohnungsgrösse Then
                                ResetValue = True
                            Else
                                ResetValue = False
                            End If
                    End Select
                End If
            End Function

            '-------
            ' Wohnungsgrösse
            '-------

            Public Property Wohnsituation() As String
                Get
                    ' The stored Wohnstatus code drives ResetValue, which the export getters of
                    ' Wohnungsgrösse, Wohnkosten and WohnkostenMietanteil consult. Reading those
                    ' with pForExport True overwrites the stored field with '' or 0, or sets a
                    ' zero rent share to the total, so a later Save persists the export value.
                    Return _wohnSituation
                End Get
                Set(ByVal value As String)
                    ' Examples for the export getters: Mieter (2) with total 1200 and rent share 0
                    ' exports a rent share of 1200. Stationär (5) exports 0 for both amounts and
                    ' '' as the room count.
                    _wohnSituation = value
                End Set
            End Property

            'handle this, if export or edit
            Public Property Wohnungsgrösse(Optional pForExport As Boolean = False) As String
                Get
                    'is this for export?
                    If pForExport Then
                        'lookup, whether field may be used
                        If ResetValue(True) Then
                            'return empty string
                            _wohnungsGrösse = ""
                        End If
                    End If

                    'if reached, may set actual value or return empty string from above
                    Return _wohnungsGrösse
                End Get
                Set(value As String)
                    'default set the incoming value
                    _wohnungsGrösse = value
                End Set

            End Property

            '-------
            ' Wohnungsmiete
            '-------

            'handle this, if export or edit
            Public Property Wohnkosten(Optional pForExport As Boolean = False) As Double
                Get
                    'is this for export?
                    If pForExport Then
                        'lookup, whether field may be used
                        If ResetValue() Then
                            'return zero
                            _wohnkostenTotal = 0
                        End If
                    End If

                    'if reached, may set actual value or return zero from above
                    Return _wohnkostenTotal
                End Get
                Set(value As Double)
                    'default set the incoming value
                    _wohnkostenTotal = value
                End Set
            End Property

            'handle this, if export or edit
            Public Property WohnkostenMietanteil(Optional pForExport As Boolean = False) As Double
                Get
                    'is this for export?
                    If pForExport Then
                        'lookup, whether field may be used
                        If ResetValue() Then
                            'return zero
                            _wohnkostenMietanteil = 0
                        ElseIf _wohnkostenMietanteil = 0 Then
                            'this is a special demand regarding u16 specs + detail abstimmungen ( export only)
                            'Wenn Wohnkosten eintragen sind, aber kein Mietanteil, dann exportiere den gesamten Mm  
                            _wohnkostenMietanteil = _wohnkostenTotal
                        End If
                    End If

                    'if reached, may set actual value or return zero from above
                    Return _wohnkostenMietanteil
                End Get
                Set(value As Double)
                    'default set the incoming value
                    _wohnkostenMietanteil = value
                End Set
            End Property

            ''' <summary>
            ''' Only the Generell codes '1', '2' and '3' pass through. Anything else, including the
            ''' default "0" or empty, reads as '2' (Nein). The setter stores raw text, and Save
            ''' writes the raw field rather than this normalised value.
            ''' </summary>
            Public Property EingliederungsmassnahmenIV() As String
                Get
                    Dim AntwortAusbildung As String = _eingliederungsmassnahmenIV

                    If AntwortAusbildung = CStr(Generell.Ja) Or AntwortAusbildung = CStr(Generell.Nein) Or AntwortAusbildung = CStr(Generell.Abklärung) Then
                        Return AntwortAusbildung
                    End If

                    Return CStr(Generell.Nein)
                End Get
                Set(ByVal value As String)
                    _eingliederungsmassnahmenIV = value
                End Set
            End Property

            Public Property PflegepersonenImHH() As Integer
                Get
                    Return _pflegePersonenImHH
                End Get
                Set(ByVal value As Integer)
                    _pflegePersonenImHH = value
                End Set
            End Property

            ''' <summary>
            ''' With zero or negative care cases, the stored code is cleared before it is returned,
            ''' so the empty value also reaches a later Save.
            ''' </summary>
            Public Property PflegeDurch() As String
                Get
                    If _pflegePersonenImHH <= 0 Then
                        _pflegeDurch = ""
                    End If
                    Return _pflegeDurch
                End Get
                Set(ByVal value As String)
                    _pflegeDurch = value
                End Set
            End Property

            Public Property KK_Grundversichert() As Boolean
                Get
                    Return _kkGrundversichert
                End Get
                Set(ByVal value As Boolean)
                    _kkGrundversichert = value
                End Set
            End Property

            Public ReadOnly Property KK_GrundversichertText() As String
                Get
                    If _kkGrundversichert Then Return "1"
                    Return "2"
                End Get
            End Property

            Public Property KK_Zusatzversichert() As Boolean
                Get
                    Return _kkZusatzversichert
                End Get
                Set(ByVal value As Boolean)
                    _kkZusatzversichert = value
                End Set
            End Property

            Public ReadOnly Property KK_ZusatzversichertText() As String
                Get
                    If _kkZusatzversichert Then Return "1"
                    Return "2"
                End Get
            End Property

            Public Property KK_Name() As String
                Get
                    Return _kkName
                End Get
                Set(ByVal value As String)
                    _kkName = value
                End Set
            End Property

            Public Property KK_Prämie() As Single
                Get
                    Return _kkPrämie
                End Get
                Set(ByVal value As Single)
                    _kkPrämie = value
                End Set
            End Property

            ''' <summary>
            ''' Normalises like EingliederungsmassnahmenIV: any code outside 1 to 3 reads as '2'
            ''' (Nein), while Save writes the raw field.
            ''' </summary>
            Public Property KK_PrämienzuschussCd() As String
                Get
                    Dim InfoStr As String = _kkPrämienZuschussCd
                    If InfoStr = CStr(Generell.Ja) Or InfoStr = CStr(Generell.Nein) Or InfoStr = CStr(Generell.Abklärung) Then
                        Return InfoStr
                    End If
                    Return CStr(Generell.Nein)
                End Get
                Set(ByVal value As String)
                    _kkPrämienZuschussCd = value
                End Set
            End Property

            Public Property KK_Prämiezuschuss_Betrag() As Single
                Get
                    Return _kkPrämieZuschussBetrag
                End Get
                Set(ByVal value As Single)
                    _kkPrämieZuschussBetrag = value
                End Set
            End Property

            ''' <summary>
            ''' MDATUM and BENUTZER are kept as read. Save does not write them from these fields; it
            ''' passes benutzerID to the record calls instead.
            ''' </summary>
            Public ReadOnly Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
            End Property

            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

#Region " Methods "

            Public Sub New()
                ' Base
            End Sub

            ''' <summary>
            ''' Builds an item straight from a joined row. The row must contain every column
            ''' CollectData reads, or DataRow indexing throws. Items.Read selects sh_Dossier.* plus
            ''' the named person, Pendenz and address columns for this.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                ' Base
                Call CollectData(dr)
            End Sub

            ''' <summary>
            ''' Copies one joined row into the fields and builds the AP person item. Flags are set
            ''' only on exact codes ('1', and '3' for GUTHABEN_PK), so other values keep the field
            ''' defaults. Numeric fields are assigned only after a numeric or integer check, leaving
            ''' defaults on empty or malformed values.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)

                Me._dossierID = Check.IsVar(dr("ID"))
                Me._dossierNr = Check.IsVar(dr("DOSSIERNR"))
                Me._dossierJahr = Check.IsVar(dr("JAHR"))
                Me._versionNr = Check.IsVar(dr("VERSION"))
                ' A missing or zero version falls back to the year; for example JAHR "2030" with
                ' VERSION "0" gives VersionNr "2030".
                If Me._versionNr.Length = 0 Or Me._versionNr = "0" Then
                    Me._versionNr = Me._dossierJahr 'for wsh no info exists
                End If

                Me._fallBereichID = Check.IsVar(dr("BEREICH"))
                Me._fallID = Check.IsVar(dr("FALLID"))
                Me._fallZNR = Check.IsVar(dr("ZNR"))
                Me._fallBEZ = Check.IsVar(dr("FALLBEZ"))
                Me._datumAufnahme = Check.IsVar(dr("DATUM1")) 'do not convert here!
                Me._datumAbschluss = Check.IsVar(dr("DATUM2")) 'do not convert here!
                Me._exportiertAm = Check.IsVar(dr("DDATEXP")) 'do not convert here!

                Me._gemeindeID = Check.IsVar(dr("GEMEINDE_ID"))

                Me._sltID = Check.IsVar(dr("SLT_ID"))

                Me._leistungsArt = Check.IsVar(dr("LEISTUNGSART"))
                Me._antragsArt = Check.IsVar(dr("ANTRAGSART"))

                Me._beendigungsgrund = Check.IsVar(dr("BEENDIGUNGSGRUND"))

                'MAP 2005
                Select Case Check.IsVar(dr("B_BER_SKOS_2005"))
                    ' Only '0' switches SKOS 2005 off; empty or any other value keeps the default
                    ' True.
                    Case "0" : Me._bedarfNachSkos2005 = False
                End Select

                'MAP Income

                Select Case Check.IsVar(dr("UE_MONATS_ERWERBSEINKOMMEN"))
                    ' Any non-empty value goes on to the numeric check, and an empty one keeps
                    ' 0.0. The assignment converts the row's object value to Double implicitly.
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("UE_MONATS_ERWERBSEINKOMMEN"))) Then
                            Me._ueMonatsErwerbseinkommen = dr("UE_MONATS_ERWERBSEINKOMMEN")
                        End If
                End Select

                Select Case Check.IsVar(dr("UE_MONATS_SOZIALVERSLEISTUNGEN"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("UE_MONATS_SOZIALVERSLEISTUNGEN"))) Then
                            Me._ueMonatsSozialversleistungen = dr("UE_MONATS_SOZIALVERSLEISTUNGEN")
                        End If
                End Select

                Select Case Check.IsVar(dr("UE_MONATS_LEISTUNGENBEDARF"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("UE_MONATS_LEISTUNGENBEDARF"))) Then
                            Me._ueMonatsLeistungenBedarf = dr("UE_MONATS_LEISTUNGENBEDARF")
                        End If
                End Select

                Select Case Check.IsVar(dr("UE_MONATS_ZUSATZEINKOMMEN"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("UE_MONATS_ZUSATZEINKOMMEN"))) Then
                            Me._ueMonatsZusatzeinkommen = dr("UE_MONATS_ZUSATZEINKOMMEN")
                        End If
                End Select

                Select Case Check.IsVar(dr("UEBERBRUECKUNG"))
                    ' UEBERBRUECKUNG and the other yes/no columns read '1' as true. Save writes
                    ' '1' or '0' for those it stores.
                    Case "1" : Me._überbrückung = True
                End Select

                Select Case Check.IsVar(dr("FRUEHER_UNTERSTUETZT"))
                    Case "1" : Me._frühereUnterstützung = True
                End Select
                ' Integer check on the raw column value; otherwise the duration stays 0.
                If Check.IsInteger(dr("DAUER_UNTERSTUETZUNG")) Then
                    Me._dauerUnterstützung = CInt(dr("DAUER_UNTERSTUETZUNG"))
                End If

                Select Case Check.IsVar(dr("VERMOEGENSFREIBETRAG"))
                    Case "1" : Me._vermögensFreibetrag = True
                End Select

                Select Case Check.IsVar(dr("GUTHABEN_PK"))
                    Case "1" : Me._gutenhabenPensionskasse = True
                    Case "3" : Me._gutenhabenPensionskasseNichtBekannt = True
                End Select

                Select Case Check.IsVar(dr("WOHNEIGENTUM"))
                    Case "1" : Me._wohneigentum = True
                End Select
                Me._wohnSituation = Check.IsVar(dr("WOHNSITUATION"))
                Me._wohnungsGrösse = Check.IsVar(dr("WOHNZIMMER"))
                ' WOHNKOSTEN must pass Check.IsDouble, otherwise the total stays 0.0. The export
                ' rent-share rule then passes that 0 on as well.
                If Check.IsDouble(dr("WOHNKOSTEN")) Then
                    Me._wohnkostenTotal = dr("WOHNKOSTEN")
                End If
                If Check.IsInteger(dr("PFLEGEFAELLE_HH")) Then
                    Me._pflegePersonenImHH = CInt(dr("PFLEGEFAELLE_HH"))
                End If

                ' Raw code; the PflegeDurch getter blanks it when there are no care cases.
                Me._pflegeDurch = Check.IsVar(dr("PFLEGER_CD"))

                If Check.IsInteger(dr("PERSONEN_HH")) Then
                    Me._anzahlPersonenImHaushalt = CInt(dr("PERSONEN_HH"))
                End If

                If Check.IsInteger(dr("PERSONEN_UE")) Then
                    Me._anzahlPersonenInUE = CInt(dr("PERSONEN_UE"))
                End If

                Me._personID = Check.IsVar(dr("ADRESSID"))

                ' The rent share comes from the AP row in sh_Personen, while the total housing
                ' cost comes from sh_Dossier. Save writes each back to its own table.
                Select Case Check.IsVar(dr("BETRAG_MIETANTEIL"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("BETRAG_MIETANTEIL"))) Then
                            Me._wohnkostenMietanteil = dr("BETRAG_MIETANTEIL")
                        End If
                End Select

                Me._zvrPLZ_ID = Check.IsVar(dr("ZVR_PLZ_ID"))
                Me._ustPLZ_ID = Check.IsVar(dr("UST_PLZ_ID"))
                Me._aufPLZ_ID = Check.IsVar(dr("AUF_PLZ_ID"))

                Me._eingliederungsmassnahmenIV = Check.IsVar(dr("IV_EINGLIEDERUNG")) 'IV - Eingliederungsmassnahmen

                ' Only '1' or '0' change basic insurance; any other value keeps the default True.
                Select Case Check.IsVar(dr("KK_Grund"))
                    Case "1" : Me._kkGrundversichert = True
                    Case "0" : Me._kkGrundversichert = False
                End Select

                Select Case Check.IsVar(dr("KK_ZUSATZ"))
                    Case "1" : Me._kkZusatzversichert = True
                End Select

                Me._kkName = Check.IsVar(dr("KK_NAME"))

                Select Case Check.IsVar(dr("KK_PRM"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("KK_PRM"))) Then
                            Me._kkPrämie = dr("KK_PRM")
                        End If
                End Select

                ' Stored raw; the KK_PrämienzuschussCd getter normalises it when read.
                Me._kkPrämienZuschussCd = Check.IsVar(dr("KK_ZUSCHUSS"))

                Select Case Check.IsVar(dr("KK_PRMZUSCHUSS"))
                    Case Is <> "",
                         "0"
                        If Check.IsNumeric(Check.IsVar(dr("KK_PRMZUSCHUSS"))) Then
                            Me._kkPrämieZuschussBetrag = dr("KK_PRMZUSCHUSS")
                        End If
                End Select

                Me._mutiertAm = Check.IsVar(dr("MDATUM"))
                Me._mutiertDurch = Check.IsVar(dr("BENUTZER"))

                'ap item part
                'geo item
                Dim MyAPItem As New Sozialhilfe.Person.Item
                Dim MyArr() As String = Nothing

                'get some values we need
                MyAPItem.PersonID = Me._personID
                MyAPItem.Nachname = Check.IsVar(dr("NACHNAME"))
                MyAPItem.Vorname = Check.IsVar(dr("VORNAME"))

                'personname is provided by view
                If MyAPItem.Nachname.Length = 0 Then
                    MyAPItem.PersonName = Check.IsVar(dr("VorUndNachname"))
                Else
                    MyAPItem.PersonName = String.Concat(MyAPItem.Vorname, " ", MyAPItem.Nachname)
                End If

                'collect allg. persdaten and resolve strasse/nummer
                MyAPItem.VersichertenNr = Check.IsVar(dr("VERSICHERTENNR"))
                ' ResolveStrasse splits the street text; element 0 becomes the street name and
                ' element 1 the house number.
                MyArr = gecko.Lib.Karteien.Adresse.ResolveStrasse(Check.IsVar(dr("STRASSE")))
                MyAPItem.WohnsitzStrasseName = MyArr(0)
                MyAPItem.WohnsitzStrasseNr = MyArr(1)
                MyAPItem.WohnsitzPLZ = Check.IsVar(dr("PLZ"))
                MyAPItem.WohnsitzOrt = Check.IsVar(dr("ORT"))

                'handle values using spec, which may be empty --> bool resultsets
                Dim AdrDat As Allgemein.CollectGeburtsDatumResult
                ' The birth date is optional: the result's flag decides whether Geburtsdatum is
                ' set at all.
                AdrDat = Allgemein.CollectGeburtsdatum(Check.IsVar(dr("GEBDATUM")))
                MyAPItem.HasGeburtsdatum = AdrDat.HasGeburtsdatum
                If MyAPItem.HasGeburtsdatum Then
                    MyAPItem.Geburtsdatum = AdrDat.Geburtsdatum
                End If

                MyAPItem.Geschlecht = Check.IsVar(dr("GESCHLECHT"))

                'collect code:value+descr
                MyAPItem.Zivilstand(False) = Check.IsVar(dr("ZIVILSTAND"))
                MyAPItem.Nationalität(False) = Check.IsVar(dr("NATION"))

                'collect value+descr
                MyAPItem.Aufenthaltsstatus = Check.IsVar(dr("AUFENTHALTSSTATUS"))

                'collect value
                MyAPItem.BürgerGemeindeID(False) = Check.IsVar(dr("BUERGER_GEMEINDE_ID"))

                'collect wohn-geschichten

                MyAPItem.WohnhaftInSchweizSeit = Check.IsVar(dr("IN_CH_SEIT")) 'NO NUMERIC-CHECK (passiert immer wieder von Haus aus)

                ' The two-year residence flag is set either by IN_GEMEINDE '1' or below, when
                ' IN_GEMEINDE_SEIT plus two years is not after today. It is never reset to False
                ' here. A start date exactly two years before today counts.
                Select Case Check.IsVar(dr("IN_GEMEINDE"))
                    Case "1" : MyAPItem.WohnhaftInGemeinde2Jahre = True
                End Select
                MyAPItem.WohnhaftInGemeindeSeit = Check.IsVar(dr("IN_GEMEINDE_SEIT"))

                'sub val check
                If Check.IsDate(MyAPItem.WohnhaftInGemeindeSeit) Then
                    If CType(MyAPItem.WohnhaftInGemeindeSeit, Date).AddYears(2) <= Today Then
                        MyAPItem.WohnhaftInGemeinde2Jahre = True
                    End If
                End If

                MyAPItem.ZuzugInGemeindeAusGemeinde = Check.IsVar(dr("ZUZUG_GEM_GEMEINDE_ID"))
                MyAPItem.ZuzugInGemeindeAusLandCd = Check.IsVar(dr("ZUZUG_GEM_GEMEINDE_LAND"))

                Select Case Check.IsVar(dr("IM_KANTON"))
                    Case "1" : MyAPItem.WohnhaftImKanton2Jahre = True
                End Select

                ' The Kanton flag follows the same two-way rule: IM_KANTON '1', or IM_KANTON_SEIT
                ' at least two years back.
                MyAPItem.WohnhaftImKantonSeit = Check.IsVar(dr("IM_KANTON_SEIT"))

                'sub val check
                If Check.IsDate(MyAPItem.WohnhaftImKantonSeit) Then
                    If CType(MyAPItem.WohnhaftImKantonSeit, Date).AddYears(2) <= Today Then
                        MyAPItem.WohnhaftImKanton2Jahre = True
                    End If
                End If

                MyAPItem.ZuzugInKantonAusKantonOrLand = Check.IsVar(dr("ZUZUG_KANT_KANTON"))

                'collect erwerbs-geschichten
                MyAPItem.Erwerbssituation(False) = Check.IsVar(dr("ERWERBSSITUATION"))
                'check if empty
                If Not Check.IsInteger(MyAPItem.Erwerbssituation(False)) Then
                    ' A non-integer Erwerbssituation, including empty, is stored as "0".
                    MyAPItem.Erwerbssituation(False) = "0"
                End If
                ' Weekly hours are set only when Check.IsSingle accepts the value; otherwise the
                ' person item's own default stays.
                If Check.IsSingle(dr("ARBEITSZEIT")) Then
                    MyAPItem.ArbeitszeitProWoche = CSng(dr("ARBEITSZEIT"))
                End If

                Select Case Check.IsVar(dr("ARBEIT_UNREGELMAESSIG"))
                    Case "1" : MyAPItem.ArbeitszeitUnregelmässig = True
                End Select

                'collect code:value+descr
                MyAPItem.Beschäftigungsgrad(False) = Check.IsVar(dr("BESCHAEFTIGUNGSGRAD"))

                'collect code:value+descr
                MyAPItem.TeilzeitGrund(False) = Check.IsVar(dr("TEILZEITGRUND"))

                'collect code:value
                MyAPItem.Stempelbeginn(False) = Check.IsVar(dr("STEMPELBEGINN"))

                'collect code:value+descr
                MyAPItem.Ausgesteuert(False) = Check.IsVar(dr("AUSGESTEUERT"))
                MyAPItem.AusgesteuertAbDatum(False) = Check.IsVar(dr("AUSGESTEUERT_AB"))

                'collect codes+descr
                MyAPItem.BerufErlernt = Check.IsVar(dr("BERUF_ERLERNT"))
                MyAPItem.BerufAktuell = Check.IsVar(dr("BERUF_AKTUELL"))

                'collect vside (schlüssel, code)
                MyAPItem.BrancheID = Check.IsVar(dr("BRANCHE"))

                'collect alpha-code
                MyAPItem.BrancheAlphaCode = Check.IsVar(dr("BRANCHE_ALPHACODE2008"))

                'collect codes+descr+beh
                MyAPItem.ArbeitslosIn3Jahren = Check.IsVar(dr("ARBEITSLOS3J"))

                'collect codes+descr
                MyAPItem.Ausbildung(False) = Check.IsVar(dr("AUSBILDUNG"))
                ' Reset before the check, so only AUSBILD_ABG '1' sets it.
                MyAPItem.AusbildungVorAbschlussAbgebrochen = False
                Select Case Check.IsVar(dr("AUSBILD_ABG"))
                    Case "1" : MyAPItem.AusbildungVorAbschlussAbgebrochen = True
                End Select

                'collect codes+descr
                MyAPItem.AusbildungAbgebrochen = Check.IsVar(dr("AUSBILD_ABGEBR"))

                'collect codes+descr
                MyAPItem.InvalititätsGrad = Check.IsVar(dr("INVALIDITAETSGRAD"))
                MyAPItem.HilfslosigkeitsGrad = Check.IsVar(dr("HILFLOSIGKEITSGRAD"))

                'add geo-item to class ap
                Me.classPerson = MyAPItem

            End Sub

            ''' <summary>
            ''' Writes the item in two steps: 21 columns into sh_Dossier keyed by ID, then 17
            ''' columns of the AP row into sh_Personen keyed by ID and ADRESSID, with PERSON_TYP
            ''' 'AP' and PERSON_NR '0'. Fields such as the monthly incomes, Beendigungsgrund and the
            ''' asset flags are in neither column list. Returns the first error text or ""; after a
            ''' sh_Personen failure the sh_Dossier part stays written.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                ' Check required values
                If Me._dossierID.Length = 0 Then Return "DOSSIER ID nicht definiert"
                If Me._dossierNr.Length = 0 Then Return "DOSSIERNR nicht definiert"
                If Me._personID.Length = 0 Then Return "ADRESSID Antragsteller nicht definiert"

                ' An empty or "0" year becomes gFormat.AktuellesJahr(0), and the version then
                ' follows the year. A new item saved without a year therefore gets matching JAHR
                ' and VERSION.
                If Me._dossierJahr.Length = 0 Or Me._dossierJahr = "0" Then
                    Me._dossierJahr = gFormat.AktuellesJahr(0)
                End If

                If Me._versionNr.Length = 0 Or Me._versionNr = "0" Then
                    Me._versionNr = Me._dossierJahr
                End If

                Dim MyError As String
                Dim MyColumns() As String
                Dim MyValues() As String

                Dim MyIDs As String() = {"ID"}
                Dim MyIDValues As String() = {Me._dossierID}

                ' Save    table: sh_Dossier
                ReDim MyColumns(20)
                ' Upper bound 20 gives 21 slots, indices 0 to 20, matching the column names below
                ' one to one. Adding a column means raising both bounds.
                ReDim MyValues(20)

                MyColumns(0) = "ID"
                MyColumns(1) = "DOSSIERNR"
                MyColumns(2) = "VERSION"
                MyColumns(3) = "BEREICH"
                MyColumns(4) = "FALLID"
                MyColumns(5) = "ZNR"
                MyColumns(6) = "JAHR"
                MyColumns(7) = "GEMEINDE_ID"
                MyColumns(8) = "SLT_ID"
                MyColumns(9) = "LEISTUNGSART"
                MyColumns(10) = "ANTRAGSART"
                MyColumns(11) = "FRUEHER_UNTERSTUETZT"
                MyColumns(12) = "DAUER_UNTERSTUETZUNG"
                MyColumns(13) = "WOHNSITUATION"
                MyColumns(14) = "WOHNZIMMER"
                MyColumns(15) = "WOHNKOSTEN"
                MyColumns(16) = "PFLEGEFAELLE_HH"
                MyColumns(17) = "PFLEGER_CD"
                MyColumns(18) = "PERSONEN_HH"
                MyColumns(19) = "PERSONEN_UE"
                MyColumns(20) = "UEBERBRUECKUNG"

                MyValues(0) = Me._dossierID
                MyValues(1) = Me._dossierNr
                MyValues(2) = Me._versionNr
                MyValues(3) = Me._fallBereichID
                MyValues(4) = Me._fallID
                MyValues(5) = Me._fallZNR
                MyValues(6) = Me._dossierJahr
                MyValues(7) = Me._gemeindeID
                MyValues(8) = Me._sltID
                MyValues(9) = Me._leistungsArt
                MyValues(10) = Me._antragsArt
                ' Booleans are stored as '1' or '0'; CollectData reads them back by checking for
                ' '1'.
                MyValues(11) = "0" : If Me._frühereUnterstützung Then MyValues(11) = "1"
                MyValues(12) = Me._dauerUnterstützung.ToString
                MyValues(13) = Me._wohnSituation
                MyValues(14) = Me._wohnungsGrösse
                MyValues(15) = Me._wohnkostenTotal.ToString
                MyValues(16) = Me._pflegePersonenImHH.ToString
                MyValues(17) = Me._pflegeDurch
                MyValues(18) = Me._anzahlPersonenImHaushalt.ToString
                MyValues(19) = Me._anzahlPersonenInUE.ToString
                MyValues(20) = "0" : If Me._überbrückung Then MyValues(20) = "1"

                MyError = ""

                ' The RecIsAdded result selects RecEdit or RecAdd, so new and loaded items share
                ' the same column list.
                If Db.RecIsAdded(cTableName, MyIDs, MyIDValues, connectString, Nothing) Then
                    MyError = Db.RecEdit(cTableName, MyColumns, MyValues, MyIDs, MyIDValues, benutzerID, connectString, False)
                Else
                    MyError = Db.RecAdd(cTableName, MyColumns, MyValues, benutzerID, connectString, False)
                End If

                If MyError.Length <> 0 Then Return MyError

                ' Save    table: sh_Personen
                ReDim MyIDs(1)
                ' The person row is keyed by the pair of dossier ID and ADRESSID, unlike the
                ' dossier row, which is keyed by ID alone.
                ReDim MyIDValues(1)
                MyIDs(0) = "ID"
                MyIDs(1) = "ADRESSID"
                MyIDValues(0) = Me._dossierID
                MyIDValues(1) = Me._personID

                ' Upper bound 16 gives 17 slots, indices 0 to 16.
                ReDim MyColumns(16)
                ReDim MyValues(16)

                MyColumns(0) = "ID"
                MyColumns(1) = "DOSSIERNR"
                MyColumns(2) = "VERSION"
                MyColumns(3) = "ADRESSID"
                MyColumns(4) = "PERSON_TYP"
                MyColumns(5) = "PERSON_NR"
                MyColumns(6) = "IV_EINGLIEDERUNG"
                MyColumns(7) = "KK_Grund"
                MyColumns(8) = "KK_ZUSATZ"
                MyColumns(9) = "KK_NAME"
                MyColumns(10) = "KK_PRM"
                MyColumns(11) = "KK_ZUSCHUSS"
                MyColumns(12) = "KK_PRMZUSCHUSS"
                MyColumns(13) = "BETRAG_MIETANTEIL"
                MyColumns(14) = "ZVR_PLZ_ID"
                MyColumns(15) = "UST_PLZ_ID"
                MyColumns(16) = "AUF_PLZ_ID"

                MyValues(0) = Me._dossierID
                MyValues(1) = Me._dossierNr
                MyValues(2) = Me._versionNr
                MyValues(3) = Me._personID
                ' Always written as the AP row; Items.Read reads only rows with PERSON_TYP 'AP'.
                MyValues(4) = "AP"
                MyValues(5) = "0"
                MyValues(6) = Me._eingliederungsmassnahmenIV

                MyValues(7) = "0" : If Me._kkGrundversichert Then MyValues(7) = "1"
                MyValues(8) = "0" : If Me._kkZusatzversichert Then MyValues(8) = "1"

                MyValues(9) = Me._kkName
                MyValues(10) = Me._kkPrämie.ToString
                MyValues(11) = Me._kkPrämienZuschussCd
                MyValues(12) = Me._kkPrämieZuschussBetrag.ToString
                MyValues(13) = Me._wohnkostenMietanteil.ToString
                MyValues(14) = Me._zvrPLZ_ID
                MyValues(15) = Me._ustPLZ_ID
                MyValues(16) = Me._aufPLZ_ID

                MyError = ""

                If Db.RecIsAdded("sh_Personen", MyIDs, MyIDValues, connectString, Nothing) Then
                    MyError = Db.RecEdit("sh_Personen", MyColumns, MyValues, MyIDs, MyIDValues, benutzerID, connectString, False)
                Else
                    MyError = Db.RecAdd("sh_Personen", MyColumns, MyValues, benutzerID, connectString, False)
                End If

                Return MyError

            End Function

#End Region

        End Class

        ''' <summary>
        ''' Loads dossiers into an ItemsCollection. Read appends to List without clearing it, so
        ''' calling Read twice on one instance accumulates both results.
        ''' </summary>
        Public Class Items

            Private _Items As ItemsCollection
            Public Property List As ItemsCollection
                Get
                    Return Me._Items
                End Get
                Set(ByVal Value As ItemsCollection)
                    Me._Items = Value
                End Set
            End Property

            Public Sub New()
                ' Base
                Me._Items = New ItemsCollection
            End Sub

            ''' <summary>
            ''' Builds one query over sh_Dossier joined with its AP row in sh_Personen, that
            ''' person's Adresse, the Fall's Pendenz row and, optionally, the branch alpha code.
            ''' filterExpression is appended with And and sortExpression with Order By, both as raw
            ''' SQL text. Dossiers missing any inner-joined part are not returned.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

                Dim MySql As String
                Dim MyTbl As DataTable
                Dim MyRow As DataRow
                Dim MyItem As Item

                ' sh_Dossier.* supplies the dossier columns. The aliases FALLBEZ,
                ' BRANCHE_ALPHACODE2008 and VorUndNachname match the names CollectData looks up.
                MySql = "Select sh_Dossier.*,  "
                MySql &= "sh_Personen.ADRESSID, sh_Personen.BETRAG_MIETANTEIL, "
                MySql &= "sh_Personen.IV_EINGLIEDERUNG, sh_Personen.KK_Grund, "
                MySql &= "sh_Personen.KK_ZUSATZ, sh_Personen.KK_NAME, sh_Personen.KK_PRM, sh_Personen.KK_ZUSCHUSS, "
                MySql &= "sh_Personen.KK_PRMZUSCHUSS, sh_Personen.ERWERBSSITUATION, sh_Personen.ARBEITSZEIT, "
                MySql &= "sh_Personen.ARBEIT_UNREGELMAESSIG, sh_Personen.BESCHAEFTIGUNGSGRAD, sh_Personen.TEILZEITGRUND, "
                MySql &= "sh_Personen.STEMPELBEGINN, sh_Personen.AUSGESTEUERT, sh_Personen.AUSGESTEUERT_AB, "
                MySql &= "sh_Personen.BERUF_ERLERNT, sh_Personen.BERUF_AKTUELL, sh_Personen.BRANCHE, "
                MySql &= "sh_Personen.ARBEITSLOS3J, sh_Personen.AUSBILDUNG, sh_Personen.AUSBILD_ABG, "
                MySql &= "sh_Personen.AUSBILD_ABGEBR, sh_Personen.INVALIDITAETSGRAD, sh_Personen.HILFLOSIGKEITSGRAD, "
                MySql &= "sh_Personen.ZVR_PLZ_ID, sh_Personen.UST_PLZ_ID, sh_Personen.AUF_PLZ_ID, "
                MySql &= "Pendenz.DATUM1, Pendenz.DATUM2, Pendenz.BEZ As FALLBEZ, "

                'add alpha-code to ap
                MySql &= "sh_v_branche.ALPHA_CODE AS BRANCHE_ALPHACODE2008,"
                MySql &= "Adresse.VERSICHERTENNR, Adresse.GEBDATUM, Adresse.ZIVILSTAND, "
                MySql &= "Adresse.NATION, Adresse.AUFENTHALTSSTATUS, Adresse.IN_CH_SEIT, "
                MySql &= "Adresse.GESCHLECHT, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, "
                MySql &= "Adresse.NACHNAME, Adresse.VORNAME, Adresse.BEZ1 As VorUndNachname, "
                MySql &= "Adresse.IN_GEMEINDE, Adresse.BUERGER_GEMEINDE_ID, Adresse.IN_GEMEINDE_SEIT,"

                MySql &= "Adresse.ZUZUG_GEM_GEMEINDE_ID, Adresse.ZUZUG_GEM_GEMEINDE_LAND, Adresse.IM_KANTON, "
                MySql &= "Adresse.IM_KANTON_SEIT, Adresse.ZUZUG_KANT_KANTON"

                MySql &= " FROM (((sh_Dossier"
                MySql &= " INNER JOIN sh_Personen ON sh_Dossier.ID=sh_Personen.ID)"
                MySql &= " INNER JOIN Adresse ON sh_Personen.ADRESSID=Adresse.ID)"
                ' Pendenz is joined on Bereich, FallID (Pendenz.ID) and ZNR; its DATUM1 and DATUM2
                ' become DatumAufnahme and DatumAbschluss.
                MySql &= " INNER JOIN Pendenz ON sh_Dossier.BEREICH=Pendenz.BEREICH AND sh_Dossier.FALLID=Pendenz.ID AND sh_Dossier.ZNR=Pendenz.ZNR)"

                'add alpha-code to ap
                MySql &= " LEFT JOIN sh_v_branche ON sh_Personen.BRANCHE=sh_v_branche.ID"

                ' The AP restriction yields one row per dossier as long as each dossier has
                ' exactly one AP row.
                MySql &= " WHERE sh_Personen.PERSON_TYP='AP'"

                ' Falls nur best. Dossiereinträge gewünscht
                If filterExpression.Length <> 0 Then MySql &= " And " & filterExpression
                If sortExpression.Length <> 0 Then MySql &= " Order By " & sortExpression

                ' Daten einlesen
                MyTbl = Db.GetDataTable(MySql, connectString, Db.ConnectionType.Missing)

                If Not (MyTbl Is Nothing) Then
                    For Each MyRow In MyTbl.Rows
                        ' Each row goes through the DataRow constructor, so a column missing from
                        ' this SELECT makes CollectData throw during the read.
                        MyItem = New Item(MyRow)
                        List.Add(MyItem)
                    Next
                End If

            End Sub

        End Class

        ''' <summary>
        ''' A typed list over CollectionBase that casts entries back to Dossier.Item. Add is Friend,
        ''' so only code in this assembly calls it.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Public Sub New()
                ' Base
            End Sub

            Default Public Property Item(ByVal index As Integer) As Dossier.Item
                Get
                    ' The cast throws when an entry is not a Dossier.Item.
                    Return CType(List(index), Dossier.Item)
                End Get
                Set(ByVal value As Dossier.Item)
                    List(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Dossier.Item) As Integer
                Return (List.Add(value))
            End Function

        End Class

#End Region

#Region " Enumerationen Dossier "

        ''' <summary>
        ''' Antragsart codes. Add writes NeuerFall and Kopieren writes '2' (Wiederaufnahme) on
        ''' copies.
        ''' </summary>
        Public Enum AntragsartCd As Integer
            WeissNicht = -1
            NeuerFall = 1
            Wiederaufnahme = 2
            LaufenderFall = 3
        End Enum

        ''' <summary>
        ''' Three-way answer codes. The getters of EingliederungsmassnahmenIV and
        ''' KK_PrämienzuschussCd fall back to Nein for anything else.
        ''' </summary>
        Public Enum Generell As Integer
            Ja = 1
            Nein = 2
            Abklärung = 3
        End Enum

        ''' <summary>
        ''' Codes are not declared in numeric order. 19 sits with the coarse codes 23 to 25 offered
        ''' for ALBV and MUBE, and 20 to 22 are the 'Anderes' entries of the three detailed groups.
        ''' </summary>
        Public Enum ErwerbssituationID As Integer
            WeissNicht = -1
            'Erwerbstätig
            Selbständig = 1
            Angestellt = 2
            RegelmässigAngestellt = 3
            Vertrag = 4
            Abruf = 5
            Gelegenheitsarbeit = 6
            Familienmitglied = 7
            Lehre = 8

            Arbeitsintegrationsprogramm = 9
            Beschäftigungsprogramm = 10
            StellensucheAngemeldet = 11
            StellensucheNichtAngemeldet = 12

            Ausbildung = 13 'Nicht erwerbstätig
            Haushalt = 14
            Rentner = 15
            TempArbeitsunfähig = 16
            Dauerinvalidität = 17
            KeineChance = 18

            AndererErwerb = 20
            AndersErwerbslos = 21
            Anderes22 = 22
            Anderes19 = 19
            Erwerbstätig = 23
            Erwerbslos = 24
            Nichterwerbstätig = 25

        End Enum

        ''' <summary>
        ''' Teilzeit6 (6) is offered only for ALBV and MUBE, and Teilzeit1 and Teilzeit2 (2, 3) only
        ''' for the other filters.
        ''' </summary>
        Public Enum BeschäftigungID As Integer
            WeissNicht = -1
            Vollzeit = 1
            MehrereTeilzeit = 4
            VollUndTeilzeit = 5
            Teilzeit1 = 2
            Teilzeit2 = 3
            Teilzeit6 = 6
        End Enum

        Public Enum TeilzeitGrundID As Integer
            WeissNicht = -1
            Ausbildung = 1
            Behindert = 2
            Krankheit = 3
            Haushalt = 4
            KeineVollzeitstelle = 5
            Nebentätigkeit = 6
            Anderes = 7
        End Enum

        ''' <summary>
        ''' Nie has value 0, so a stored 0 is one of the listed answers.
        ''' </summary>
        Public Enum Arbeitslos3J As Integer
            WeissNicht = -1
            Nie = 0
            Einmal = 1
            Mehrmals = 2
        End Enum

        Public Enum Ausbildung As Integer
            WeissNicht = -1
            Schulbesuch7 = 1
            Schule = 2
            Anlehre = 3
            Berufslehre = 4
            Maturität = 5
            Fachausbildung = 6
            Universität = 7
            NichtFeststellbar = 8
        End Enum

        ''' <summary>
        ''' Two band sets, 1 to 3 and 4 to 7, both offered by LoadInvalitätsgrad.
        ''' </summary>
        Public Enum InvaliditätsgradID As Integer
            WeissNicht = -1
            bis49 = 1
            bis66 = 2
            bis100 = 3
            weniger50 = 4
            bis59 = 5
            bis69 = 6
            Mehr70 = 7
        End Enum


        Public Enum HilflosigkeitsgradID As Integer
            Unbekannt = -1
            Leicht = 1
            Mittel = 2
            Schwer = 3
        End Enum


        ''' <summary>
        ''' Codes read by Item.ResetValue: 1 to 3 keep the housing fields for export, 5 and 7 clear
        ''' them, and the rest clear only the room count.
        ''' </summary>
        Public Enum Wohnstatus As Integer
            WeissNicht = -1
            Eigentum = 1
            Mieter = 2
            Untermieter = 3
            Pension = 4
            Stationär = 5
            Begleitet = 6
            Gratisunterkunft = 7
            Fahrende = 8
            Ohne = 9
        End Enum

        ''' <summary>
        ''' Enum values count half-room steps, not rooms: Zimmer35 is 6, and Zimmer75 (14) stands
        ''' for 7 1/2 rooms and more.
        ''' </summary>
        Public Enum Wohnungsgrösse As Integer
            WeissNicht = -1
            Zimmer1 = 1
            Zimmer15 = 2
            Zimmer2 = 3
            Zimmer25 = 4
            Zimmer3 = 5
            Zimmer35 = 6
            Zimmer4 = 7
            Zimmer45 = 8
            Zimmer5 = 9
            Zimmer55 = 10
            Zimmer6 = 11
            Zimmer65 = 12
            Zimmer7 = 13
            Zimmer75 = 14
        End Enum

        Public Enum PflegerID As Integer
            WeissNicht = -1
            Haushaltsmitglied = 1
            Organisation = 2
            Andere = 3
        End Enum

        ''' <summary>
        ''' There is no member 25. That value is BeendigungsGrund_Unbekannt, which is kept out of
        ''' LoadBeendigungsgrund and exported as 24 by Item.Beendigungsgrund.
        ''' </summary>
        Public Enum BeendigungsgrundID As Integer
            WeissNicht = -1
            AufnahmeErwerbstätigkeit = 1
            BeschäftigungsmassnahmeRAV = 2
            BeschäftigungsmassnahmeGDE = 3
            Erwerbseinkommen1 = 4
            Erwerbseinkommen2 = 5
            Erwerbseinkommen3 = 6
            ExistenzsicherungALG = 7
            ExistenzsicherungALH = 8
            ExistenzsicherungIV = 9
            ExistenzsicherungIVTaggeld = 10
            ExistenzsicherungAlimente = 11
            ExistenzsicherungAlimentenbevorschussung = 12
            ExistenzsicherungEltenbeiträge = 13
            ExistenzsicherungAHV = 14
            ExistenzsicherungAHVZusatz = 15
            ExistenzsicherungWitwenrente = 16
            ExistenzsicherungWaisenrente = 17
            ExistenzsicherungTaggelder = 18
            ExistenzsicherungAndere = 19
            Wohnortwechsel = 20
            Eheschliessung = 21
            Ausbildungsabschluss = 22
            Todesfall = 23
            Kontaktabbruch = 24
            DossierAbgabe = 26
            Konkubinatspartner = 27
            WegfallZulagen = 28
            Lottogewinn = 29
            Strafvollzug = 30
        End Enum

#End Region

#Region "Structures"

#Region "Enumerationen WSH- / WSH-Dossier"

        ''' <summary>
        ''' Result of GetFilterMix, used by LoadAntragsart, LoadErwerbssituation and
        ''' LoadBeschäftigungsgrad. Only ALBV and MUBE change those lists; the three WSH values give
        ''' the same lists.
        ''' </summary>
        Public Enum FilterMix As Integer
            wsh_Vollständig = 1
            wsh_ReduziertMitBudget = 2
            wsh_ReduziertOhneBudget = 3
            ALBV = 4
            MUBE = 5
        End Enum

        ''' <summary>
        ''' String constants for Leistungsart codes. The Dummy field is there because a Visual Basic
        ''' structure needs at least one instance member. Alimentenbevorschussung has the same value
        ''' as Dossier.BeendigungsGrund_Unbekannt, which the code in this class uses in its place.
        ''' </summary>
        Public Structure Leistungsarten
            Dim Dummy As String
            Public Const FallOhneZiel As String = "1"
            Public Const FallMitZiel As String = "2"
            Public Const ZahlungMitBudget As String = "3"
            Public Const ZahlungOhneBudget As String = "4"
            Public Const BevorschussungALV As String = "5"
            Public Const UnterhaltFamilieMitKind As String = "22"
            Public Const Mutterschaftsbeihilfe As String = "23"
            Public Const Alimentenbevorschussung As String = "25"
            Public Const Wohnkostenzuschüsse As String = "26"

            Public Const ZusatzAHV_ZH As String = "32"
            Public Const ZusatzIV_ZH As String = "33"
            Public Const ZusatzTod_ZH As String = "34"

            Public Const BeihilfeAHV As String = "35"
            Public Const BeihilfeIV As String = "36"
            Public Const BeihilfeTod As String = "37"
        End Structure

        ''' <summary>
        ''' Holds the GemeindeID constant named Ausland; dummy satisfies the same structure rule.
        ''' </summary>
        Public Structure GemeindeID
            Dim dummy As String
            Public Const Ausland As String = "9999"
        End Structure

#End Region

#Region " Table Layout "

        ''' <summary>
        ''' Column-name constants of sh_Dossier. The SQL in this class writes the names out directly
        ''' instead of using these constants.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const DOSSIERNR As String = "DOSSIERNR"
            Public Const VERSION As String = "VERSION"
            Public Const BEREICH As String = "BEREICH"
            Public Const FALLID As String = "FALLID"
            Public Const ZNR As String = "ZNR"
            Public Const JAHR As String = "JAHR"
            Public Const SLT_ID As String = "SLT_ID"
            Public Const SEDEX_MESSAGEID As String = "SEDEX_MESSAGEID"
            Public Const SEDEX_LASTDATUM As String = "SEDEX_LASTDATUM"
            Public Const LEISTUNGSART As String = "LEISTUNGSART"
            Public Const DDATEXP As String = "DDATEXP"
            Public Const ANTRAGSART As String = "ANTRAGSART"
            Public Const FRUEHER_UNTERSTUETZT As String = "FRUEHER_UNTERSTUETZT"
            Public Const DAUER_UNTERSTUETZUNG As String = "DAUER_UNTERSTUETZUNG"
            Public Const BEENDIGUNGSGRUND As String = "BEENDIGUNGSGRUND"
            Public Const DAT_ABGESCHLOSSEN As String = "DAT_ABGESCHLOSSEN"
            Public Const GEMEINDE_ID As String = "GEMEINDE_ID"
            Public Const B_BER_SKOS_2005 As String = "B_BER_SKOS_2005"
            Public Const UEBERBRUECKUNG As String = "UEBERBRUECKUNG"
            Public Const WOHNEIGENTUM As String = "WOHNEIGENTUM"
            Public Const GUTHABEN_PK As String = "GUTHABEN_PK"
            Public Const VERMOEGENSFREIBETRAG As String = "VERMOEGENSFREIBETRAG"
            Public Const WOHNSITUATION As String = "WOHNSITUATION"
            Public Const WOHNZIMMER As String = "WOHNZIMMER"
            Public Const WOHNKOSTEN As String = "WOHNKOSTEN"
            Public Const PFLEGEFAELLE_HH As String = "PFLEGEFAELLE_HH"
            Public Const PFLEGER_CD As String = "PFLEGER_CD"
            Public Const PERSONEN_HH As String = "PERSONEN_HH"
            Public Const PERSONEN_UE As String = "PERSONEN_UE"
        End Structure

#End Region

#End Region

#Region "U16-Relevante-Variablen / Enums"

#Region "Übernahme der Zuständigkeit (Abgeschlossen)"
        ''' <summary>
        ''' Input of Abschliessen. DossierID and the three Fall keys must be non-empty, and
        ''' DatumAbschluss must be a valid date in an accepted year. LetzteZahlungAm is optional and
        ''' is dropped when invalid.
        ''' </summary>
        Public Structure AbschliessenRequest
            Dim DossierID As String
            Dim FallBereichID As String
            Dim FallID As String
            Dim FallZNR As String
            Dim DatumAbschluss As String
            Dim Beendigungsgrund As String
            Dim LetzteZahlungAm As String
        End Structure

        ''' <summary>
        ''' Result of AbschliessenUndVortragen. An empty ErrMessage means success, and only then are
        ''' FallZNR_Neu and DossierID_Neu set.
        ''' </summary>
        Public Structure AbschliessenResult
            Dim ErrMessage As String
            Dim ErrMessageMore As String
            Dim FallZNR_Neu As String
            Dim DossierID_Neu As String
        End Structure
#End Region

#End Region

#Region "Schlusszahlung"
        ''' <summary>
        ''' LetzteZahlungAm stays empty when no valid last payment date was found.
        ''' </summary>
        Public Structure CheckAbschlussResult
            Dim SollteAbgeschlossenWerden As Boolean
            Dim LetzteZahlungAm As String
        End Structure
#End Region

#Region "Wiederaufnahme"
        ''' <summary>
        ''' An empty ErrMessage signals success; ErrMessageMore carries the detail text of the
        ''' failing step.
        ''' </summary>
        Public Structure WiederaufnahmeResult
            Dim ErrMessage As String
            Dim ErrMessageMore As String
        End Structure

#End Region

#Region "Types u20"

        ''' <summary>
        ''' Counts produced by AnzahlPersonen, where PersonenHH is never below PersonenUE.
        ''' </summary>
        Public Structure ResultAnzahlPersonen
            Dim PersonenUE As Integer
            Dim PersonenHH As Integer
        End Structure

#End Region

    End Class

End Namespace
