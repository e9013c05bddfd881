#Region "Imports"

Imports gecko.lib.Runtime.Check
Imports gecko.lib.Data
Imports gecko.lib.Runtime

#End Region

Namespace Qms
    Public Class Meldung

#Region "properties"

        ''' <summary>
        ''' Returns True as soon as the query on Meldung yields at least one row for the ID, and
        ''' False for no rows or a Nothing list. LC is selected but never compared, so a record
        ''' marked by SetDeleted still counts as existing. Single quotes in the ID are doubled
        ''' before it goes into the literal, so O'X is sent as O''X.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
            Get
                Dim sbSQL As String = "Select LC From Meldung"
                sbSQL += " Where ID='" & Replace(strID, "'", "''") & "'"
                Dim arList As ArrayList = Db.LoadDataArray(sbSQL, connectString)
                If arList Is Nothing OrElse arList.Count = 0 Then
                    Return False
                End If
                Return True
            End Get
        End Property

#End Region

#Region "methods"

        ''' <summary>
        ''' Removes the Meldung row with the given ID by passing a one-element key/value pair to
        ''' Db.RecDel. The result is a two-slot array: slot 0 holds a message for the user and slot
        ''' 1 the text RecDel returned. Both slots stay empty when an ID was given and RecDel
        ''' returned an empty string. strID must not be Nothing, because its Length is read first.
        ''' </summary>
        Public Shared Function Delete(ByVal strID As String, ByVal connectString As String) As String()
            Dim colKey() As String
            Dim value() As String
            Dim strMessage As String

            Dim sMsg(1) As String
            sMsg(0) = ""
            sMsg(1) = ""

            ' An empty ID stops here, before any database call, with only slot 0 filled.
            If strID.Length = 0 Then
                sMsg(0) = "ID Q-Meldung nicht definiert."
                Return sMsg
            End If

            colKey = New String(0) {}
            colKey(0) = "ID"

            value = New String(0) {}
            value(0) = strID

            strMessage = Db.RecDel("Meldung", colKey, value, connectString)

            ' Any non-empty text from RecDel counts as failure and is kept verbatim in slot 1,
            ' beneath the fixed message.
            If strMessage.Length <> 0 Then
                sMsg(0) = "Meldung konnte in der Datenbank nicht gelöscht werden."
                sMsg(1) = strMessage
            End If

            Return sMsg
        End Function

        ''' <summary>
        ''' Marks the row as deleted without removing it, by setting LC to 'J'. Items.Read then
        ''' leaves the row out, while IsExisting and Delete still find it. Returns the text from
        ''' Db.DbsExecuteNoneQuery, or a fixed message when the ID is empty.
        ''' </summary>
        Public Shared Function SetDeleted(ByVal strID As String, ByVal connectString As String) As String
            If strID.Length = 0 Then Return "ID nicht definiert"

            Dim sbSQL As String = "Update Meldung"
            sbSQL += " Set LC='J'"
            sbSQL += " Where ID='" & Replace(strID, "'", "''") & "'"

            Dim strMessage As String = Db.DbsExecuteNoneQuery(sbSQL, connectString)
            Return strMessage
        End Function

        ''' <summary>
        ''' Builds the next document number for the year part that Extrakt.Datum gives for datum
        ''' with "y". The result is that value, a hyphen and a counter padded to at least three
        ''' digits. The counter is one more than the highest numeric tail among that year's BELEG
        ''' values. With no usable value it starts from 000, so the first number ends in -001.
        ''' PadLeft never cuts, so a counter of 1000 keeps four digits.
        ''' </summary>
        Public Shared Function GetNewBelegID(ByVal datum As String,
                                             ByVal connectString As String) As String

            Dim jahr As String = Extrakt.Datum(datum, "y")
            Dim beleg As String = "000"

            Dim sbSQL As String = "Select BELEG From Meldung"
            sbSQL += " Where JAHR='" & Replace(jahr, "'", "''") & "'"
            sbSQL += " Order By Beleg Desc"

            ' Rows come back in descending BELEG order, so the first usable value is taken as the
            ' highest.
            Dim arItems As ArrayList = Db.LoadDataArray(sbSQL, connectString)
            If Not arItems Is Nothing Then
                Dim i As Integer
                Dim x As String
                For i = 0 To arItems.Count - 1
                    x = IsVar(arItems(i))
                    ' The first five characters are treated as year prefix and hyphen, and
                    ' everything from index 5 on is the counter. A stored value ending in -041
                    ' gives 041, and the new number ends in -042. Values of five characters or
                    ' fewer, or with a non-numeric tail, are skipped and the next row is tried.
                    If x.Length > 5 Then
                        x = x.Substring(5)
                        If IsNumeric(x) = True Then
                            beleg = x
                            Exit For
                        End If
                    End If
                Next
            End If
            Return jahr & "-" & (CInt(beleg) + 1).ToString.PadLeft(3, Convert.ToChar("0"))
        End Function

#End Region

#Region "classes"

        ''' <summary>
        ''' In-memory form of one Meldung row, filled either by the caller before Save or from a
        ''' DataRow by Items.Read. Save writes the values it derives back into the fields (ID,
        ''' Datum, BelegID, Kunde and the shortened texts). After one Save, the same object
        ''' therefore refers to the stored row.
        ''' </summary>
        Public Class Item

            Public ID As String = String.Empty
            Public BelegID As String = String.Empty
            Public Datum As String = String.Empty
            ''' <summary>
            ''' Status and Verbucht start as "N" for items made with the parameterless constructor;
            ''' Verbucht is upper-cased when saved.
            ''' </summary>
            Public Status As String = "N"
            Public Verbucht As String = "N"

            ''' <summary>
            ''' Filled only from BENUTZER and MDATUM when read; Save does not write them, and they
            ''' stay Nothing on a new item.
            ''' </summary>
            Public MutiertAm As String
            Public MutiertDurch As String

            Public User_FullName As String = String.Empty
            Public User_Firma As String = String.Empty
            Public User_Strasse As String = String.Empty
            Public User_PLZ As String = String.Empty
            Public User_Ortschaft As String = String.Empty
            Public User_Email As String = String.Empty
            Public User_Anrede As String = String.Empty
            Public User_Telefon As String = String.Empty

            Public TYP As String = String.Empty
            Public Ersteller As String = String.Empty
            Public Notiz As String = String.Empty
            Public Vorschlag As String = String.Empty '30.11.2017 Vorschlag als Idee als neue Spalte in Tabelle Meldung
            Public Kunde As String = String.Empty '\[CLIENT]
            Public Bereich As String = String.Empty '\[FILIALE]
            Public KontoID As String = String.Empty '\[ACCOUNT]
            Public Karte As String = String.Empty '\[CARD]
            Public Indikator As String = String.Empty '\[SUBACCOUNT]
            Public ProzessID As String = String.Empty '\[PROCESS]
            Public Kostenträger As String = String.Empty '\[ORDER]
            Public Fehlerfolge As String = String.Empty '\[EFFECT]
            Public Kategorie As String = String.Empty '\[CATEGORY]
            Public Meldeweg As String = String.Empty '\[TYPE]
            Public Fehlerart As String = String.Empty '\[KIND]
            ''' <summary>
            ''' Save writes this as its number text; when read, only the exact text "1" yields 1.
            ''' </summary>
            Public Feedback As Int32 = 0 '\ Anzeigen der Meldung im Client
            Public ArtikelNr As String = String.Empty '\ [ARTICLE]

            Public Sub New()
            End Sub 'New

            ''' <summary>
            ''' Used by Items.Read for each result row. Every column named in CollectData must be
            ''' present in the row, since DataRow.Item throws for an unknown column name.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow)
                MyBase.New()
                CollectData(dr)
            End Sub 'New

            ''' <summary>
            ''' Copies each column through IsVar into the matching field. Some columns are addressed
            ''' through DefTbl constants and others by literal names, and both kinds must match the
            ''' Meldung columns.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                ID = IsVar(dr.Item(DefTbl.ID))
                Datum = IsVar(dr.Item(DefTbl.DATUM))
                Status = IsVar(dr.Item(DefTbl.STATUS))
                Verbucht = IsVar(dr.Item("VERBUCHT"))
                BelegID = IsVar(dr.Item(DefTbl.BELEG))
                MutiertDurch = IsVar(dr.Item(DefTbl.BENUTZER))
                MutiertAm = IsVar(dr.Item(DefTbl.MDATUM))

                User_FullName = IsVar(dr.Item("NAME"))
                User_Strasse = IsVar(dr.Item("STRASSE"))
                User_PLZ = IsVar(dr.Item("PLZ"))
                User_Ortschaft = IsVar(dr.Item("ORT"))
                User_Email = IsVar(dr.Item("EMAIL"))
                User_Telefon = IsVar(dr.Item("TEL"))
                User_Firma = IsVar(dr.Item("FIRMA"))

                TYP = IsVar(dr.Item(DefTbl.TYP))
                Ersteller = IsVar(dr.Item(DefTbl.ERSTELLER))
                Notiz = IsVar(dr.Item(DefTbl.NOTIZ))
                Kategorie = IsVar(dr.Item(DefTbl.KATEGORIE))
                Meldeweg = IsVar(dr.Item("WEG"))
                Fehlerart = IsVar(dr.Item("ART"))

                Kunde = IsVar(dr.Item(DefTbl.KUNDE))
                Bereich = IsVar(dr.Item(DefTbl.BEREICH))
                KontoID = IsVar(dr.Item(DefTbl.KONTO))
                Karte = IsVar(dr.Item(DefTbl.KARTE))
                Indikator = IsVar(dr.Item(DefTbl.INDIKATOR))
                Kostenträger = IsVar(dr.Item(DefTbl.AUFTRAG))
                ProzessID = IsVar(dr.Item(DefTbl.PROZESS))
                Fehlerfolge = IsVar(dr.Item(DefTbl.FFOLGE))
                Vorschlag = IsVar(dr.Item("VORSCHLAG"))

                ArtikelNr = IsVar(dr.Item("ARTIKEL"))
                ' Any other value, including an empty one, leaves Feedback at 0.
                If IsVar(dr.Item("FEEDBACK")) = "1" Then
                    Feedback = 1
                Else
                    Feedback = 0
                End If
            End Sub 'CollectData

            ''' <summary>
            ''' Completes and checks the item, then inserts or updates the Meldung row keyed by ID.
            ''' Returns a fixed message when a check fails; otherwise it passes on whatever text
            ''' Db.RecAdd or Db.RecEdit returns.
            ''' </summary>
            Public Function Save(ByVal strTyp As String, ByVal benutzerID As String,
                                 ByVal connectString As String) As String

                Dim isNew As Boolean = False

                ' A Datum that IsDate rejects is replaced by today's date as dd.MM.yyyy. The
                ' second check fails only if the current culture cannot read that format back.
                If IsDate(Datum) = False Then
                    Datum = DateTime.Today.ToString("dd.MM.yyyy")
                End If

                If IsDate(Datum) = False Then Return "DATUM nicht definiert"

                ' Empty, "-" and "--" all mean the item has no ID yet. A fresh ID from Db.GetNewID
                ' marks the item as new, and IDs over 40 characters are refused before any write.
                If ID.Length = 0 Or ID = "-" Or ID = "--" Then
                    ID = Db.GetNewID
                    If ID.Length = 0 Then Return "ID konnte nicht vergeben werden."
                    If ID.Length > 40 Then Return "ID länger als 40 Zeichen."
                    isNew = True
                End If

                ' A document number is created only once, and only after Datum is settled, since
                ' its year comes from Datum.
                If BelegID.Length = 0 Then BelegID = GetNewBelegID(Datum, connectString)

                ' Without an explicit Kunde, the contact name is used, cut to its first 20
                ' characters (a 25-character name keeps 20). With no name either, "INTERN" is
                ' stored.
                If Kunde.Length = 0 Then
                    If User_FullName.Length = 0 Then
                        Kunde = "INTERN"
                    ElseIf User_FullName.Length > 20 Then
                        Kunde = User_FullName.Substring(0, 20)
                    Else
                        Kunde = User_FullName
                    End If
                End If

                ' Both texts are cut to 255 characters, and the item itself keeps the shortened
                ' text.
                If Notiz.Length > 255 Then Notiz = Notiz.Substring(0, 255)
                If Vorschlag.Length > 255 Then Vorschlag = Vorschlag.Substring(0, 255)

                Dim colKeyNames() As String
                Dim colKeyValues() As String
                Dim colNames() As String
                Dim colValues() As String

                Dim sbSql As String

                ' The key is the ID column alone; it serves both the existence check and the
                ' update's match.
                colKeyNames = New String(0) {}
                colKeyValues = New String(0) {}
                colKeyNames(0) = "ID"
                colKeyValues(0) = ID

                ' colNames and colValues are parallel, with 35 slots (0 to 34), and the value at
                ' index i goes into the column at index i. Adding a column means growing both
                ' arrays and keeping the indices aligned.
                colNames = New String(34) {}
                colValues = New String(34) {}

                colNames(0) = "ID"
                colNames(1) = "TYP"
                colNames(2) = "DATUM"
                colNames(3) = "NOTIZ"
                colNames(4) = "KUNDE"
                colNames(5) = "BEREICH"
                colNames(6) = "KONTO"
                colNames(7) = "PROZESS"
                colNames(8) = "AUFTRAG"
                colNames(9) = "FFOLGE"
                colNames(10) = "ARTIKEL"
                colNames(11) = "MENGE"
                colNames(12) = "ME"
                colNames(13) = "KOSTEN"
                colNames(14) = "VERBUCHT"
                colNames(15) = "STATUS"
                colNames(16) = "DATSORT"
                colNames(17) = "JAHR"
                colNames(18) = "MONAT"
                colNames(19) = "VORSCHLAG"
                colNames(20) = "KATEGORIE"
                colNames(21) = "WEG"
                colNames(22) = "ART"
                colNames(23) = "FEEDBACK"
                colNames(24) = "NAME"
                colNames(25) = "FIRMA"
                colNames(26) = "STRASSE"
                colNames(27) = "PLZ"
                colNames(28) = "ORT"
                colNames(29) = "TEL"
                colNames(30) = "EMAIL"
                colNames(31) = "BELEG"
                colNames(32) = "KARTE"
                colNames(33) = "INDIKATOR"
                colNames(34) = "ERSTELLER"

                colValues(0) = ID
                colValues(1) = TYP
                colValues(2) = Datum
                colValues(3) = Notiz
                colValues(4) = Kunde
                colValues(5) = Bereich
                colValues(6) = KontoID
                colValues(7) = ProzessID
                colValues(8) = Kostenträger
                colValues(9) = Fehlerfolge
                colValues(10) = ArtikelNr
                ' MENGE, ME and KOSTEN get the fixed values 1, - and 0 on every save, replacing
                ' whatever the row held.
                colValues(11) = "1"
                colValues(12) = "-"
                colValues(13) = "0"
                colValues(14) = Verbucht.ToUpper
                colValues(15) = Status
                ' DATSORT, JAHR and MONAT are derived from Datum on every save, so they follow any
                ' change of date.
                colValues(16) = gFormat.ConvDatum(Datum, True)
                colValues(17) = Extrakt.Datum(Datum, "y")
                colValues(18) = Extrakt.Datum(Datum, "m")
                colValues(19) = Vorschlag
                colValues(20) = Kategorie
                colValues(21) = Meldeweg
                colValues(22) = Fehlerart
                colValues(23) = Feedback.ToString
                colValues(24) = User_FullName
                colValues(25) = User_Firma
                colValues(26) = User_Strasse
                colValues(27) = User_PLZ
                colValues(28) = User_Ortschaft
                colValues(29) = User_Telefon
                colValues(30) = User_Email
                colValues(31) = BelegID
                colValues(32) = Karte
                colValues(33) = Indikator
                colValues(34) = Ersteller


                ' A freshly generated ID goes straight to RecAdd. A given ID is first checked with
                ' RecIsAdded, so an item carrying an ID the table does not know is inserted rather
                ' than edited.
                If isNew = True Then
                    sbSql = Db.RecAdd("Meldung", colNames, colValues, benutzerID, connectString, False)
                Else
                    If Db.RecIsAdded("Meldung", colKeyNames, colKeyValues, connectString, Nothing) = False Then
                        sbSql = Db.RecAdd("Meldung", colNames, colValues, benutzerID, connectString, False)
                    Else
                        sbSql = Db.RecEdit("Meldung", colNames, colValues, colKeyNames, colKeyValues, benutzerID, connectString, False)
                    End If
                End If

                Return sbSql
            End Function 'Save

        End Class

        ''' <summary>
        ''' Loads Meldung rows into the ItemsCollection exposed through List; the setter can replace
        ''' that collection as a whole.
        ''' </summary>
        Public Class Items

            Private _items As New ItemsCollection

            Public Sub New()
                MyBase.New()
            End Sub

            Public Property List As ItemsCollection
                Get
                    Return _items
                End Get
                Set
                    _items = Value
                End Set
            End Property

            ''' <summary>
            ''' Queries Meldung, leaving out rows with LC='J' and optionally limiting TYP to
            ''' pGruppenID, then adds one Item per row. Items are appended, so a second Read on the
            ''' same List adds to the earlier results. A Nothing table leaves the list unchanged.
            ''' </summary>
            Public Sub Read(ByVal pGruppenID As String, ByVal filterExpression As String,
                            ByVal sortExpression As String, ByVal connectString As String)

                Dim sbSQL As String
                Dim sortItem As String

                sortItem = sortExpression
                ' Without a sort expression, the highest document numbers come first.
                If sortItem.Length = 0 Then sortItem = "BELEG Desc"

                sbSQL = "Select * From Meldung"
                ' In SQL, a row with NULL in LC also fails LC<>'J' and is left out.
                sbSQL += " Where LC<>'J'"
                If pGruppenID.Length <> 0 Then sbSQL += " And TYP='" & Replace(pGruppenID, "'", "''") & "'"
                ' filterExpression and sortExpression go in as raw SQL text and must already be
                ' valid clauses; only pGruppenID has its quotes doubled.
                If filterExpression.Length <> 0 Then sbSQL += " And " & filterExpression
                sbSQL += " Order By " & sortItem

                Dim dTbl As DataTable = Db.GetDataTable(sbSQL, connectString, Db.ConnectionType.Missing)
                If dTbl Is Nothing = False Then
                    Dim dr As DataRow
                    Dim sr As Item
                    For Each dr In dTbl.Rows
                        sr = New Item(dr)
                        List.Add(sr)
                    Next
                End If
            End Sub 'Read

        End Class

        ''' <summary>
        ''' Typed list over CollectionBase; reading an index casts the stored object back to Item.
        ''' Add is Friend, so only code in this assembly such as Items.Read can append, while the
        ''' public indexer can replace entries.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Public Sub New()
                MyBase.New()
            End Sub

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List(index), Item)
                End Get
                Set
                    List(index) = Value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function 'Add

        End Class

#End Region

        ''' <summary>
        ''' Column-name constants used by CollectData. Dummy exists because a VB Structure must
        ''' declare at least one instance member; the constants themselves are shared.
        ''' </summary>
        Public Structure DefTbl

            Private Dummy As String

            Public Const ID As String = "ID"
            Public Const TYP As String = "TYP"
            Public Const DATUM As String = "DATUM"
            Public Const KUNDE As String = "KUNDE"
            Public Const BEREICH As String = "BEREICH"
            Public Const KONTO As String = "KONTO"
            Public Const PROZESS As String = "PROZESS"
            Public Const AUFTRAG As String = "AUFTRAG"
            Public Const ARTIKEL As String = "ARTIKEL"

            Public Const STATUS As String = "STATUS"
            Public Const NOTIZ As String = "NOTIZ"
            Public Const VORSCHLAG As String = "VORSCHLAG"
            Public Const KATEGORIE As String = "KATEGORIE"
            Public Const FFOLGE As String = "FFOLGE"
            Public Const WEG As String = "WEG"
            Public Const ART As String = "ART"

            Public Const BELEG As String = "BELEG"
            Public Const KARTE As String = "KARTE"
            Public Const INDIKATOR As String = "INDIKATOR"

            Public Const ERSTELLER As String = "ERSTELLER"

            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"

        End Structure 'DefTbl

    End Class
End Namespace
